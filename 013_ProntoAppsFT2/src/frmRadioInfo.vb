' Dialog that shows one information string in a list box and hides itself when closed. It is
' localized from the FM radio XML file through a FormReader that maps both the default and cancel
' keys to the close button.
Imports Pronto
Imports Pronto.Api.AntennaApi
Imports Microsoft.WindowsCE.Forms


Public Class frmRadioInfo

    Public Sub New(ByVal oMessages As clsFMRadioMessages)
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        MyNew("FMRadio.xml")


    End Sub

    Private WithEvents oFR As Pronto.FormReader
    Public Sub MyNew(ByVal sLocFile As String)
        oFR = New Pronto.FormReader(Me, False)
        oFR.SetDefaultButton(btnClose)
        oFR.SetCancelButton(btnClose)
        oFR.LocalizeControls(sLocFile, Nothing)
    End Sub

    Private Sub ShowInfo(ByVal InfoString As String)
        ' Clearing first leaves exactly one entry, so selecting index 0 highlights the string just
        ' passed in.
        lstRadioInfo.Items.Clear()
        lstRadioInfo.Items.Add(InfoString)
        If lstRadioInfo.Items.Count > 0 Then
            lstRadioInfo.SelectedIndex = 0
        End If
    End Sub
    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnClose.Click
        ' Hide keeps the form instance alive, so FormDisplayInit can show it again.
        Me.Hide()
    End Sub

    Public Sub FormDisplayInit(ByVal InfoString As String)
        ShowInfo(InfoString)
        lstRadioInfo.Focus()
    End Sub
End Class
