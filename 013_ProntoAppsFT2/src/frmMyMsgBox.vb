''' <summary>
''' The e-mail client's own message box: a braille text and a spoken text. A box kept open shows the
''' progress of an operation until the client hides it; OK closes any box.
''' </summary>
Public Class frmMyMsgBox

    Public Event MyMsgBoxUserPressedOK()

    Public bFormActive As Boolean = False
    ''' <summary>Set by the client while the box shows an operation in progress.</summary>
    Public bShownWhenOperationInProgress As Boolean = False
    Private sSpeechText As String = ""
    Private WithEvents oFR As Pronto.FormReader

    Public Sub New()
        InitializeComponent()
        oFR = New Pronto.FormReader(Me, False)
        oFR.SetDefaultButton(btnOK)
        oFR.SetCancelButton(btnOK)
        oFR.LocalizeControls("EmailClientLoc.xml", Nothing)
    End Sub

    Public Sub ShowText(ByVal sBraille As String, ByVal sSpeech As String, ByVal bKeepItOpen As Boolean)
        bShownWhenOperationInProgress = bKeepItOpen
        sSpeechText = sSpeech
        txtMessage.Text = sBraille
        Me.ActiveControl = txtMessage
        If Me.Visible Then
            oFR.GotInfo()
        End If
        ShowMe()
    End Sub

    ''' <summary>Braille shows the text of the box, speech says the spoken text (nothing when it is empty).</summary>
    Private Sub oFR_ON_SpeechOut(ByVal C As Pronto.FormReader.clsControl, ByRef content As String, ByRef label As String, ByRef ContentSpeechControl As Pronto.ParserControl) Handles oFR.ON_SpeechOut
        If C.C Is txtMessage Then
            content = sSpeechText
            label = ""
        End If
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        HideMe()
        RaiseEvent MyMsgBoxUserPressedOK()
    End Sub

    Public Sub ShowMe()
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        frmDirectEmailClient.listofShownForms.Add(Me.Name)
        Me.Show()
        Me.BringToFront()
    End Sub

    Public Sub HideMe()
        bShownWhenOperationInProgress = False
        If frmDirectEmailClient.listofShownForms.Count > 0 Then
            frmDirectEmailClient.listofShownForms.RemoveAll(Function(item As String) item.CompareTo(Me.Name) = 0)
        End If
        Me.Hide()
    End Sub

    Private Sub frmMyMsgBox_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Activated
        bFormActive = True
    End Sub

    Private Sub frmMyMsgBox_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Deactivate
        bFormActive = False
    End Sub

End Class
