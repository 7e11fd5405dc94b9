' Shows the SMS messages in the shared objvsclsSMS list, with phone numbers in one list box and
' the selected message's text and date beside it. The form has three modes, kept in propShowModus.
' FillPhoneList and Reset set mode 1, where the list box holds messages. ResetOnReadSMS sets mode
' 0, where a reading status line is shown, and ReadError sets mode 2. The selection, send,
' name-lookup and delete paths read the selected message only in mode 1. Sending, cancelling and
' re-reading are raised as events for the owner, and device-side deletions come back through a
' handler that Init_frmSMS registers once.
Imports Pronto.Applications.Phone
Imports Pronto.StandardDialogs

Public Class frmSMS

    ''' <summary>
    ''' Position in SMSList whose text and date FillPhoneList shows first; it matches the entry that
    ''' FillPhoneList then selects.
    ''' </summary>
    Private Const C_RECENT_SMS_INDEX As Integer = 0

    Private WithEvents FormReader As Pronto.FormReader

    Private objclsStr As frmSMS_Strings

    Public Event Event_Done(ByVal intStatus As Integer)
    Public Event Event_SMS_SEND(ByVal strPhoneNo As String, ByVal strPhoneNoName As String, ByVal strSMSText As String)
    Public Event Event_CANCELREADINGSMS()
    Public Event Event_SMS_READALL_NEW()

    ''' <summary>
    ''' Called from the constructor after InitializeComponent, so the controls that LocalizeControls
    ''' works on already exist. The strings object is created first because it is passed to
    ''' LocalizeStrings.
    ''' </summary>
    Private Sub MyNew()

        Me.objclsStr = New frmSMS_Strings

        Me.FormReader = New Pronto.FormReader(Me, False)

        With Me.FormReader
            .LocalizeControls("Phone.XML", Nothing)
            .LocalizeStrings(Me.objclsStr, "Phone.XML", "")
            .SetCancelButton(Me.CancelButton)
        End With

    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        Me.MyNew()

    End Sub

    ''' <summary>
    ''' Leaves an empty list in mode 1, so later selection changes are treated as message
    ''' selections.
    ''' </summary>
    Public Sub Reset()

        Me.SMSTextTextBox.Text = ""
        Me.DateTextBox.Text = ""
        Me.SMSPhoneNoListBox.Items.Clear()

        Me.propShowModus = 1

    End Sub

    ''' <summary>
    ''' The mode is set to 0 before the status line is added. The SelectedIndexChanged handler then
    ''' ignores the selection of that line instead of looking it up in SMSList.
    ''' </summary>
    Public Sub ResetOnReadSMS()

        Me.SMSTextTextBox.Text = ""
        Me.DateTextBox.Text = ""

        Me.propShowModus = 0

        Me.SMSPhoneNoListBox.Items.Clear()

        Dim strPhoneNoDisplay As String
        strPhoneNoDisplay = Me.objclsStr.SMSRead
        Me.SMSPhoneNoListBox.Items.Add(strPhoneNoDisplay)

        Me.SMSPhoneNoListBox.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Like ResetOnReadSMS, but shows the error text and sets mode 2, so the list-based actions
    ''' stay disabled until FillPhoneList runs.
    ''' </summary>
    Public Sub ReadError()

        Me.SMSTextTextBox.Text = ""
        Me.DateTextBox.Text = ""

        Me.propShowModus = 2

        Me.SMSPhoneNoListBox.Items.Clear()

        Dim strPhoneNoDisplay As String
        strPhoneNoDisplay = Me.objclsStr.SMSRead_Error
        Me.SMSPhoneNoListBox.Items.Add(strPhoneNoDisplay)

        Me.SMSPhoneNoListBox.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' Replaces the status line with a progress text built from the setting counters. For example,
    ''' with current 3 and max 20 it shows "reading S M S ; 3 from 20 Memorycells". In mode 1 it
    ''' returns at once, so a message list already on screen is not overwritten.
    ''' </summary>
    Public Sub SMSReadCounter(ByVal intCounter As Integer)

        If Me.propShowModus = 1 Then
            Exit Sub
        End If

        Me.SMSPhoneNoListBox.Items.Clear()

        Dim strPhoneNoDisplay As String

        strPhoneNoDisplay = Me.objclsStr.SMSRead & " ; " & objclsPhoneSettingData.StorageCounterCurrent & _
                        " " & Me.objclsStr.from & " " & objclsPhoneSettingData.StorageCounterMax & " " & _
                        Me.objclsStr.Memorycells

        Me.SMSPhoneNoListBox.Items.Add(strPhoneNoDisplay)

        Me.SMSPhoneNoListBox.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' The order of these items defines the value stored in SMSShownState: 0 all, 1 unread, 2 read,
    ''' 3 all memory cells.
    ''' </summary>
    Private Sub FillShownStatusList()

        Try

            Me.ShownStatusListBox.Items.Clear()

            Me.ShownStatusListBox.Items.Add(Me.objclsStr.SHOWNSTATUS_ALL)
            Me.ShownStatusListBox.Items.Add(Me.objclsStr.SHOWNSTATUS_UNREAD)
            Me.ShownStatusListBox.Items.Add(Me.objclsStr.SHOWNSTATUS_READ)
            Me.ShownStatusListBox.Items.Add(Me.objclsStr.SHOWNSTATUS_ALL_DATA)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Restores the saved filter by index. An out-of-range stored value throws and is swallowed,
    ''' leaving the list box unselected.
    ''' </summary>
    Private Sub SetShownStatusList()

        Try

            Me.ShownStatusListBox.SelectedIndex = objclsPhoneSettingData.SMSShownState

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds the list from SMSList and always switches to mode 1. The mode is set before the
    ''' items are added so that selecting entry 0 triggers SMSPhoneNoListBox_SelectedIndexChanged,
    ''' which loads that entry's text and date again. An empty list clears the text and date and
    ''' leaves nothing selected.
    ''' </summary>
    Public Sub FillPhoneList()

        Me.SMSPhoneNoListBox.Items.Clear()

        If objvsclsSMS.SMSList.Count = 0 Then

            Me.SMSTextTextBox.Text = ""
            Me.DateTextBox.Text = ""

        Else
            Dim strSMSText As String = objvsclsSMS.SMSList(C_RECENT_SMS_INDEX).SMSText

            Dim enSmsCodeModus As ConnectionConfigData.enSMSCODEMODUS
            enSmsCodeModus = objvsclsSMS.SMSList(C_RECENT_SMS_INDEX).Coding
            SMSTextSpecialCharChange(enSmsCodeModus, strSMSText)

            Me.SMSTextTextBox.Text = strSMSText
            Me.DateTextBox.Text = objvsclsSMS.SMSList(C_RECENT_SMS_INDEX).SMSDateShowString

        End If

        Me.propShowModus = 1

        Dim intIndex As Integer

        For intIndex = 0 To objvsclsSMS.SMSList.Count - 1

            Me.SMSPhoneNoListBox.Items.Add(objvsclsSMS.SMSList(intIndex).PhoneNumberDisplay)

        Next

        If objvsclsSMS.SMSList.Count <> 0 Then
            Me.SMSPhoneNoListBox.SelectedIndex = 0
        End If

    End Sub

    ''' <summary>
    ''' Only 7-bit PDU messages are converted from SMS special characters to PC characters; other
    ''' codings keep their text. Because the text is passed ByRef, a failed conversion leaves it
    ''' unchanged.
    ''' </summary>
    Private Sub SMSTextSpecialCharChange(ByVal enSMSCodeModus As ConnectionConfigData.enSMSCODEMODUS, ByRef strSMSText As String)

        Try

            If enSMSCodeModus = ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_7BIT Then
                strSMSText = objclsphoneDeviceLevel.objclsPDUSMSCoding.TransformSpecialSMSCharStringToPCCharString(strSMSText)
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs only when ChangeFlagSMSRead is set. It remembers the selected message's storage index,
    ''' rebuilds the data and the list, then reselects that message by its index. Any lookup result
    ''' that is not above zero keeps the first entry, which FillPhoneList already selected.
    ''' </summary>
    Public Sub Actualisation()

        Try

            If objvsclsSMS.ChangeFlagSMSRead = True Then

                Dim strSMSIndex As String = ""
                ' Throws when nothing is selected (SelectedIndex -1). The empty index then skips
                ' the reselection below.
                Try
                    strSMSIndex = objvsclsSMS.SMSList(Me.SMSPhoneNoListBox.SelectedIndex).StorageIndex
                Catch ex As Exception

                End Try


                objvsclsSMS.ProcessSMSData()
                FillPhoneList()

                If strSMSIndex.Length <> 0 Then
                    Dim intIndex As Integer = objvsclsSMS.GetIndexFromSMSIndex(strSMSIndex)
                    If intIndex > 0 Then
                        Me.SMSPhoneNoListBox.SelectedIndex = intIndex
                    End If
                End If

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Raises status 0 before hiding, so the owner is told before the form disappears.
    ''' </summary>
    Private Sub OnCancel()

        RaiseEvent Event_Done(0)

        Me.Hide()

    End Sub

    Private Sub OnCancelReadingSMS()

        RaiseEvent Event_CANCELREADINGSMS()

    End Sub

    ''' <summary>
    ''' In mode 1 the recipient is the settings prefix followed by the selected message's number. In
    ''' other modes both number and name stay empty. The text is converted to the active SMS coding
    ''' before its length is used to count parts.
    ''' </summary>
    Private Sub On_Send()

        Dim strPhoneNo As String = ""
        Dim strPhoneNoName As String = ""
        Dim intIndex As Integer

        Try

            If Me.propShowModus = 1 Then
                intIndex = Me.SMSPhoneNoListBox.SelectedIndex
                strPhoneNo = objclsPhoneSettingData.PHONENOPREFIX & objvsclsSMS.SMSList(intIndex).PhoneNumber
                strPhoneNoName = objvsclsSMS.SMSList(intIndex).PhoneNumberName
            End If

        Catch ex As Exception

        End Try

        Dim strSMSText As String
        Try
            strSMSText = Me.SMSTextTextBox.Text
            strSMSText = objclsphoneDeviceLevel.objclsPDUSMSCoding.TransformPCCharStringToSpecialSMSCharString(objConnectionConfigData.ProfileActiveSMSCodeMode, strSMSText)
        Catch
            ' When the conversion fails, the unconverted text is sent and counted.
            strSMSText = Me.SMSTextTextBox.Text
        End Try

        Dim intSMSCount As Integer
        Try
            Dim intSMSCharsCur As Integer = 0
            ' Counts the SMS parts the converted text needs. If the count throws, the catch falls
            ' through and the message is sent directly.
            intSMSCount = objclsphoneDeviceLevel.objclsPDUSMSCoding.NeedConcatenatedSMSCount(objConnectionConfigData.ProfileActiveSMSCodeMode, strSMSText.Length, intSMSCharsCur)
            If intSMSCount > 1 Then
                Dim strMsg As String = ""
                Select Case objConnectionConfigData.ProfileActiveSMSCodeMode
                    Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_7BIT
                        strMsg = frmSendSMSWrite.m_objclsSendSMSWriteStrings.Msg_PDU7BitCapacity & " "
                    Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_8BIT
                        strMsg = frmSendSMSWrite.m_objclsSendSMSWriteStrings.Msg_PDU8BitCapacity & " "
                    Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_UNICODE
                        strMsg = frmSendSMSWrite.m_objclsSendSMSWriteStrings.Msg_PDUUnicodeCapacity & " "
                End Select
                strMsg &= frmSendSMSWrite.m_objclsSendSMSWriteStrings.Msg_SendAsConcatenatedSMS & " "
                strMsg &= frmSendSMSWrite.m_objclsSendSMSWriteStrings.Msg_SMSCountForText & " " & intSMSCount.ToString
                ' The values are kept in fields because the dialog answers through
                ' MB_ConcatenatedSMS, after On_Send has returned.
                Me.m_strPhoneNo = strPhoneNo
                Me.m_strPhoneNoName = strPhoneNoName
                Me.m_strSMSText = strSMSText

                MsgBox.Show(strMsg, MsgBox.enButtons.YESNO, MsgBox.enDefaultBt.BT1, New MsgBox.MsgBoxDone(AddressOf MB_ConcatenatedSMS))
                ' Leaves without sending. Sending then depends only on the answer given in
                ' MB_ConcatenatedSMS.
                Exit Sub
            End If
        Catch
        End Try

        RaiseEvent Event_SMS_SEND(strPhoneNo, strPhoneNoName, strSMSText)

        Me.Hide()

    End Sub
    ''' <summary>
    ''' Number, name and text held for the concatenation dialog; only On_Send sets them and only
    ''' MB_ConcatenatedSMS reads them.
    ''' </summary>
    Private m_strSMSText As String
    Private m_strPhoneNo As String
    Private m_strPhoneNoName As String

    ''' <summary>
    ''' Yes sends the stored message and hides the form. Any other answer keeps the form open with
    ''' the focus on the text for editing.
    ''' </summary>
    Private Sub MB_ConcatenatedSMS(ByVal result As System.Windows.Forms.DialogResult)

        Select Case result

            Case System.Windows.Forms.DialogResult.Yes
                RaiseEvent Event_SMS_SEND(Me.m_strPhoneNo, Me.m_strPhoneNoName, Me.m_strSMSText)

                Me.Hide()

            Case Else
                Me.SMSTextTextBox.Focus()

        End Select

    End Sub

    ''' <summary>
    ''' Looks up a contact name for the selected message's number and stores it for that number. It
    ''' does nothing outside mode 1, when nothing is selected, or when no name is found.
    ''' </summary>
    Private Sub OnGetPhoneNoName()

        Try

            Dim intIndex As Integer
            Dim strPhoneNo As String
            Dim strName As String = ""

            If Me.propShowModus <> 1 Then
                Exit Sub
            End If

            intIndex = Me.SMSPhoneNoListBox.SelectedIndex
            If intIndex < 0 Then
                Exit Sub
            End If

            strPhoneNo = objvsclsSMS.SMSList(intIndex).PhoneNumber

            clsPhoneContacts.Search_NameForCallPhoneNo(strPhoneNo, objclsPhoneSettingData.AutoPhoneNoToNameSearchSort, strName)

            If strName.Length = 0 Then
                Exit Sub
            End If

            objvsclsSMS.UpdatePhoneNoName(strPhoneNo, strName)
            Me.FillPhoneList()
            ' FillPhoneList moved the selection to entry 0, so the entry the user had chosen is
            ' selected again here.
            Me.SMSPhoneNoListBox.SelectedIndex = intIndex

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Acts only in mode 1. A single message is deleted on the device by its storage index and
    ''' storage name; a message with a concatenation ID is deleted through DeleteConcatenatedSMS
    ''' instead.
    ''' </summary>
    Private Sub OnDeleteSMS()

        If Me.propShowModus <> 1 Then
            Exit Sub
        End If

        Try

            Dim intSMSObjectID As Integer
            Dim strSMSIndex As String
            Dim strStorageName As String
            Dim strConcatSMSID As String

            intSMSObjectID = objvsclsSMS.SMSList(Me.SMSPhoneNoListBox.SelectedIndex).ObjectID
            strSMSIndex = objvsclsSMS.SMSList(Me.SMSPhoneNoListBox.SelectedIndex).StorageIndex
            strStorageName = objvsclsSMS.SMSList(Me.SMSPhoneNoListBox.SelectedIndex).StorageName

            objvsclsSMS.NotifyDeleteSMS(intSMSObjectID)

            strConcatSMSID = objvsclsSMS.SMSList(Me.SMSPhoneNoListBox.SelectedIndex).ConcatenatedSMSID
            If strConcatSMSID.Length = 0 Then
                objclsphoneDeviceLevel.DeleteSMS(strSMSIndex, strStorageName)
            Else
                objvsclsSMS.DeleteConcatenatedSMS(strConcatSMSID)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Handles the AT command manager's delete notification, registered once in Init_frmSMS. It
    ''' removes the message with the given storage index, rebuilds the list, and reselects the
    ''' earlier message by its storage index, in the same way as Actualisation.
    ''' </summary>
    Private Sub ATCommandManager_ATCommand_OnDeleteSMS(ByVal strSMSIndex As String)

        Try

            Dim strSMSIndexSel As String = ""

            Try
                strSMSIndexSel = objvsclsSMS.SMSList(Me.SMSPhoneNoListBox.SelectedIndex).StorageIndex
            Catch ex As Exception

            End Try

            objvsclsSMS.DleteSMS(strSMSIndex)

            FillPhoneList()

            If strSMSIndexSel.Length <> 0 Then
                Dim intIndex As Integer = objvsclsSMS.GetIndexFromSMSIndex(strSMSIndexSel)

                If intIndex > 0 Then
                    Me.SMSPhoneNoListBox.SelectedIndex = intIndex
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub On_Clear_SMSText()

        Me.SMSTextTextBox.Text = ""

        Me.SMSTextTextBox.Focus()

    End Sub

    Private Sub SCOnSMSPhoneNoListBox()

        Me.SMSPhoneNoListBox.Focus()

    End Sub

    Private Sub SCOnSMSTextTextBox()

        Me.SMSTextTextBox.Focus()

    End Sub

    Private Sub SCOnDateTextBox()

        Me.DateTextBox.Focus()

    End Sub

    Private Sub SCOnShownStatusListBox()

        Me.ShownStatusListBox.Focus()

    End Sub

    ''' <summary>
    ''' Display mode: 1 for the message list, 0 for reading in progress, 2 for a read error. It
    ''' starts at 1.
    ''' </summary>
    Dim intShowModus As Integer = 1
    Public Property propShowModus() As Integer
        Get
            Return intShowModus
        End Get
        Set(ByVal Value As Integer)
            intShowModus = Value
        End Set
    End Property

    ''' <summary>
    ''' The one-time setup is guarded by boInitForm. boInitForm is set only after
    ''' SetShownStatusList, so the selection change that call causes does not write settings or
    ''' reload the list.
    ''' </summary>
    Public Sub Init_frmSMS()

        If boInitForm = False Then

            Me.FillShownStatusList()

            Me.SetShownStatusList()

            AddHandler objvsclsATCommandManager.ATCommand_OnDeleteSMS, AddressOf Me.ATCommandManager_ATCommand_OnDeleteSMS

            boInitForm = True

        End If

        Me.SMSPhoneNoListBox.Focus()

    End Sub
    ''' <summary>
    ''' Also gates ShownStatusListBox_SelectedIndexChanged, which ignores changes until setup is
    ''' done.
    ''' </summary>
    Dim boInitForm As Boolean = False

    ''' <summary>
    ''' Loads the chosen message's text (converted for 7-bit coding) and its date. In the status
    ''' modes the single line in the list is not a message, so nothing is loaded.
    ''' </summary>
    Private Sub SMSPhoneNoListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles SMSPhoneNoListBox.SelectedIndexChanged

        If Me.propShowModus <> 1 Then
            Exit Sub
        End If

        Try

            Dim intIndex As Integer = Me.SMSPhoneNoListBox.SelectedIndex
            Dim strSMSText As String = objvsclsSMS.SMSList(intIndex).SMSText

            Dim enSmsCodeModus As ConnectionConfigData.enSMSCODEMODUS
            enSmsCodeModus = objvsclsSMS.SMSList(intIndex).Coding

            SMSTextSpecialCharChange(enSmsCodeModus, strSMSText)

            Me.SMSTextTextBox.Text = strSMSText
            Me.DateTextBox.Text = objvsclsSMS.SMSList(intIndex).SMSDateShowString

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Saves the chosen filter index to the settings and writes them at once. In mode 1 it then
    ''' rebuilds the SMS data and the list, so the filter takes effect immediately. In the status
    ''' modes the filter is only stored.
    ''' </summary>
    Private Sub ShownStatusListBox_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShownStatusListBox.SelectedIndexChanged

        Try

            If boInitForm = False Then
                Exit Sub
            End If

            Dim intShownStatus As Integer = Me.ShownStatusListBox.SelectedIndex
            objclsPhoneSettingData.SMSShownState = intShownStatus

            objclsPhoneSettingData.WriteAppPhoneSettings()

            If Me.propShowModus <> 1 Then
                Exit Sub
            End If

            objvsclsSMS.ProcessSMSData()
            Me.FillPhoneList()


        Catch ex As Exception

        End Try

    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.OnCancel()
    End Sub

    Private Sub ClearButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearButton.Click
        Me.OnDeleteSMS()
    End Sub

    Private Sub SendButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SendButton.Click
        Me.On_Send()
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_SMSSendTo.Click
        Me.On_Send()
    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_SMSDelete.Click
        Me.OnDeleteSMS()
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Phonenumber.Click
        Me.SMSPhoneNoListBox.Focus()
    End Sub

    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_SMSText.Click
        Me.SMSTextTextBox.Focus()
    End Sub

    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ClearSMSText.Click
        Me.On_Clear_SMSText()
    End Sub

    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Date.Click
        Me.DateTextBox.Focus()
    End Sub

    Private Sub MenuItem8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_CancelReadingSMS.Click
        Me.OnCancelReadingSMS()
    End Sub

    Private Sub MenuItem9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.OnCancel()
    End Sub

    Private Sub MenuItem10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_DetermineSenderUsingTheAddressbook.Click
        Me.OnGetPhoneNoName()
    End Sub

    Private Sub MenuItem11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Display.Click
        Me.ShownStatusListBox.Focus()
    End Sub

    ''' <summary>
    ''' Asks the owner to read all new messages; this form does no reading itself.
    ''' </summary>
    Private Sub MenuItem12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NewSMSReadIn.Click
        RaiseEvent Event_SMS_READALL_NEW()
    End Sub

    ''' <summary>
    ''' Default texts used for the status lines and the filter list. The instance is handed to
    ''' LocalizeStrings in MyNew.
    ''' </summary>
    Public Class frmSMS_Strings
        Public from As String = "from"
        Public SMSRead As String = "reading S M S"
        Public SMSRead_Error As String = "Error while reading S M S"
        Public Memorycells As String = "Memorycells"
        Public SHOWNSTATUS_ALL As String = "all incoming S M S"
        Public SHOWNSTATUS_UNREAD As String = "only unread S M S"
        Public SHOWNSTATUS_READ As String = "only read S M S"
        Public SHOWNSTATUS_ALL_DATA As String = "all memory cells"

    End Class
End Class
