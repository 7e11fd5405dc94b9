' Dialog for entering an FM frequency. FormDisplayInit fills the text box from the scanner's
' current frequency, and the Set button writes the parsed text back to the scanner. The radio is
' unmuted while the Set button has focus and muted again when focus leaves it. The constructor
' supplies the radio and message objects that FormDisplayInit and the handlers rely on.
Imports Pronto
Imports Pronto.Api.AntennaApi
Imports Microsoft.WindowsCE.Forms

Public Class frmTuneIn

    Dim oFMRadio As FMRadio
    Dim oFMRadioMessages As clsFMRadioMessages


    Public Sub New(ByVal oMessages As clsFMRadioMessages, ByVal objFMRadio As FMRadio)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        oFMRadioMessages = oMessages
        oFMRadio = objFMRadio

        MyNew("FMRadio.xml")
    End Sub


    Private WithEvents oFR As Pronto.FormReader
    Public Sub MyNew(ByVal sLocFile As String)

        txtFreq.NonLiteraryContext = True
        oFR = New Pronto.FormReader(Me, False)
        oFR.SetDefaultButton(btnSet)
        oFR.SetCancelButton(btnClose)
        oFR.LocalizeControls(sLocFile, Nothing)

    End Sub
    Public Sub FormDisplayInit()
        txtFreq.Text = oFMRadio.oFMScanner.CurrentFrequency.ToString
        txtFreq.Focus()
    End Sub
    Private Sub btnSet_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSet.Click
        Try
            ' Val reads leading numeric text and returns 0 when there is none, so "abc" becomes 0
            ' rather than throwing. The error box appears only if the scanner's setter throws.
            oFMRadio.oFMScanner.CurrentFrequency = Val(txtFreq.Text)
        Catch ex As Exception
            StandardDialogs.MsgBox.Show(oFMRadioMessages.msg_ErrorPleaseEnterAValidFMFrequencyValue, oFMRadioMessages.msg_ErrorPleaseEnterAValidFMFrequencyValue)
        End Try

    End Sub

   
    Private Sub btnSet_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSet.GotFocus
        oFMRadio.Mute(False, False)
    End Sub

    Private Sub btnSet_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSet.LostFocus
        oFMRadio.Mute(True, False)
    End Sub

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Hide()
    End Sub
End Class
