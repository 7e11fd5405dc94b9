' A Windows Forms dialog that collects a phone number for an SMS and hands it back through events.
' A caller fills the text box with Init_frmSendSMS. The user can then edit the number, pick one
' from a frmPhoneNumbers window opened in SMSSEND mode, or clear it. OK, from the button or the
' Send menu, turns the displayed text back into a number and a show value through
' vsclsCurrentPhoneNumber and raises Event_SendSMS_OnOK. Cancel raises Event_SendSMS_OnCancel.
' Both paths hide the form instead of closing it, so the same instance can be shown again.
Option Explicit On 

Imports Pronto

Public Class frmSendSMS
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Created in MyNew, where it localizes the controls and is given the OK and Cancel buttons.
    ''' </summary>
    Private WithEvents FormReader As Pronto.FormReader


    ''' <summary>
    ''' Declared WithEvents so that On_Event_PhoneNumbers_OnOK receives the picker's OK event. It is
    ''' created in MyNew, and Start_PhoneNoChoice recreates it only if it is Nothing.
    ''' </summary>
    Private WithEvents objfrmPhoneNumbers As frmPhoneNumbers
    'Bool, ob die Häschen der Telefonnummer extra gesagt werden sollte
    Private boInitSendSMS As Boolean
    ''' <summary>
    ''' Starts as True in New and is set to True again on text box LostFocus and on form Deactivate;
    ''' no code in this class sets it to False.
    ''' </summary>
    Private boSpeakSMSPhoneNoInfo As Boolean

    'Event Event_SendSMS_OnOK
    Public Event Event_SendSMS_OnOK(ByVal strPhoneNo As String, ByVal strShow As String)

    'Event Event_SendSMS_OnCancel
    Public Event Event_SendSMS_OnCancel()

    '************************************************************************************************
    'Sub MyNew() ****************************************************************************************
    Private Sub MyNew()

        ' The form's own Deactivate event is wired here by AddHandler rather than by a Handles
        ' clause, and it resets boSpeakSMSPhoneNoInfo.
        AddHandler Deactivate, AddressOf OnMyDeactivate

        'FormReader
        FormReader = New FormReader(Me, False)
        ' Runs after InitializeComponent, because OKButton, CancelButton and the text box must
        ' already exist before the reader is given them.
        With FormReader
            .LocalizeControls("Phone.XML", Nothing)
            .SetDefaultButton(OKButton)
            .SetCancelButton(CancelButton)
        End With


        'objfrmPhoneNumbers
        objfrmPhoneNumbers = New frmPhoneNumbers

        TextBoxPhoneNo.NonLiteraryContext = True

    End Sub 'MyNew()
    '************************************************************************************************

    '***************************************************************************************************************************
    'Sub Init_frmSendSMS() *****************************************************************************************************
    Public Sub Init_frmSendSMS(ByVal strPhoneNumberPara As String, ByVal strShowPara As String)


        ' The flag only changes on the first call; every call still refreshes the text box below.
        If boInitSendSMS = False Then
            boInitSendSMS = True
        End If

        'Für Phonenumber z.B.: W übersetzen
        TextBoxPhoneNo.Text = vsclsCurrentPhoneNumber.MakePhoneNoDisplay(strPhoneNumberPara, strShowPara)
        ' Focusing and then selecting all lets the first keystroke replace the prefilled number.
        TextBoxPhoneNo.Focus()
        TextBoxPhoneNo.SelectAll()

    End Sub 'Init_frmSendSMS()
    '*******************************************************************************************************************************


    '**********************************************************************************************************************
    'NEW ******************************************************************************************************************
    Public Sub New()
        ' The flags are set before InitializeComponent and MyNew, so they already hold their
        ' defaults before MyNew wires any handler.
        MyBase.New()

        'This call is required by the Windows Form Designer.
        boInitSendSMS = False
        boSpeakSMSPhoneNoInfo = True
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        MyNew()

    End Sub
    '************************************************************************************************************************************

    'Sub CancelButton_Click() *************************************************************************************************
    'Cancel-Button wurde gedrückt
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        On_Cancel()
    End Sub
    '*************************************************************************************************************************************


    'Sub On_Cancel() **********************************************************************************************************
    'Cancel
    Private Sub On_Cancel()
        ' The event is raised before Hide, so subscribers run while the form is still visible;
        ' Hide keeps the instance alive for reuse.
        RaiseEvent Event_SendSMS_OnCancel()
        Me.Hide()
    End Sub
    '**********************************************************************************************************************************
    'Sub OKButton_Click() *****************************************************************************************************
    'OK-Button wurde gedrückt
    Private Sub OKButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OKButton.Click
        On_OK()
    End Sub
    '************************************************************************************************************************************

    'Sub On_OK() **************************************************************************************************************
    'OK wurde gewählt
    Private Sub On_OK()

        ' Both start as empty strings; whatever GetPhoneNoFromDisplay leaves in them is what the
        ' OK event carries, so an empty text box can reach subscribers as two empty values.
        Dim strPhoneNo As String
        Dim strShow As String
        strPhoneNo = ""
        strShow = ""

        ' This reverses MakePhoneNoDisplay, splitting the visible text into the number and the
        ' show value.
        vsclsCurrentPhoneNumber.GetPhoneNoFromDisplay(TextBoxPhoneNo.Text, strPhoneNo, strShow)

        ' Subscribers get the converted values, and the form hides only after they return.
        RaiseEvent Event_SendSMS_OnOK(strPhoneNo, strShow)
        Me.Hide()

    End Sub 'On_OK()
    '*************************************************************************************************************************************

    'Sub SCOnTextBoxPhoneNo() *************************************************************************************************
    Private Sub SCOnTextBoxPhoneNo()
        TextBoxPhoneNo.Focus()
    End Sub
    '***************************************************************************************************************************

    '******************************************************************************************************************************
    'Sub On_Event_PhoneNumbers_OnOK() *******************************************************************************************
    'Phonenumber selection: OK
    Private Sub On_Event_PhoneNumbers_OnOK(ByVal strPhoneNoPara As String, ByVal strShow As String, ByVal enModusPara As frmPhoneNumbers.enModus) Handles objfrmPhoneNumbers.Event_PhoneNumbers_OnOK

        'Is SMS-send
        If enModusPara = frmPhoneNumbers.enModus.SMSSEND Then
        Else
            ' Selections made in any other mode of frmPhoneNumbers are ignored and leave the text
            ' box untouched.
            Return
        End If

        'Für Phonenumber z.B.: W übersetzen
        TextBoxPhoneNo.Text = vsclsCurrentPhoneNumber.MakePhoneNoDisplay(strPhoneNoPara, strShow)

        ' The picker window was shown on top, so this form is brought forward again with focus on
        ' the number it just received.
        TextBoxPhoneNo.Focus()
        Me.BringToFront()

    End Sub
    '**************************************************************************************************************************************
    'Sub Start_PhoneNoChoice() ************************************************************************************************
    'Create phoneNumbers
    Private Sub Start_PhoneNoChoice()


        'If not creaed
        If objfrmPhoneNumbers Is Nothing Then
            ' Normally MyNew has already created the instance; this only covers the case where the
            ' field is Nothing.
            objfrmPhoneNumbers = New frmPhoneNumbers
        End If

        ' Initializing with SMSSEND makes the picker's later OK event pass the mode check in
        ' On_Event_PhoneNumbers_OnOK. Show is modeless, so the chosen number arrives later through
        ' that event rather than as a return value.
        objfrmPhoneNumbers.Init_frmAppPhoneNumbers(frmPhoneNumbers.enModus.SMSSEND)
        objfrmPhoneNumbers.Show()

    End Sub 'Start_PhoneNoChoice()
    '***************************************************************************************************************************


    'Click on Button
    Private Sub PhoneNoChoiceButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PhoneNoChoiceButton.Click

        ' Shares Start_PhoneNoChoice with the phone number choice menu item.
        Start_PhoneNoChoice()

    End Sub 'PhoneNoChoiceButton_Click()
    '****************************************************************************************************************************
    'Sub On_ClearPhoneNoText() ************************************************************************************************
    'Löschen des Telefonnummerstextes
    Private Sub On_ClearPhoneNoText()

        ' After clearing, an OK sends the empty text through GetPhoneNoFromDisplay.
        TextBoxPhoneNo.Text = ""
        TextBoxPhoneNo.Focus()

    End Sub 'On_ClearPhoneNoText()
    '****************************************************************************************************************************


    '****************************************************************************************************************************
    '*************************** MENU ACTIONS **********************************************************************************

    'MI_SendSMS
    Private Sub MenuItem2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_Send.Click
        ' The Send menu item takes exactly the same path as the OK button.
        On_OK()

    End Sub 'MenuItem2_Click()

    '**********************************************************************************************************************
    Private Sub MenuItem3_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Has no Handles clause, so it runs only when attached to a menu item elsewhere; it then
        ' takes the same cancel path as CancelButton.
        On_Cancel()

    End Sub

    'MenuItem4_Click() ************************************************************************************************************
    Private Sub MenuItem4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_PhonenumberChoice.Click
        ' Opens the same SMSSEND picker as PhoneNoChoiceButton.
        Start_PhoneNoChoice()

    End Sub
    '*****************************************************************************************************************************

    'Sub MenuItem5_Click() ****************************************************************************************************
    'Focus on phonenumber
    Private Sub MenuItem5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_Phonenumber.Click
        ' Only moves focus and leaves the text and the selection as they are.
        TextBoxPhoneNo.Focus()
    End Sub
    '**************************************************************************************************************************************

    'MenuItem6_Click() ************************************************************************************************************
    Private Sub MenuItem6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_ClearPhonenumber.Click
        ' Uses the same clearing routine, which also returns focus to the text box.
        On_ClearPhoneNoText()

    End Sub 'MenuItem6_Click()
    '****************************************************************************************************************************

    'Sub TextBoxPhoneNo_LostFocus() *******************************************************************************************
    Private Sub TextBoxPhoneNo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxPhoneNo.LostFocus
        ' Leaving the text box sets the speak flag back to True.
        boSpeakSMSPhoneNoInfo = True
    End Sub 'TextBoxPhoneNo_LostFocus()
    '**************************************************************************************************************************

    'Sub OnMyDeactivate() *****************************************************************************************************
    Private Sub OnMyDeactivate(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Deactivating the form, for example when the picker window takes focus, also sets the
        ' speak flag back to True.
        boSpeakSMSPhoneNoInfo = True
    End Sub 'OnMyDeactivate()
    '***************************************************************************************************************************
End Class
