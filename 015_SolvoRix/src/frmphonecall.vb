''' <summary>
''' A dialog lets the user type or pick a phone number and reports the result to its owner through
''' events. Init_frmPhoneCall fills the text box with a display string built from a number and a
''' show value. The call button or menu item splits that text back into the two parts, raises
''' Event_PhoneCall_OnOK and hides the form, while cancel raises Event_PhoneCall_OnCancel and hides
''' it. A number picker created in the constructor is shown for choosing, and its OK event fills the
''' text box only when it comes back in PHONECALL mode.
''' </summary>
Public Class frmPhoneCall

    Private WithEvents FormReader As Pronto.FormReader
    Private WithEvents objfrmPhoneNumbers As frmPhoneNumbers
    Private boInitForm As Boolean = False
    ''' <summary>
    ''' Reset to True whenever the text box loses focus or the form is deactivated.
    ''' </summary>
    Private boSpeakSMSPhoneNoInfo As Boolean = True

    Public Event Event_PhoneCall_OnOK(ByVal strPhoneNo As String, ByVal strShow As String)
    Public Event Event_PhoneCall_OnCancel()

    Private Sub MyNew()

        ' Attached here with AddHandler because Deactivate has no Handles clause in this class.
        AddHandler Me.Deactivate, AddressOf OnMyDeactivate

        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Phone.XML", Nothing)

            .SetCancelButton(Me.CancelButton)
        End With

        ' One picker instance is created per dialog and reused on every choice; its OK event
        ' reaches this form through WithEvents.
        objfrmPhoneNumbers = New frmPhoneNumbers

        PhoneNoTextBox.NonLiteraryContext = True

    End Sub
    Public Sub Init_frmPhoneCall(ByVal strPhoneNumberPara As String, ByVal strShowPara As String)
        If Not boInitForm Then
            boInitForm = True
        End If

        ' On_PhoneCall later parses this text back into number and show value with
        ' GetPhoneNoFromDisplay.
        PhoneNoTextBox.Text = vsclsCurrentPhoneNumber.MakePhoneNoDisplay(strPhoneNumberPara, strShowPara)
        PhoneNoTextBox.Focus()
        ' Selecting the prefilled text lets the user overwrite it by simply typing.
        PhoneNoTextBox.SelectAll()

    End Sub
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        MyNew()
    End Sub

    Private Sub PhoneNoChoiceButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PhoneNoChoiceButton.Click
        Start_PhoneNoChoice()
    End Sub
    Private Sub Start_PhoneNoChoice()

        objfrmPhoneNumbers.Init_frmAppPhoneNumbers(frmPhoneNumbers.enModus.PHONECALL)
        objfrmPhoneNumbers.Show()
    End Sub

    Private Sub PhoneCallButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PhoneCallButton.Click
        On_PhoneCall()
    End Sub
    Private Sub On_PhoneCall()
        Dim strPhoneNo As String = ""
        Dim strShow As String = ""

        ' Both locals start empty and are filled from the current text box content.
        vsclsCurrentPhoneNumber.GetPhoneNoFromDisplay(PhoneNoTextBox.Text, strPhoneNo, strShow)

        ' Raised before hiding, so handlers run while the form is still visible.
        RaiseEvent Event_PhoneCall_OnOK(strPhoneNo, strShow)

        Me.Hide()

    End Sub
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        On_Cancel()
    End Sub
    Private Sub On_Cancel()

        RaiseEvent Event_PhoneCall_OnCancel()

        Me.Hide()

    End Sub

    Private Sub On_Event_PhoneNumbers_OnOK(ByVal strPhoneNoPara As String, ByVal strShowPara As String, ByVal enModusPara As frmPhoneNumbers.enModus) Handles objfrmPhoneNumbers.Event_PhoneNumbers_OnOK
        ' The picker serves several modes, so results meant for another mode are ignored here.
        If enModusPara <> frmPhoneNumbers.enModus.PHONECALL Then Exit Sub

        PhoneNoTextBox.Text = vsclsCurrentPhoneNumber.MakePhoneNoDisplay(strPhoneNoPara, strShowPara)
        PhoneNoTextBox.Focus()

        ' The picker was opened with Show, so this form is brought back in front after a choice.
        Me.BringToFront()
    End Sub
    Private Sub On_ClearPhoneNoText()
        PhoneNoTextBox.Text = ""
        PhoneNoTextBox.Focus()
    End Sub
    Private Sub SCOnPhoneNoText()
        PhoneNoTextBox.Focus()
    End Sub
    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Call.Click
        On_PhoneCall()
    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On_Cancel()
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_PhonenumberChoice.Click
        Start_PhoneNoChoice()
    End Sub

    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_phonenumber.Click
        PhoneNoTextBox.Focus()
    End Sub

    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_PhonenumberClearInControl.Click
        On_ClearPhoneNoText()
    End Sub

    Private Sub PhoneNoTextBox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles PhoneNoTextBox.LostFocus
        boSpeakSMSPhoneNoInfo = True

    End Sub
    Private Sub OnMyDeactivate(ByVal sender As Object, ByVal e As EventArgs)

        boSpeakSMSPhoneNoInfo = True

    End Sub
End Class
