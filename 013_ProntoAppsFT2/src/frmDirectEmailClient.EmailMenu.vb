' Implements the email menu commands of the mail client form: opening, saving, creating, marking,
' navigating, copying, moving and deleting messages and folders, and the spoken, Braille and
' dialog summaries of folder counts. Most handlers first read the selected folder through
' SelectedMailFolder and do nothing when it is Nothing or the focused context does not match.
' Saving a copy runs as a chain of callbacks (menu click, save dialog, optional overwrite
' question, copy) that share messageToSave and messageDestinationPathAndFileName. Folder deletion
' likewise runs through one or two yes/no callbacks. Each callback looks up the selected folder
' again when it runs.
Imports System.Runtime.InteropServices
Imports DirectMailClient
Imports DirectMailClient.Email.Tools
Imports DirectMailClient.util
Imports Pronto.Audio
Imports Pronto.Editor
Imports Pronto.StandardDialogs

Partial Public Class frmDirectEmailClient
    Inherits System.Windows.Forms.Form

#Region "members"

    'in order to eliminate re-reading of selected items number even if focus is moved on other context and return

    Private WithEvents oSaveEmailDlg As SaveAsDlg

#End Region 'members

#Region "Save To File"
    ''' <summary>
    ''' In the folder list this loads the folder's message headers. In the message list it either
    ''' loads more headers or opens the current message.
    ''' </summary>
    Private Sub miOpen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miOpen.Click
        If crtFocusedContext = FocusedContext.FoldersList Then
            FetchMessagesInfo()
        ElseIf crtFocusedContext = FocusedContext.EmailMessage Then
            Dim folder As MailFolder = SelectedMailFolder()
            If folder Is Nothing Then Exit Sub
            If folder.type = FolderType.Email Then
                ' The text equals the load-more prompt only after miNextEmail_Click has moved past
                ' the last loaded message and cleared CurrentMailMessage. Pointing the current
                ' message back at the last loaded one keeps a valid position while more headers
                ' are fetched.
                If txtEmailMessages.Text = localization.msg_LoadMoreMessages Then
                    If folder.messages.Count > 0 Then folder.CurrentMailMessage = folder.messages(folder.messages.Count - 1)
                    oMailClient.FetchMoreMessagesinfo(folder)
                    Exit Sub
                ElseIf folder.messages.Count = 0 Then
                    FetchMessagesInfo()
                    Exit Sub
                End If
            End If

            ' Local folders, and email folders with loaded messages, fall through to here. The
            ' operation kind is set before StartUserOperation runs with the folder's current
            ' message.
            currentUserOperation = eUSEROperations.OpenOrPreviewEmail
            StartUserOperation(folder.CurrentMailMessage, folder)
        End If
    End Sub

    ''' <summary>
    ''' Both shared fields are reset first so that no earlier save's message or path carries over
    ''' into the dialog callbacks.
    ''' </summary>
    Private Sub mi_email_Save_A_Copy_To_File_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mi_email_Save_A_Copy_To_File.Click
        messageToSave = Nothing
        messageDestinationPathAndFileName = ""

        For Each emailInfo As OpenEmailInfo In openEmailsList

            ' Picks the open email whose editor parameters are the editor's foreground file.
            ' Emails still being composed are skipped, so only received or stored messages can be
            ' saved.
            If (emailInfo.Editor_OpenMailParams Is Pronto.Editor.API.GetForegroundFile) AndAlso (emailInfo.isNewEmail = False) Then
                messageToSave = emailInfo.openEmailMessage

                ShowSaveLocalCopyDialog(messageToSave)
            End If

        Next emailInfo
    End Sub

    ''' <summary>
    ''' Returns silently for a null message. The dialog is created lazily, and its start directory
    ''' is chosen only at that first creation: the "edit" folder on the storage media if it exists,
    ''' else the media root.
    ''' </summary>
    Private Sub ShowSaveLocalCopyDialog(ByVal oMailMessage As MailMessage)
        If oMailMessage Is Nothing Then Return

        If oSaveEmailDlg Is Nothing Then
            oSaveEmailDlg = New SaveAsDlg()
            If IO.Directory.Exists(MailStorageMediaName() & "\" & "edit") Then
                oSaveEmailDlg.Directory = MailStorageMediaName() & "\" & "edit"
            Else
                oSaveEmailDlg.Directory = MailStorageMediaName()
            End If

        End If
        oSaveEmailDlg.FileFilter.ShowFoldersOnly = True

        oSaveEmailDlg.FileFilter.FileSearchPattern = "*.eml"
        ' The suggested file name is built from the subject plus ".eml".
        oSaveEmailDlg.Show(GenerateFileName(oMailMessage.subject) & ".eml")

    End Sub


    ''' <summary>
    ''' Runs when the save dialog closes. The chosen path is stored before the result is checked.
    ''' Cancel or an empty name ends the chain without saving.
    ''' </summary>
    Private Sub oSaveEmailDlg_done(ByVal result As SaveAsDlg.enButton, ByVal fullname As String) Handles oSaveEmailDlg.done
        If messageToSave Is Nothing Then Return

        messageDestinationPathAndFileName = fullname

        If (result = SaveAsDlg.enButton.OK) AndAlso (Not (String.IsNullOrEmpty(fullname))) Then
            Dim messageInfo As String = ""
            If IO.File.Exists(fullname) Then
                ' The question shows only the file name, the text after the last backslash,
                ' followed by the localized overwrite prompt. The answer goes to OnSaveOverwrite.
                messageInfo = fullname.Substring(fullname.LastIndexOf("\") + 1) & " " & localization.msg_FileAlreadyExistsOverwriteIt
                MsgBox.Show(messageInfo, messageInfo, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.bt3, AddressOf OnSaveOverwrite)

            Else
                MessageSaveACopy()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Only a Yes answer saves. MessageSaveACopy catches its own copy errors, so this handler
    ''' catches failures outside that inner try, such as the free-space check or the path split.
    ''' </summary>
    Private Sub OnSaveOverwrite(ByVal dlgRes As System.Windows.Forms.DialogResult)


        If messageToSave Is Nothing Then Return

        Dim msg As String = ""

        If dlgRes = Windows.Forms.DialogResult.Yes Then
            Try
                ' File.Copy overwrites the old file only once the copy can be made, so a failed save
                ' keeps it.
                MessageSaveACopy()
            Catch ex As Exception
                MsgBox.ShowMessage(localization.msg_ErrorIn & " " & localization.msg_SaveAttachment, localization.msg_ErrorIn & " " & localization.msg_SaveAttachment, MsgBox.enMessageType.Error)
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Saves messageToSave to messageDestinationPathAndFileName by copying its stored .eml file.
    ''' The free space of the destination directory must be strictly greater than the message size.
    ''' Otherwise a not-enough-space message is shown and nothing is copied.
    ''' </summary>
    Private Sub MessageSaveACopy()

        Dim notEnoughSpaceMsg As String = ""

        ' The directory is the destination path up to its last backslash. For example,
        ' "X:\edit\a.eml" checks "X:\edit".
        If ReturnFreeDiskSpace(messageDestinationPathAndFileName.Substring(0, messageDestinationPathAndFileName.LastIndexOf("\"))) > messageToSave.sizeInBytes Then

            Try
                ' Beeping runs while the copy does, and it is stopped on both the success and the
                ' failure path.
                StartBeeping()
                ' Non-IMAP messages and Outbox messages are read from their folder's directory
                ' under rootDirectory. Other IMAP messages are read from the "Temporary"
                ' directory. Both paths are joined without an extra separator, so rootDirectory is
                ' expected to end with a backslash. Or evaluates both operands, so
                ' oMailClient.folders.Outbox is read even for non-IMAP messages.
                If (Not (messageToSave.imapMessage)) Or (messageToSave.folderID = oMailClient.folders.Outbox.folderID) Then
                    IO.File.Copy(oMailClient.rootDirectory & PECDBHandler.Instance.GetFolderNameFromID(messageToSave.folderID) & "\" & messageToSave.emlFileName, messageDestinationPathAndFileName, True)
                Else
                    IO.File.Copy(oMailClient.rootDirectory & "Temporary\" & messageToSave.emlFileName, messageDestinationPathAndFileName, True)
                End If

                StopBeeping()
            Catch ex As Exception
                StopBeeping()

                MsgBox.Show(localization.msg_OperationFailed, localization.msg_OperationFailed, MsgBox.enButtons.OK, MsgBox.enDefaultBt.bt2)
                ' On failure the shared message is cleared and the method returns early, so the
                ' success message is not shown.
                messageToSave = Nothing
                Return
            End Try

            MsgBox.ShowMessage(localization.msg_FileSaved, localization.msg_FileSaved, MsgBox.enMessageType.Information)
        Else
            notEnoughSpaceMsg = localization.msg_OperationFailed & localization.msg_NotEnoughAvailableSpaceOnTheStorageMedia

            MsgBox.Show(notEnoughSpaceMsg, notEnoughSpaceMsg, MsgBox.enButtons.OK, MsgBox.enDefaultBt.bt2)

        End If

        ' The message is cleared after both the success and the no-space paths, so a later
        ' callback cannot save it again.
        messageToSave = Nothing

    End Sub
#End Region 'Save To File

#Region "Email"
    Private Sub ShowNoAccountDefinedMessage()

        MsgBox.Show(localization.msg_OperationFailed & " " & localization.msg_NoAccountsDefined, localization.msg_OperationFailed & " " & localization.msg_NoAccountsDefined, MsgBox.enButtons.OK, MsgBox.enDefaultBt.bt2)

        Return

    End Sub

    Private Sub miNewEmail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miNewEmail.Click
        CreateNewEmail()
    End Sub

    Private Sub mi_email_New_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mi_email_New.Click
        CreateNewEmail()
    End Sub

    ''' <summary>
    ''' Needs at least one account. The sending account is the one whose UID matches the selected
    ''' folder, and if no folder is selected nothing happens. The RTF flag comes from the
    ''' application settings. Both menu handlers use the default False for the editor-text option.
    ''' </summary>
    Private Sub CreateNewEmail(Optional ByVal bUseTextFromTextEditor As Boolean = False)
        If oMailClient.accounts.Items.Count > 0 Then
            Dim fni As FolderNameInfo = SelectedMailFolderNameInfo()
            If fni Is Nothing Then Return

            Dim oAccount As DirectMailClient.Email.Tools.Account = oMailClient.accounts.ReturnAccountBasedOnAccountUID(fni.AccountUID)

            Me.formNewEmail.NewEmail(Nothing, oAccount, oMailClient.accounts, eNewEmailType.NewEmail, eReply.ToAll, DirectMailClient.EmailClientAppSettings.Instance.SendEmailsInRTFFormat, bUseTextFromTextEditor)
        Else
            ShowNoAccountDefinedMessage()
        End If
    End Sub

    ''' <summary>
    ''' Toggles the mark on the current message, then refreshes the displayed message info so that
    ''' it shows the new mark state.
    ''' </summary>
    Private Sub miSelectUnselectCurrentItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miSelectUnselectCurrentItem.Click
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing OrElse folder.CurrentMailMessage Is Nothing Then Return

        If folder.CurrentMailMessage.marked = False Then
            folder.MarkCurrentMessage()
        Else
            folder.UnMarkCurrentMessage()
        End If

        DisplayCurrentMessageInfo()

    End Sub

    ''' <summary>
    ''' Requires a selected folder with loaded messages. bSelectOrReverseSelectionCalled is set
    ''' before the selected count is spoken. Nothing here resets it.
    ''' </summary>
    Private Sub miSelectAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miSelectAll.Click
        Dim folder As MailFolder = SelectedMailFolder()

        If folder Is Nothing OrElse folder.LocalMessagesCount <= 0 Then Return

        folder.SelectAllMessages()
        bSelectOrReverseSelectionCalled = True

        InfoSpeakNumberOfSelectedItems()
        DisplayCurrentMessageInfo()
    End Sub

    Private Sub miSelectionReverse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miSelectionReverse.Click
        Dim folder As MailFolder = SelectedMailFolder()

        If folder Is Nothing OrElse folder.LocalMessagesCount <= 0 Then Return

        folder.SelectReverse()
        bSelectOrReverseSelectionCalled = True
        InfoSpeakNumberOfSelectedItems()
        DisplayCurrentMessageInfo()
    End Sub

    ''' <summary>
    ''' Joins the trimmed localized parts with single spaces and ends with the folder name. The text
    ''' is passed twice, as with the other message helpers here, with False as the last argument.
    ''' </summary>
    Private Sub ShowNumberOfLocalMessagesExceededMessage(ByVal folderName As String)

        Dim msgExceeded As String = localization.msg_OperationNotPermitted.Trim() & " " & localization.msg_TheMaximumLimitOf1000MessagesPerFolderIsAlreadyExceededOrWillBeExceededAfterThisOperation.Trim() & " " & localization.msg_Folder.Trim() & " " & folderName

        ShowMessageIfAppIsActive(msgExceeded, msgExceeded, False)
        Return
    End Sub

    ''' <summary>
    ''' Builds the list of folders the user may copy or move into, then hands the choice to
    ''' formEmailFolders. The copy or move itself happens there, after the user picks.
    ''' </summary>
    Private Function PerformFolderOperation(ByVal operation As frmFolders.eEmailOperationType) As Boolean
        Dim oDestinationFolders As New List(Of FolderNameInfo)
        Dim oSourceFolder As MailFolder = SelectedMailFolder()

        If oSourceFolder Is Nothing OrElse oSourceFolder.messages.Count < 0 Then Return False

        ' There must be a current message or at least one marked message to act on.
        If oSourceFolder.CurrentMailMessage Is Nothing AndAlso oSourceFolder.NumberOfSelectedMessages <= 0 Then Return False

        For Each item As FolderNameInfo In lstFolders.Items
            ' Outbox and the source folder (matched by name) are never destinations. Email sources
            ' only accept folders of the same account, and local sources only accept local
            ' folders. For example, an Inbox of account A can target A's other folders but none of
            ' account B's.
            If (Not (item.Name = "Outbox")) And (Not (item.Name = oSourceFolder.name)) Then
                If oSourceFolder.type = FolderType.Email Then
                    'search in the same account only
                    If (item.AccountUID = oSourceFolder.accountUID) Then
                        oDestinationFolders.Add(item)
                    End If
                ElseIf item.Type = FolderType.Local Then
                    oDestinationFolders.Add(item)
                End If
            End If
        Next item
        If oDestinationFolders.Count = 0 Then
            ShowMessageIfAppIsActive(localization.msg_NoValidDestinationFoldersAvailable, localization.msg_NoValidDestinationFoldersAvailable, False)

            Return False
        Else
            ' The source is described by a fresh FolderNameInfo built from the folder's own name,
            ' alias, separator, type and account.
            formEmailFolders.RequestDestinationFolderForEmailOperation(operation, oDestinationFolders, New FolderNameInfo(oSourceFolder.name, oSourceFolder.aliasName, oSourceFolder.hierarchySeparator, oSourceFolder.type, oSourceFolder.accountUID, oSourceFolder.accountName))
        End If
    End Function

    Private Sub miCopyMessage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miCopyMessage.Click
        ' Copy and move act only when the message list has focus.
        If crtFocusedContext = FocusedContext.EmailMessage Then PerformFolderOperation(frmFolders.eEmailOperationType.Copy)
    End Sub

    Private Sub miMoveMessage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miMoveMessage.Click
        If crtFocusedContext = FocusedContext.EmailMessage Then PerformFolderOperation(frmFolders.eEmailOperationType.Move)
    End Sub

    ''' <summary>
    ''' Deletes the folder in the folder list, or the messages in the message list. Other contexts
    ''' do nothing.
    ''' </summary>
    Private Sub miDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miDelete.Click
        Select Case crtFocusedContext

            Case FocusedContext.FoldersList
                DeleteCurrentFolder()

            Case FocusedContext.EmailMessage
                DeleteMessages()
        End Select


    End Sub

    Private Sub miDeleteCompletely_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miDeleteCompletely.Click
        ' Sets the form-level flag and then runs the normal delete handler with null sender and
        ' arguments. The flag is not reset here.
        bDeleteCompletely = True
        miDelete_Click(Nothing, Nothing)
        Return
    End Sub


    ''' <summary>
    ''' Checks in order that accounts exist, that at least one POP account is active, and that the
    ''' Inbox holds no more than MAXIMUM_NUMBER_OF_MESSAGES. A count equal to the maximum still
    ''' receives. Each failed check shows its own message and receives nothing.
    ''' </summary>
    Private Sub ReceiveMessages()

        If oMailClient.Settings.Accounts.Items.Count > 0 Then
            If oMailClient.Settings.Accounts.IsThereAtLeastOneActivePopAccount() Then
                If oMailClient.folders.Inbox.allMessages.Count > MAXIMUM_NUMBER_OF_MESSAGES Then
                    ShowNumberOfLocalMessagesExceededMessage(oMailClient.folders.Inbox.ToString())
                Else
                    oMailClient.ReceiveMessages()
                End If
            Else
                ShowMessageIfAppIsActive(localization.msg_NoPOP3AccountsEnabled, localization.msg_NoPOP3AccountsEnabled, False)
            End If
        Else
            ShowMessageIfAppIsActive(localization.msg_NoAccountsDefined, localization.msg_NoAccountsDefined, False)
        End If

    End Sub

    Private Sub miReceive_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miReceive.Click
        ReceiveMessages()
    End Sub

    Private Sub miSendAllMessages_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miSendAllMessages.Click
        oMailClient.SendAllEmailMessages()
    End Sub

    Private Sub miNumberOfMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miNumberOfMessages.Click
        InformAboutNumberOfMessages()
    End Sub

    ''' <summary>
    ''' Returns only the counts, starting with a space or comma and without the folder name. Local
    ''' folders give " (total/unread)" or ", no messages". Email folders give "
    ''' (server/loaded/unread)", for example " (120/50/3)", or " (server/loaded)" when nothing is
    ''' loaded.
    ''' </summary>
    Private Function FolderInfoForBraille() As String
        Dim folderInfo As String = ""
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return folderInfo

        If folder.type = FolderType.Local Then
            If folder.LocalMessagesCount > 0 Then
                folderInfo &= " (" & folder.LocalMessagesCount & "/" & folder.ReturnNumberOfUnreadEmails() & ")"
            Else
                folderInfo &= ", " & localization.msg_NoMessages
            End If
        Else
            If folder.LocalMessagesCount > 0 Then
                folderInfo &= " (" & folder.numberOfMessagesOnServer & "/" & folder.LocalMessagesCount & "/" & folder.ReturnNumberOfUnreadEmails() & ")"
            Else
                folderInfo &= " (" & folder.numberOfMessagesOnServer & "/" & folder.LocalMessagesCount & ")"
            End If

        End If

        Return folderInfo
    End Function

    ''' <summary>
    ''' Starts with the folder name. Email folders report the server count, loaded count and unread
    ''' count. Local folders report the loaded and unread counts, and their format leaves a trailing
    ''' space. The marked count is appended only when some messages are marked.
    ''' </summary>
    Private Function FolderInfoForSpeech() As String

        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return ""

        Dim folderInfo As String = ""
        If folder.LocalMessagesCount > 0 Then
            If folder.type = FolderType.Email Then
                Const unreadEmailsMessage As String = "{0}, {1} {2}, {3} {4}, {5} {6}"

                folderInfo = String.Format(unreadEmailsMessage, folder.ToString(), folder.numberOfMessagesOnServer, localization.msg_Messages,
                                           folder.LocalMessagesCount, localization.msg_LoadedMessages, folder.ReturnNumberOfUnreadEmails(), localization.msg_Unread)

            Else
                Const unreadEmailsMessage As String = "{0}, {1} {2}, {3} {4} "

                folderInfo = String.Format(unreadEmailsMessage, folder.ToString(), folder.LocalMessagesCount, localization.msg_Messages, folder.ReturnNumberOfUnreadEmails(), localization.msg_Unread)
            End If


            If folder.NumberOfSelectedMessages > 0 Then
                folderInfo = String.Format("{0}, {1} {2}", folderInfo, folder.NumberOfSelectedMessages, localization.msg_Marked)
            End If


        Else
            ' With nothing loaded, an email folder still reports the server and loaded counts,
            ' while a local folder just says it has no messages.
            If folder.type = FolderType.Email Then
                Const noLocalEmailsMessage As String = "{0}, {1} {2}, {3} {4}"
                folderInfo = String.Format(noLocalEmailsMessage, folder.ToString(), folder.numberOfMessagesOnServer, localization.msg_Messages, folder.LocalMessagesCount, localization.msg_LoadedMessages)
            Else
                folderInfo = String.Format("{0}, {1}", folder.ToString(), localization.msg_NoMessages)

            End If

        End If

        Return folderInfo

    End Function

    ''' <summary>
    ''' Describes the current message, or the first one when none is current. If messages are loaded
    ''' but none can be found, it returns an empty string.
    ''' </summary>
    Private Function EmailLineInfoForSpeech() As String
        Dim emailInfo As String = ""

        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return emailInfo

        If folder.LocalMessagesCount > 0 Then
            Dim emailMessage As MailMessage

            If folder.CurrentMailMessage Is Nothing Then
                emailMessage = folder.GetFirstMessage()
            Else
                emailMessage = folder.CurrentMailMessage
            End If

            If (emailMessage Is Nothing) Then
                Return emailInfo
            Else
                emailInfo = MessageInfoForSpeech(emailMessage, folder, oMailClient)
            End If

        Else
            ' An email folder with messages on the server but none loaded reports both counts and
            ' the folder name instead of "no messages".
            If folder.type = FolderType.Email AndAlso folder.numberOfMessagesOnServer > 0 Then
                Const noLocalEmailsMessages As String = "{0} {1}, {2} {3}, {4} {5}"
                emailInfo = String.Format(noLocalEmailsMessages, folder.numberOfMessagesOnServer, localization.msg_Messages, folder.LocalMessagesCount, localization.msg_LoadedMessages, folder.ToString(), localization.msg_Folder)
            Else
                emailInfo = localization.msg_NoMessagesIn & folder.ToString() & " " & localization.msg_Folder
            End If
        End If

        Return emailInfo
    End Function

    ''' <summary>
    ''' Shows the current position, the loaded count and the unread count in a dialog. Filter mode
    ''' is checked before folder type, so search results use the search-result wording in either
    ''' folder type.
    ''' </summary>
    Private Sub InformAboutNumberOfMessages()
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return

        Dim msg As String = ""
        Const unreadEmailsMessage As String = "{0} {1} {2} {3}. {4} {5}"

        If folder.LocalMessagesCount > 0 Then

            If folder.filterMode = True Then
                ' The position is the list index plus one. For example, the third of 40 messages
                ' with 5 unread reads "… 3 … 40. 5 …". If there is no current message, IndexOf
                ' gives -1 and the position shows as 0.
                msg = String.Format(unreadEmailsMessage, localization.msg_SearchResult.Trim(), (folder.messages.IndexOf(folder.CurrentMailMessage) + 1).ToString(), localization.msg_Of.Trim(), folder.LocalMessagesCount, folder.ReturnNumberOfUnreadEmails(), localization.msg_Unread.Trim())
            ElseIf folder.type = FolderType.Email Then
                Const unreadEmails As String = "{0} {1} {2} {3} {4}. {5} {6}"
                msg = String.Format(unreadEmails, localization.msg_Message.Trim(), (folder.messages.IndexOf(folder.CurrentMailMessage) + 1).ToString(), localization.msg_Of.Trim(), folder.LocalMessagesCount, localization.msg_LoadedMessages, folder.ReturnNumberOfUnreadEmails(), localization.msg_Unread.Trim())
            Else
                msg = String.Format(unreadEmailsMessage, localization.msg_Message.Trim(), (folder.messages.IndexOf(folder.CurrentMailMessage) + 1).ToString(), localization.msg_Of.Trim(), folder.LocalMessagesCount, folder.ReturnNumberOfUnreadEmails(), localization.msg_Unread.Trim())
            End If

            If folder.NumberOfSelectedMessages > 0 Then
                msg &= ", " & folder.NumberOfSelectedMessages & " " & localization.msg_Marked
            End If

            MsgBox.Show(msg, msg, MsgBox.enButtons.OK, MsgBox.enDefaultBt.bt2)

        Else
            If folder.type = FolderType.Email Then
                msg = (folder.numberOfMessagesOnServer).ToString() & " " & localization.msg_Messages.Trim() & ", " & (folder.LocalMessagesCount).ToString() & " " & localization.msg_LoadedMessages.Trim()
            Else
                msg = localization.msg_NoMessagesIn & folder.ToString() & " " & localization.msg_Folder
            End If

            MsgBox.Show(msg, msg, MsgBox.enButtons.OK, MsgBox.enDefaultBt.bt2)


        End If
    End Sub

    Private Sub miAccounts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miAccounts.Click
        ShowAccountsForm()
    End Sub

    ''' <summary>
    ''' Moves to the next loaded message. Past the end, a local folder beeps. An email folder that
    ''' is not filtered and not already on the prompt switches to the load-more prompt, which
    ''' miOpen_Click then acts on. Otherwise it beeps.
    ''' </summary>
    Private Sub miNextEmail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miNextEmail.Click
        If crtFocusedContext <> FocusedContext.EmailMessage Then Return

        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return

        If folder.LocalMessagesCount > 0 Then
            Dim msg As MailMessage
            msg = folder.GetNextMessage()

            If msg Is Nothing Then
                If folder.type = FolderType.Local Then
                    beep(enBeep.einval)
                Else
                    If Not (txtEmailMessages.Text = localization.msg_LoadMoreMessages) AndAlso folder.filterMode = False Then
                        txtEmailMessages.Text = localization.msg_LoadMoreMessages
                        ' The index is moved one past the last message and the current message
                        ' cleared, so the prompt line acts as a position after the loaded list.
                        folder.lastCurrentMessageIndex += 1
                        folder.CurrentMailMessage = Nothing
                    Else
                        beep(enBeep.einval)
                    End If
                End If
            Else
                ' Shows the folder's current message rather than the returned one.
                DisplayEmailInfoLine(folder.CurrentMailMessage, folder)
            End If
        Else
            DisplayCurrentMessageInfo()

        End If


    End Sub

    ''' <summary>
    ''' Moves to the previous message and beeps at the start of the list. With nothing loaded it
    ''' refreshes the message info instead.
    ''' </summary>
    Private Sub miPreviousEmail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPreviousEmail.Click
        If crtFocusedContext <> FocusedContext.EmailMessage Then Return
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return

        If folder.LocalMessagesCount > 0 Then
            Dim msg As MailMessage = folder.CurrentMailMessage
            msg = folder.GetPreviousMessage()

            If msg Is Nothing Then
                beep(enBeep.einval)
            Else
                DisplayEmailInfoLine(folder.CurrentMailMessage, folder)
            End If
        Else
            DisplayCurrentMessageInfo()

        End If
    End Sub

    ''' <summary>
    ''' Shows the first loaded message, or refreshes the message info when the folder is empty. Only
    ''' acts in the message list.
    ''' </summary>
    Private Sub miFirstEmail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miFirstEmail.Click
        If crtFocusedContext <> FocusedContext.EmailMessage Then Return
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return
        If folder.LocalMessagesCount > 0 Then
            DisplayEmailInfoLine(folder.GetFirstMessage(), folder)
        Else
            DisplayCurrentMessageInfo()

        End If
    End Sub

    ''' <summary>
    ''' Same as the first-email handler, but for the last loaded message.
    ''' </summary>
    Private Sub miLastEmail_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miLastEmail.Click
        If crtFocusedContext <> FocusedContext.EmailMessage Then Return
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return
        If folder.LocalMessagesCount > 0 Then
            DisplayEmailInfoLine(folder.GetLastMessage(), folder)
        Else
            DisplayCurrentMessageInfo()

        End If


    End Sub


    ''' <summary>
    ''' Runs after the user confirms deleting the folder, and reads the selected folder again. An
    ''' empty folder is deleted at once. A non-empty one first has its open emails closed, then
    ''' needs a second confirmation handled by DeleteCallback.
    ''' </summary>
    Private Sub DeleteCurrentFolderDialogResult(ByVal dlgRes As DialogResult)
        If dlgRes <> Windows.Forms.DialogResult.Yes Then Return
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return

        If folder.LocalMessagesCount > 0 Then
            'the mailist folder is not empty need to close all the messages for this folder
            CloseMarkedOrCurrentEmailsFromFolder(folder)


            MsgBox.Show(localization.msg_FolderIsNotEmptyAreYouSureYouWantToDeleteIt, localization.msg_FolderIsNotEmptyAreYouSureYouWantToDeleteIt, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.bt3, AddressOf Me.DeleteCallback)
        Else
            DeleteFolder(folder)
        End If

    End Sub


    ''' <summary>
    ''' Folders that the client reports as not valid for delete or rename get a refusal message.
    ''' Others get a yes/no question naming the folder by its alias.
    ''' </summary>
    Private Sub DeleteCurrentFolder()

        Dim myFolder As FolderNameInfo = SelectedMailFolderNameInfo()
        If myFolder Is Nothing Then Return

        With localization


            If Me.oMailClient.folders.IsFolderValidForDeleteRename(myFolder.Name) Then
                Dim msg As String = String.Format("{0} {1} {2}", .msg_Folder, myFolder.AliasName, .msg_YouWantToDeleteIt)

                MsgBox.Show(msg, msg, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.bt3, AddressOf DeleteCurrentFolderDialogResult)
            Else
                MsgBox.Show(.msg_YouAreNotAllowedToRenameOrDeleteThisFolder, .msg_YouAreNotAllowedToRenameOrDeleteThisFolder, MsgBox.enButtons.OK, MsgBox.enDefaultBt.bt2)
            End If

        End With
    End Sub

    Private Sub DeleteCallback(ByVal dlgRes As DialogResult)
        If dlgRes <> DialogResult.Yes Then Return
        Dim folder As MailFolder = SelectedMailFolder()
        If folder Is Nothing Then Return
        DeleteFolder(folder)
    End Sub

    ''' <summary>
    ''' Asks the client's folder collection to delete the folder. After a successful delete, only
    ''' local folders trigger a refresh of the local folder list here. A failure shows an error.
    ''' </summary>
    Private Sub DeleteFolder(ByVal oFolder As MailFolder)

        If Not (oMailClient.folders.DeleteFolder(oFolder, oMailClient)) Then
            MsgBox.Show(localization.msg_UnableToDeleteFolder, localization.msg_UnableToDeleteFolder, MsgBox.enButtons.OK, MsgBox.enDefaultBt.bt2)
        Else
            If oFolder.type = FolderType.Local Then ListLocalEmailFolders()
        End If

    End Sub
#End Region 'Email Menu

    ''' <summary>
    ''' Asks whether messages stored in the old format should be converted. The answer goes to
    ''' ConvertLocalMessagesConfirmationCallback.
    ''' </summary>
    Private Sub ConvertLocalMessagesRequestConfirmation()
        MsgBox.Show(localization.msg_YouHaveEmailMessagesStoredOnProntoDeviceInTheOldFormat_ThisMessagesNeedToBeConvertedInOrderToViewThemWithThisVersionOfEmailClient_DoYouWishToConvertThem, localization.msg_YouHaveEmailMessagesStoredOnProntoDeviceInTheOldFormat_ThisMessagesNeedToBeConvertedInOrderToViewThemWithThisVersionOfEmailClient_DoYouWishToConvertThem, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.bt3, AddressOf Me.ConvertLocalMessagesConfirmationCallback)
    End Sub

    Private Sub ConvertLocalMessagesConfirmationCallback(ByVal dlgRes As DialogResult)

        If dlgRes = DialogResult.Yes Then
            ' On Yes the conversion is added to the client's operations queue as a MailOperation,
            ' not run here. No arguments besides the operation kind are passed.
            oMailClient.emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.EmailClient, eLOCALOperations.ConvertLocalMessagesToNewFormat, Nothing, Nothing, Nothing, Nothing, False), oMailClient)
        End If
    End Sub


End Class
