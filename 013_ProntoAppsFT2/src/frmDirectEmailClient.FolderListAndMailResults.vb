' Connects the form's folder list and message actions to the mail client's events. A message
' action sets currentUserOperation and calls StartUserOperation, which fetches or decodes the
' message. When the client raises LOCALOperationEnded for the decode, ContinueUserOperation
' carries out the stored operation. POP, SMTP and IMAP progress, completion and error events
' become messages through ShowMessageIfAppIsActive, hiding any in-progress box first. State shared
' with the rest of the form includes crtFocusedContext, currentUserOperation, openEmailsList and
' listofShownForms.
Imports DirectMailClient
Imports DirectMailClient.Email.Tools
Imports DirectMailClient.util
Imports Pronto.StandardDialogs

Partial Public Class frmDirectEmailClient
    Inherits System.Windows.Forms.Form

#Region "Folders list"

    ''' <summary>
    ''' Keeps crtFocusedContext on FoldersList only while the list has focus; losing focus resets it
    ''' to None.
    ''' </summary>
    Private Sub lstFolders_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles lstFolders.GotFocus
        crtFocusedContext = FocusedContext.FoldersList
    End Sub

    Private Sub lstFolders_LostFocus(ByVal sender As Object, ByVal e As EventArgs) Handles lstFolders.LostFocus
        crtFocusedContext = FocusedContext.None
    End Sub

    ''' <summary>
    ''' Each selection change refreshes the shown message info for the newly selected folder.
    ''' </summary>
    Private Sub lstFolders_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles lstFolders.SelectedIndexChanged
        DisplayCurrentMessageInfo()
    End Sub

    ''' <summary>
    ''' Opens the selected folder: an IMAP folder asks the server for its messages (the first ones, or
    ''' the news of those loaded), a local folder shows its first message.
    ''' </summary>
    Private Sub FetchMessagesInfo()
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return
        If folder.type = FolderType.IMAP_FOLDER Then
            ' A count above zero means this folder already holds messages, so the client fetches
            ' info for those instead of the first batch.
            If folder.LocalMessagesCount > 0 Then
                oMailClient.FetchExistingMessagesinfo(folder)
            Else
                oMailClient.FetchFirstMessagesinfo(folder)
            End If
        Else
            ' A local folder needs no server call, so its info is shown and focus moves to
            ' txtEmailMessages here; the IMAP branch does neither.
            folder.GetFirstMessage()
            DisplayCurrentMessageInfo()
            txtEmailMessages.Focus()
        End If
    End Sub

#End Region

#Region "Messages"

    ''' <summary>
    ''' Starts currentUserOperation on a message: its text is needed first, so an IMAP message is
    ''' fetched from the server and then decoded, a local one decoded at once (LOCALOperationEnded).
    ''' </summary>
    Private Sub StartUserOperation(ByVal oMessage As MailMessage, ByVal oFolder As MailFolder)
        ' With a null message or folder nothing starts, and currentUserOperation keeps whatever
        ' value the caller set.
        If oMessage Is Nothing OrElse oFolder Is Nothing Then Return
        If oFolder.type = FolderType.IMAP_FOLDER Then
            ' The body arrives in IMAPMessageBodyReceived, which calls DecodeMessage, so both
            ' branches meet in LOCALOperationEnded as DECODE_MESSAGE.
            oMailClient.FetchMessageBody(oMessage, oFolder)
        Else
            oMailClient.DecodeMessage(oMessage, oFolder)
        End If
    End Sub

    Private Sub ContinueUserOperation(ByVal oMessage As MailMessage)
        ' Only OpenOrPreviewEmail resets currentUserOperation to None here; the reply and forward
        ' cases leave it as set, and any other value does nothing.
        Select Case currentUserOperation
            Case eUSEROperations.OpenOrPreviewEmail
                currentUserOperation = eUSEROperations.None
                OpenEmail(oMessage)
            Case eUSEROperations.Reply
                ReplyMessage(oMessage, ProntoAppsFT2.util.eReply.OnlyTo_ReplyTo)
            Case eUSEROperations.ReplyToAll
                ReplyMessage(oMessage, ProntoAppsFT2.util.eReply.ToAll)
            Case eUSEROperations.ReplyToSender
                ReplyMessage(oMessage, ProntoAppsFT2.util.eReply.OnlyToSender)
            Case eUSEROperations.Forward
                ' Here ForwardMessage gets True; the attachments-saved path in LOCALOperationEnded
                ' calls it with False.
                ForwardMessage(oMessage, True)
        End Select
    End Sub

    ''' <summary>The text goes into the editor, the header into the message form; the message is read.</summary>
    Private Sub OpenEmail(ByVal oMessage As MailMessage)
        Dim eFormat As Pronto.Editor.API.FileFormat = Pronto.Editor.API.FileFormat.PlainText
        ' Only RichTextFormat maps to the editor's rich text format; every other message format
        ' opens as plain text.
        If oMessage.messageFormat = eMessageFormats.RichTextFormat Then eFormat = Pronto.Editor.API.FileFormat.Microsoft_Rich_Text
        Dim oOpenEmail As New util.OpenEmailInfo
        oOpenEmail.openEmailMessage = oMessage
        oOpenEmail.Editor_OpenMailParams = Pronto.Editor.API.NewFile(GenerateFileName(oMessage.subject), eFormat, oMessage.MessageBody, True, True)
        ' The entry goes into openEmailsList before the view form is shown with it.
        openEmailsList.Add(oOpenEmail)
        Editor_SetEmailSpecificMenuEntries(True, False)
        If Not oMessage.read Then
            oMessage.read = True
            ' The read flag is written to the database only for non-IMAP messages; an IMAP message
            ' changes only in memory here.
            If Not oMessage.imapMessage Then PECDBHandler.Instance.UpdateMessageData(oMessage)
        End If
        formViewEmail.Show(oOpenEmail, False, localization)
    End Sub

    ''' <summary>Asks before deleting the marked messages, or the current one when none is marked.</summary>
    Private Sub DeleteMessages()
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return
        Dim sMsg As String
        ' Marked messages take precedence over the current one. For example, 3 marked gives "3
        ' <Marked> <YouWantToDeleteIt>" and DeleteMessagesDialogResult. With none marked and no
        ' current message, no dialog appears.
        If folder.NumberOfSelectedMessages > 0 Then
            sMsg = String.Format("{0} {1} {2}", folder.NumberOfSelectedMessages, localization.msg_Marked, localization.msg_YouWantToDeleteIt)
            ' The same text serves as both message arguments, with bt3 as the default button.
            MsgBox.Show(sMsg, sMsg, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.bt3, AddressOf DeleteMessagesDialogResult)
        ElseIf folder.CurrentMailMessage IsNot Nothing Then
            sMsg = String.Format("{0} {1} {2}", localization.msg_Message, folder.CurrentMailMessage.subject, localization.msg_YouWantToDeleteIt)
            MsgBox.Show(sMsg, sMsg, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.bt3, AddressOf DeleteCurrentMessageDialogResult)
        End If
    End Sub

    Private Sub InfoSpeakNumberOfSelectedItems()
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return
        ' Speaks the count followed by the marked text, for example "2 <Marked>".
        oFR.SpeechOut(folder.NumberOfSelectedMessages & " " & localization.msg_Marked, True)
    End Sub

    Private Sub AddFormToTheOpenFormsList(ByVal sFormName As String)
        ' Removing every equal name before adding keeps each name once, at the end, so the latest
        ' shown form is always last.
        listofShownForms.RemoveAll(Function(item As String) item.CompareTo(sFormName) = 0)
        listofShownForms.Add(sFormName)
    End Sub

    Private Function ReturnFreeDiskSpace(ByVal sPath As String) As Long
        ' Passes the path straight to the platform helper and returns its result unchanged.
        Return Pronto.Tools.Memory.GetFreeDiskSpace(sPath)
    End Function

#End Region

#Region "Results of the mail operations"

    Private Sub ShowOperationFailedMessage(ByVal sAccountName As String)
        ' The account name is joined to msg_OperationFailed with no separator added, and only
        ' msg_Account loses its trailing whitespace.
        Dim sMsg As String = localization.msg_OperationFailed & sAccountName & localization.msg_Account.TrimEnd()
        ShowMessageIfAppIsActive(sMsg, sMsg, False)
    End Sub

    Private Sub ShowOperationCompletedMessage(ByVal sDetails As String)
        Dim sMsg As String = localization.msg_OperationCompleted & " " & sDetails
        ShowMessageIfAppIsActive(sMsg, sMsg, False)
        ' The info is refreshed after the message so the list reflects what the operation changed.
        DisplayCurrentMessageInfo()
    End Sub

    Private Sub oMailClient_POPReceiveProgress(ByVal AccountName As String, ByVal MessageNo As Integer, ByVal MessageCount As Integer) Handles oMailClient.POPReceiveProgress
        ' Message 2 of 5 gives "2 <Of> 5 <DownloadingMessage>", with an empty second text and True
        ' as the progress flag.
        ShowMessageIfAppIsActive(String.Format("{0} {1} {2} {3}", MessageNo, localization.msg_Of, MessageCount, localization.msg_DownloadingMessage), "", True)
    End Sub

    Private Sub oMailClient_POPReceiveComplete(ByVal iNrOfReceivedMessages As Integer, ByVal isSilentOperation As Boolean) Handles oMailClient.POPReceiveComplete
        If formMyMessageBox.bShownWhenOperationInProgress Then formMyMessageBox.HideMe()
        ' The Inbox is re-sorted by date after every receive, before anything is displayed.
        oMailClient.folders.Inbox.SortAllEmailsByDate()
        ' A silent receive skips the completion message and only refreshes the info.
        If isSilentOperation Then
            DisplayCurrentMessageInfo()
        Else
            ShowOperationCompletedMessage(iNrOfReceivedMessages & " " & localization.msg_Messages)
        End If
    End Sub

    Private Sub oMailClient_POPErrorReceiving(ByVal AccountName As String, ByVal eError As eMailClientErrors, ByVal bCacheThisError As Boolean) Handles oMailClient.POPErrorReceiving
        ShowOperationFailedMessage(AccountName)
    End Sub

    Private Sub oMailClient_SMTPSendingMessage(ByVal accountName As String, ByVal messageNo As Integer, ByVal messagecount As Integer) Handles oMailClient.SMTPSendingMessage
        ' Message 1 of 3 gives "<PleaseWait> 1 <Of> 3".
        ShowMessageIfAppIsActive(String.Format("{0} {1} {2} {3}", localization.msg_PleaseWait, messageNo, localization.msg_Of, messagecount), "", True)
    End Sub

    Private Sub oMailClient_SMTPSendCompleted(ByVal oMailMessage As MailMessage, ByVal messagesSent As Integer, ByVal messagesCount As Integer) Handles oMailClient.SMTPSendCompleted
        If formMyMessageBox.bShownWhenOperationInProgress Then formMyMessageBox.HideMe()
        ' Reports sent against total, for example "<OperationCompleted> 2 <Of> 3 <Messages>".
        ShowOperationCompletedMessage(String.Format("{0} {1} {2} {3}", messagesSent, localization.msg_Of, messagesCount, localization.msg_Messages))
    End Sub

    Private Sub oMailClient_SMTPError(ByVal AccountName As String, ByVal eError As eMailClientErrors, ByVal iSentMessages As Integer, ByVal iTotalMessagesToSend As Integer) Handles oMailClient.SMTPError
        ShowOperationFailedMessage(AccountName)
    End Sub

    Private Sub oMailClient_IMAPError(ByVal AccountName As String, ByVal eError As eMailClientErrors) Handles oMailClient.IMAPError
        ShowOperationFailedMessage(AccountName)
    End Sub

    Private Sub oMailClient_IMAPMessageBodyReceived(ByVal oAccount As Account, ByVal sFolderName As String, ByVal oMailMessage As MailMessage) Handles oMailClient.IMAPMessageBodyReceived
        ' The folder is found by account and name. If it or the message is missing, no decode
        ' starts, so LOCALOperationEnded never fires for this body and the pending operation stays
        ' set.
        Dim oFolder As MailFolder = oMailClient.folders.ReturnFolderBasedOnAccountAndFolderName(oAccount, sFolderName)
        If oFolder IsNot Nothing AndAlso oMailMessage IsNot Nothing Then oMailClient.DecodeMessage(oMailMessage, oFolder)
    End Sub

    Private Sub oMailClient_LOCALError(ByVal localOperation As eLOCALOperations, ByVal ecError As eMailClientErrors) Handles oMailClient.LOCALError
        ' Clearing the pending operation keeps a later decode from carrying out the failed action.
        currentUserOperation = eUSEROperations.None
        ShowMessageIfAppIsActive(localization.msg_OperationFailed, localization.msg_OperationFailed, False)
    End Sub

    ''' <summary>
    ''' A decoded message gets its text and attachments and the user operation goes on; an encoded
    ''' one joins its folder (and is sent when it was put into the Outbox to be sent); saved
    ''' attachments are announced, or, saved for a forward, open the forward.
    ''' </summary>
    Private Sub oMailClient_LOCALOperationEnded(ByVal localOperation As eLOCALOperations, ByVal mailboxName As String, ByVal oMailMessage As MailMessage, ByVal accountEmail As String) Handles oMailClient.LOCALOperationEnded
        If formMyMessageBox.bShownWhenOperationInProgress Then formMyMessageBox.HideMe()
        Select Case localOperation
            Case eLOCALOperations.DECODE_MESSAGE
                ' The decoded result is read back from an XML file in the client's Temporary
                ' directory, keyed by messageID. When it cannot be read, the handler returns and
                ' currentUserOperation stays set.
                Dim oDecoded As MailMessage = MailMessage.FromTempXML(oMailClient.rootDirectory & "Temporary\", oMailMessage.messageID)
                If oDecoded Is Nothing Then Return
                oMailMessage.MessageBody = oDecoded.MessageBody
                oMailMessage.attachmentsList = oDecoded.attachmentsList
                oMailMessage.hasAttachments = oDecoded.hasAttachments
                ContinueUserOperation(oMailMessage)
            Case eLOCALOperations.ENCODE_MESSAGE
                ' Nothing as the account means the folder is looked up by mailbox name alone.
                Dim oFolder As MailFolder = oMailClient.folders.ReturnFolderBasedOnAccountAndFolderName(Nothing, mailboxName)
                If oFolder Is Nothing Then Return
                ' A message already in the folder under this ID is updated in the database rather
                ' than added a second time.
                If oFolder.ReturnMessageByUID(oMailMessage.messageID, 0) Is Nothing Then
                    oFolder.AddMailMessage(oMailMessage, False, oMailClient, True)
                Else
                    PECDBHandler.Instance.UpdateMessageData(oMailMessage)
                End If
                ' Sending happens only when the folder is the Outbox instance itself and the
                ' message's bSendMessage flag is set.
                If oFolder Is oMailClient.folders.Outbox AndAlso oMailMessage.bSendMessage Then oMailClient.SendEmailMessage(oMailMessage)
                DisplayCurrentMessageInfo()
            Case eLOCALOperations.SAVE_ALL_ATTACHMENTS, eLOCALOperations.SAVE_ATTACHMENT
                ' An exact string match against the settings root plus "Temporary\" marks
                ' attachments saved for a forward; any other target counts as a user save.
                If mailboxName = EmailClientAppSettings.Instance.RootDirectoryPath & "Temporary\" Then
                    ForwardMessage(oMailMessage, False)
                Else
                    ShowMessageIfAppIsActive(localization.msg_FileSaved, localization.msg_FileSaved, False)
                End If
        End Select
    End Sub

#End Region

End Class
