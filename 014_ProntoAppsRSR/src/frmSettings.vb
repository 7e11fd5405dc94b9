' Lets the user choose how remote output is delivered (braille, speech or both) and stores that
' choice in the shared options. The owner assigns RSRXMLOptions and oRSRLocalizationMessages and
' calls FormDisplayInit before showing it. OK writes the selection back and saves; Cancel only
' hides the form.
Option Strict Off

#Region "Imports"
Imports Pronto


#End Region

Public Class frmSettings

#Region "Init and Classes"

    Sub New()
        MyBase.New()

        'Chiamata richiesta da Windows Form Designer.
        InitializeComponent()

        'Aggiungere il codice di inizializzazione dopo la chiamata a InitializeComponent
        MyNew()

    End Sub

#End Region

#Region "Variables"

    Private WithEvents oFR As Pronto.FormReader
    Public RSRXMLOptions As clsRSROptions
    Public oRSRLocalizationMessages As clsRSRMessages

#End Region

#Region "MANAGERS"


    Sub MyNew()
        oFR = New Pronto.FormReader(Me, False)

        oFR.SetDefaultButton(btnOK)
        oFR.SetCancelButton(btnCancel)

        'Control localization (requires FormReader LocalizeControls call !!!)
        oFR.LocalizeControls("RemoteScreenReader.xml", Nothing)

    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        If Not RSRXMLOptions Is Nothing Then
            ' The list index is stored directly as ControlType, so list order must match the
            ' stored values.
            Me.RSRXMLOptions.GeneralOptions.ControlType = lstControlType.SelectedIndex
            Me.RSRXMLOptions.Save()
        End If
        Me.Hide()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Load also fills the list, which needs both public fields set beforehand.
    ''' </summary>
    Private Sub frmSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.FormDisplayInit()
    End Sub

    ''' <summary>
    ''' Rebuilds the list in a fixed order so each index matches a ControlType value, e.g.
    ''' ControlType 2 selects the braille-and-speech entry.
    ''' </summary>
    Public Sub FormDisplayInit()

        lstControlType.Items.Clear()
        lstControlType.Items.Insert(0, oRSRLocalizationMessages.list_entry_Braille)
        lstControlType.Items.Insert(1, oRSRLocalizationMessages.list_entry_Speech)
        lstControlType.Items.Insert(2, oRSRLocalizationMessages.list_entry_BrailleAndSpeech)
        lstControlType.SelectedIndex = RSRXMLOptions.GeneralOptions.ControlType
        lstControlType.Focus()


    End Sub

#End Region

End Class
