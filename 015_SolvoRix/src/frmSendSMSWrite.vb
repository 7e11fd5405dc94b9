' A form for typing one SMS text to a phone number, showing the live character count as the user
' types. On send it asks the shared PDU coder how many SMS the text needs in the active code mode.
' A count above one opens a yes/no dialog, and its callback finishes the send. Otherwise the text
' is converted for that mode, raised with the stored number and display string through
' Event_SendSMSWrite_OnOK, and the form hides. The form is hidden rather than closed, so its text
' stays between uses, and Init_frmSendSMSWrite replaces the number and refreshes the counter.
Imports System.Object
Imports Pronto.System
Imports System.Threading.Thread
Imports System.Windows.Forms
Imports Pronto.StandardDialogs.MsgBox

Partial Public Class frmSendSMSWrite
	  Inherits System.Windows.Forms.Form


#Region " Classes of Resouce Strings "
	''' <summary>
	''' Holds the English default texts; MyNew passes an instance to LocalizeStrings with Phone.XML,
	''' which fills in the texts used in the dialog.
	''' </summary>
	Public Class clsSendSMSWriteStrings
		Public Msg_PDU7BitCapacity As String = "With PDU 7 Bit a single SMS can maximum have 160 characters"
		Public Msg_PDU8BitCapacity As String = "With PDU 8 Bit a single SMS can maximum have 140 characters"
		Public Msg_PDUUnicodeCapacity As String = "With PDU Unicode a single SMS can maximum have 70 characters"
		Public Msg_SendAsConcatenatedSMS As String = "Do you want to send your Text as related, concatenated SMS"
		Public Msg_SMSCountForText As String = "Count of needed SMS for the text :"
	End Class
#End Region


#Region " Form - Variables (Resources / Global Variables)"
	''' <summary>
	''' Shared, so constructing another form replaces the strings object seen by every instance.
	''' </summary>
	Public Shared m_objclsSendSMSWriteStrings As clsSendSMSWriteStrings
#End Region

#Region " Form - Variables (Members)"
	Private boInitForm As Boolean = False
  Private boSpeakSMSText As Boolean = True
	Private m_strPhoneNumber As String
	Private m_strPhoneNumberShow As String

	''' <summary>
	''' Carries the converted SMS text, the raw number given to Init_frmSendSMSWrite and its display
	''' string, in that order.
	''' </summary>
	Public Event Event_SendSMSWrite_OnOK(ByVal strSMSText As String, ByVal strPhoneNumberPara As String, ByVal strShowPara As String)
	Public Event Event_SendSMSWrite_OnCancel()

#End Region


#Region " Windows Form Designer generated code "

	''' <summary>
	''' Must run after InitializeComponent, because it refers to SendenButton and CancelButton.
	''' Mapping Esc to CancelButton makes Esc take the same On_Cancel path.
	''' </summary>
	Private Sub MyNew()
		AddHandler Me.Deactivate, AddressOf OnMyDeactivate
		Me.FormReader = New Pronto.FormReader(Me, False)
		m_objclsSendSMSWriteStrings = New clsSendSMSWriteStrings()
		With FormReader
			.LocalizeStrings(m_objclsSendSMSWriteStrings, "Phone.XML", "")
			.LocalizeControls("Phone.XML", Nothing)
			.SetDefaultButton(SendenButton)
			.SetCancelButton(CancelButton)    'set cancel button (activate Esc-Taste mapping to the specified button)
		End With
	End Sub

	''' <summary>
	''' Call this before each showing; it overwrites the number pair, and the counter refresh makes
	''' the count match any text left from an earlier use.
	''' </summary>
	Public Sub Init_frmSendSMSWrite(ByVal strPhoneNumberPara As String, ByVal strShowPara As String)
		m_strPhoneNumber = strPhoneNumberPara
		m_strPhoneNumberShow = strShowPara

		If boInitForm = False Then
			boInitForm = True
		End If
		On_SMSTextBox_Change()
		SMSTextBox.Focus()
	End Sub

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call
		MyNew()
	End Sub

	Private WithEvents FormReader As Pronto.FormReader

#End Region

#Region " Methods - Form "

#Region " Internal functions "

	Private Sub On_SMSTextClear()
		SMSTextBox.Text = ""
		SMSTextBox.Focus()
	End Sub
#End Region

#Region " Events - OK / Cancel (for button and menu)"

	Private Sub SendenButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SendenButton.Click
		On_OK()
	End Sub

	Private Sub On_OK()
    'Wenn mehr als ein SMS zu versenden ist, dann abfragen, ob wirklich so versendet werden soll.
    Dim strSMSTextPara As String
    Dim lngQuantity As Integer
    Dim lngUsedImpl As Integer = 0
    ' The count is based on the number of characters typed, not on the converted text. The message
    ' texts give one-SMS limits of 160, 140 and 70 characters for 7-bit, 8-bit and Unicode modes.
    lngQuantity = clsPhoneGlobal.objclsphoneDeviceLevel.objclsPDUSMSCoding.NeedConcatenatedSMSCount(clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode, SMSTextBox.Text.Length, lngUsedImpl)
    If lngQuantity > 1 Then
      Dim strMessageText As String = ""
      ' Any other mode leaves the prefix empty, so the dialog starts with the question itself.
      Select Case clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode
        Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_7BIT
          strMessageText = m_objclsSendSMSWriteStrings.Msg_PDU7BitCapacity & " "
        Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_8BIT
          strMessageText = m_objclsSendSMSWriteStrings.Msg_PDU8BitCapacity & " "
        Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_UNICODE
          strMessageText = m_objclsSendSMSWriteStrings.Msg_PDUUnicodeCapacity & " "
      End Select
      strMessageText = strMessageText & m_objclsSendSMSWriteStrings.Msg_SendAsConcatenatedSMS & " "
      strMessageText = strMessageText & m_objclsSendSMSWriteStrings.Msg_SMSCountForText & " " & lngQuantity.ToString
      ' Sending does not happen here; it continues in MB_ConcatenatedSMS once the user answers, so
      ' On_OK returns without raising an event.
      Pronto.StandardDialogs.MsgBox.Show(strMessageText, Pronto.StandardDialogs.MsgBox.enButtons.YesNo, Pronto.StandardDialogs.MsgBox.enDefaultBt.YesFirst, AddressOf MB_ConcatenatedSMS)
    Else
      ' If the conversion throws, the raw text is sent instead, so a coding failure never blocks
      ' the send.
      Try
        strSMSTextPara = SMSTextBox.Text
        strSMSTextPara = clsPhoneGlobal.objclsphoneDeviceLevel.objclsPDUSMSCoding.TransformPCCharStringToSpecialSMSCharString(clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode, strSMSTextPara)
      Catch exP As Exception
        strSMSTextPara = SMSTextBox.Text
      End Try
      RaiseEvent Event_SendSMSWrite_OnOK(strSMSTextPara, m_strPhoneNumber, m_strPhoneNumberShow)
      Me.Hide()
    End If
	End Sub

  ''' <summary>
  ''' Yes repeats the single-SMS send path of On_OK, converting with the same fallback. Any other
  ''' answer keeps the form open and returns focus to the text so it can be shortened.
  ''' </summary>
  Private Sub MB_ConcatenatedSMS(ByVal result As System.Windows.Forms.DialogResult)
    Dim strSMSTextPara As String
    Select Case result
      Case System.Windows.Forms.DialogResult.Yes
        Try
          strSMSTextPara = SMSTextBox.Text
          strSMSTextPara = clsPhoneGlobal.objclsphoneDeviceLevel.objclsPDUSMSCoding.TransformPCCharStringToSpecialSMSCharString(clsPhoneGlobal.objConnectionConfigData.ProfileActiveSMSCodeMode, strSMSTextPara)
        Catch exP As Exception
          strSMSTextPara = SMSTextBox.Text
        End Try
        RaiseEvent Event_SendSMSWrite_OnOK(strSMSTextPara, m_strPhoneNumber, m_strPhoneNumberShow)
        Me.Hide()
      Case Else
        SMSTextBox.Focus()
    End Select
  End Sub

	''' <summary>
	''' Leaves the typed text in place, so it is still there the next time the form is shown.
	''' </summary>
	Private Sub On_Cancel()
		RaiseEvent Event_SendSMSWrite_OnCancel()
		Me.Hide()
	End Sub

	Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
		On_Cancel()
	End Sub


  Private Sub SCOnSMSTextBox()
    SMSTextBox.Focus()
  End Sub
  Private Sub SCOnCharCounterBox()
    CharCounterBox.Focus()
  End Sub

#End Region

#Region " Events from Change of SMSTextBox"

	''' <summary>
	''' Exceptions are swallowed so that a failing counter update never interrupts typing.
	''' </summary>
	Private Sub SMSTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SMSTextBox.TextChanged
		Try
			On_SMSTextBox_Change()
		Catch ex As Exception
		End Try
	End Sub

	Private Sub On_SMSTextBox_Change()
    Try
      ' Shows the raw character count only, not the number of SMS needed; a 200-character text
      ' shows 200.
      CharCounterBox.Text = SMSTextBox.TextLength.ToString
    Catch ex As Exception
    End Try
	End Sub

#End Region

#Region " Events to get focus "
  ''' <summary>
  ''' The Send menu item uses the same path as the Send button, including the concatenation
  ''' question.
  ''' </summary>
  Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Send.Click
    On_OK()
  End Sub

  Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    On_Cancel()
  End Sub

  Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_SMSText.Click
    SMSTextBox.Focus()
  End Sub

  Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ClearSMSText.Click
    On_SMSTextClear()
  End Sub

  Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_QuantityChars.Click
    CharCounterBox.Focus()
  End Sub

  Private Sub SMSTextBox_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SMSTextBox.LostFocus
    boSpeakSMSText = True
  End Sub
  Private Sub OnMyDeactivate(ByVal sender As Object, ByVal e As System.EventArgs)
    boSpeakSMSText = True
  End Sub
#End Region

#End Region

End Class
