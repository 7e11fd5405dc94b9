' Handles events from the mail editor, account, folder and attachment windows and from the mail
' client, keeping the folder list, the message status line and the client's folders in step.
' Editor events keep openEmailsList current and, on send or save, delete the older copy from
' Drafts or Outbox, then re-encode the message into Outbox or Drafts through
' oMailClient.EncodeMessage. Folder dialogs pass FolderNameInfo objects that are resolved to
' MailFolder instances before creating, renaming, copying or moving. IMAP start and end events
' show progress text, then reselect or refocus and call DisplayCurrentMessageInfo.
' AskForSaveOnClosingMessage must store currentlyEditedEmail before its dialog callbacks run,
' because they read only that field.
Imports Pronto.StandardDialogs
Imports Pronto.Tools
Imports DirectMailClient


Partial Public Class frmDirectEmailClient
    Inherits System.Windows.Forms.Form

#Region "Vars used when the EmailNewForm is open (aka Edit Current Email is on)"

    ' The first start needs special treatment, afterwards the email accounts
    '   are re-applied to the application.
#End Region

    ''' <summary>
    ''' Refreshes the status line for the selected folder. When local messages exist it makes sure
    ''' the folder has a current message and shows its info line. Otherwise it writes a count or "no
    ''' messages" text into txtEmailMessages. Folder switches, folder operations and IMAP
    ''' completions all end with this call.
    ''' </summary>
    Private Sub DisplayCurrentMessageInfo()
        Dim oFolder As MailFolder

        oFolder = SelectedMailFolder()
        ' With no folder selected the status text and focus are left as they were.
        If oFolder Is Nothing Then Exit Sub

        If oFolder.LocalMessagesCount > 0 Then

            If (Not oFolder.CurrentMailMessage Is Nothing) Then
                ' The folder's existing current message is kept, so the user's position survives a
                ' refresh.
                DisplayEmailInfoLine(oFolder.CurrentMailMessage, oFolder)
            Else
                ' Try to get the next message
                oFolder.GetNextMessage()

                ' otherwise try obtaining the previous message
                If (oFolder.CurrentMailMessage Is Nothing) Then
                    oFolder.GetPreviousMessage()
                End If

                ' otherwise (if the currentMessage is still nothing) get the first message from the list
                If (oFolder.CurrentMailMessage Is Nothing) Then
                    oFolder.GetFirstMessage()
                End If

                ' Receives whatever message the next, previous and first attempts above left as
                ' current.
                DisplayEmailInfoLine(oFolder.CurrentMailMessage, oFolder)
            End If

        Else
            ' Reached only when LocalMessagesCount is not above zero. For example, an account
            ' folder with 120 messages on the server and none loaded shows "120 <Messages>, 0
            ' <LoadedMessages>, <folder name> <Folder>".
            If oFolder.type = DirectMailClient.util.FolderType.emailAccount AndAlso oFolder.numberOfMessagesOnServer > 0 Then
                txtEmailMessages.Text = String.Format("{0} {1}, {2} {3}, {4} {5}", oFolder.numberOfMessagesOnServer, localization.msg_Messages, oFolder.LocalMessagesCount, localization.msg_LoadedMessages, oFolder.ToString(), localization.msg_Folder)
            Else
                ' Local folders, and account folders reporting zero server messages, get the plain
                ' "no messages in folder" text.
                txtEmailMessages.Text = localization.msg_NoMessagesIn & oFolder.ToString & " " & localization.msg_Folder
            End If
        End If

        ' The "Email List" off screen TextBox has focus. Transfer focus immediately to folders list, 
        '   in order to switch off the "Email List" on screen TextBox, then back to email list in order to put the focus
        '   on screen item "Messages List".
        If txtEmailMessages.Focused = True Then
            ' The hop runs only when the message box already had focus. Its LostFocus and GotFocus
            ' handlers then reset crtFocusedContext and set it back to EmailMessage.
            lstFolders.Focus()
            txtEmailMessages.Focus()
        End If
    End Sub

    'Handler that can be used for any "close window" (X) button, which will cause the email to be closed.
    Private Sub formNewEmail_OnEmailClose(ByVal oOpenedEmailData As util.OpenEmailInfo) Handles formNewEmail.OnEmailClose
        ' Passes False here, whereas the save-dialog callbacks below pass True after the user has
        ' answered.
        Me.CloseMessage(oOpenedEmailData, False)
    End Sub


#Region "Anytime the 'close' button/menu entry is pressed for a new email"
    ' Only save email if header or body data is modified 
    Private Function CheckIfEmailMessageDataHasChanged(ByVal oOpenedEmailData As util.OpenEmailInfo) As Boolean

        ' Decides whether closing needs a save prompt. A missing message object counts as changed.
        ' The body is compared only when this email's editor file is the foreground file;
        ' otherwise the result is False. When the bodies differ, the editor text is also written
        ' back into MessageBody, so callers get an updated message as a side effect. With an
        ' unchanged body, True still results if either the header or the attachment flag is set.
        If oOpenedEmailData.openEmailMessage Is Nothing Then
            Return True
        End If

        ' A reference comparison: the open email's editor parameters must be the very object the
        ' editor reports as foreground.
        If (oOpenedEmailData.Editor_OpenMailParams Is Pronto.Editor.API.GetForegroundFile) Then

            Dim currentFile As Pronto.Editor.API.FileParameters = Pronto.Editor.API.GetForegroundFile

            ' check if the content of the message changed
            Dim sText As String
            ' The editor text is read in the same format as the message, HTML or plain text, so
            ' the comparison is like with like.
            If (oOpenedEmailData.openEmailMessage.messageFormat = DirectMailClient.util.eMessageFormats.htmlFormat) Then
                sText = currentFile.GetText(Pronto.Editor.API.FileFormat.htmlFmt)
            Else
                sText = currentFile.GetText(Pronto.Editor.API.FileFormat.txtFmt)
            End If

            ' String.Compare without options is case-sensitive and culture-aware. Any difference,
            ' even in case, counts as a change.
            If (String.Compare(oOpenedEmailData.openEmailMessage.MessageBody, sText) <> 0) Then
                oOpenedEmailData.openEmailMessage.MessageBody = sText
                Return True
            Else
                If oOpenedEmailData.bHeaderDataModified Then
                    Return True
                End If

                If oOpenedEmailData.bAttachmentsModified Then
                    Return True
                End If

                Return False
            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Dialog callback: Yes closes the email stored in currentlyEditedEmail, and any other answer
    ''' leaves it open. The field must have been set before the dialog was shown.
    ''' </summary>
    Private Sub IgnoreChangesOnCloseMessageDialogResult(ByVal dlgRes As DialogResult)
        If dlgRes = DialogResult.Yes Then
            CloseMessage(currentlyEditedEmail, True)
        End If
    End Sub

    Private Sub AskForSaveOnClosingMessage(ByVal oOpenedEmailData As util.OpenEmailInfo)
        ' The dialog reports back through a MsgBoxDone delegate that carries only the
        ' DialogResult, so the email is kept in this field for the callback to find.
        Me.currentlyEditedEmail = oOpenedEmailData

        ' post result to SaveMessageOnCloseDialogResult
        MsgBox.Show(localization.msg_DoYouWantToSaveTheChanges, localization.msg_DoYouWantToSaveTheChanges, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.Yes, New MsgBox.MsgBoxDone(AddressOf SaveMessageOnCloseDialogResult))
    End Sub

    ''' <summary>
    ''' Callback for the save prompt. On Yes it removes the matching Outbox copy and records the
    ''' replied or forwarded state on the original. It then re-encodes the edited message into
    ''' Drafts with the current time, leaving the email open. On any other answer it closes the
    ''' email. The modified flags are cleared first in both cases.
    ''' </summary>
    Private Sub SaveMessageOnCloseDialogResult(ByVal dlgRes As DialogResult)
        Dim oMessage As MailMessage = Nothing

        If (currentlyEditedEmail.openEmailMessage Is Nothing) Then
            ' Without a message object there is nothing to save or close, and the flags stay as
            ' they were.
            Exit Sub
        End If

        ' no need to ask any longer, assuming we will change the Drafts message...
        currentlyEditedEmail.bAttachmentsModified = False
        currentlyEditedEmail.bHeaderDataModified = False


        ' now the previously opened email is in the Drafts folder
        ' If the user clicks Yes to save changes to email => delete current message from Outbox
        If dlgRes = DialogResult.Yes Then
            oMessage = Nothing
            If Not oMailClient.folders.Outbox Is Nothing Then
                ' The loop does not exit early, so if several Outbox entries share both messageID
                ' and emlFileName, the last one found is deleted.
                For Each msg As MailMessage In oMailClient.folders.Outbox.messages
                    If msg.messageID = currentlyEditedEmail.openEmailMessage.messageID AndAlso msg.emlFileName = currentlyEditedEmail.openEmailMessage.emlFileName Then
                        oMessage = msg
                    End If
                Next
                If Not oMessage Is Nothing Then
                    oMailClient.folders.Outbox.DeleteMailMessage(oMessage, oMailClient)
                End If
            End If

            ' mark replied/forwarded status changes if any
            If Not currentlyEditedEmail.originalEmailMessage Is Nothing Then
                If currentlyEditedEmail.bReplied Then currentlyEditedEmail.originalEmailMessage.replied = True
                If currentlyEditedEmail.bForwarded Then currentlyEditedEmail.originalEmailMessage.forwarded = True
                ' Only non-IMAP originals are persisted here, through PECDBHandler. Server flags
                ' for IMAP originals are set only on the send path below.
                If Not currentlyEditedEmail.originalEmailMessage.imapMessage Then
                    DirectMailClient.PECDBHandler.Instance.UpdateMessageData(currentlyEditedEmail.originalEmailMessage)
                End If
            End If

            Me.BringToFront()

            ' folderID and the date are set before EncodeMessage, so the stored draft carries the
            ' Drafts folder and the save time. The Drafts folder's name picks the destination.
            currentlyEditedEmail.openEmailMessage.folderID = oMailClient.folders.Drafts.folderID
            currentlyEditedEmail.openEmailMessage.dateMsg = Now
            oMailClient.EncodeMessage(currentlyEditedEmail.openEmailMessage, oMailClient.folders.Drafts.name)

        Else
            CloseMessage(currentlyEditedEmail, True)
        End If
    End Sub

#End Region


#Region "Anytime a long click on a message is made or the Edit Current mail is triggered"
    ''' <summary>
    ''' Keeps one entry per editor window in openEmailsList. Any entry whose editor parameters are
    ''' the same object is removed, then the shown email is appended. Re-showing a window therefore
    ''' moves its entry to the end instead of duplicating it.
    ''' </summary>
    Private Sub formNewEmail_OnEmailShowBody(ByVal oOpenedEmailData As util.OpenEmailInfo) Handles formNewEmail.OnEmailShowBody
        For Each msg As util.OpenEmailInfo In openEmailsList
            ' Entries with no editor parameters are skipped, so they are never matched against one
            ' another.
            If Not msg.Editor_OpenMailParams Is Nothing AndAlso msg.Editor_OpenMailParams Is oOpenedEmailData.Editor_OpenMailParams Then
                openEmailsList.Remove(msg)
                ' Exiting right after Remove stops the For Each from continuing over the changed
                ' list.
                Exit For
            End If
        Next
        ' The new email message is added every time it is shown so that the window management
        '   knows which email windows are shown, and these windows don't exist any longer
        '   if the aplication was closed.
        openEmailsList.Add(oOpenedEmailData)

        oOpenedEmailData.Editor_OpenMailParams.Show()
    End Sub

    Private Sub formNewEmail_OnNewEmailToEdit(ByVal oOpenEmailData As util.OpenEmailInfo) Handles formNewEmail.OnNewEmailToEdit
        ' Added without a duplicate check, unlike the show-body handler above.
        openEmailsList.Add(oOpenEmailData)

        ' Passes True and whether this is a new email, so the menu can tell a new message from one
        ' being edited.
        Editor_SetEmailSpecificMenuEntries(True, oOpenEmailData.isNewEmail)
    End Sub

    ''' <summary>
    ''' Queues a finished message in the Outbox. The sending account is found from the message's own
    ''' address; with no matching account nothing happens. The matching copy in that account's
    ''' Drafts is deleted, the original of a reply or forward is flagged, and the message is encoded
    ''' into the Outbox. A failed encode is reported to the user.
    ''' </summary>
    Private Sub formNewEmail_OnNewEmailToSend(ByVal oOpenEmailData As util.OpenEmailInfo, ByVal bSendLater As Boolean) Handles formNewEmail.OnNewEmailToSend
        Me.BringToFront()
        Dim msg As MailMessage = Nothing
        Dim oAccount As Email.Tools.Account = oMailClient.accounts.ReturnAccountBasedOnEmailAddress(oOpenEmailData.openEmailMessage.sCurrentAccountMailAddress)
        If oAccount Is Nothing Then Exit Sub

        ' Drafts is indexed by account here, while the save path above uses Drafts without an
        ' account.
        If Not oMailClient.folders.Drafts(oAccount) Is Nothing Then
            For Each message As MailMessage In oMailClient.folders.Drafts(oAccount).messages
                If message.messageID = oOpenEmailData.openEmailMessage.messageID AndAlso message.emlFileName = oOpenEmailData.openEmailMessage.emlFileName Then
                    msg = message
                End If
            Next
            ' delete messages corresponding to message previously deleted from draft
            If Not msg Is Nothing Then
                oMailClient.folders.Drafts(oAccount).DeleteMailMessage(msg, oMailClient)
            End If
        End If

        ' The original of a reply or forward is answered or forwarded now, on the server too.
        With oOpenEmailData
            If .originalEmailMessage IsNot Nothing Then
                If .bReplied Then .originalEmailMessage.replied = True
                If .bForwarded Then .originalEmailMessage.forwarded = True
                ' IMAP originals get their flags pushed through SetFlagsForIMAPMessage. All others
                ' are stored through PECDBHandler.
                If .originalEmailMessage.imapMessage Then oMailClient.SetFlagsForIMAPMessage(.originalEmailMessage) Else DirectMailClient.PECDBHandler.Instance.UpdateMessageData(.originalEmailMessage)
            End If
        End With

        ' Example: with bSendLater True, bSendMessage becomes False and the message waits in the
        ' Outbox. With False it is marked to be sent.
        oOpenEmailData.openEmailMessage.bSendMessage = Not bSendLater
        oOpenEmailData.openEmailMessage.folderID = oMailClient.folders.Outbox.folderID
        oOpenEmailData.openEmailMessage.dateMsg = Now
        If Not oMailClient.EncodeMessage(oOpenEmailData.openEmailMessage, oMailClient.folders.Outbox.name) Then
            ShowMessageIfAppIsActive(localization.msg_OperationFailed, localization.msg_OperationFailed, False)
        End If

    End Sub

#End Region

#Region "Folder and Account operations in Folder and Account folders"

    ''' <summary>
    ''' Selects the folder and moves focus to the folder list, then to the message box only if local
    ''' messages exist. DisplayCurrentMessageInfo runs last, so its focus hop applies only when the
    ''' message box ended up focused.
    ''' </summary>
    Private Sub SwitchToFolder(ByVal oFolder As MailFolder)
        If oFolder Is Nothing Then Exit Sub

        SelectFolderFromList(oFolder)
        lstFolders.Focus()

        If oFolder.LocalMessagesCount > 0 Then
            txtEmailMessages.Focus()
        End If

        DisplayCurrentMessageInfo()
    End Sub

    Private Sub formAccounts_CleanUpDataForAccount(ByVal sAccountUID As String) Handles formAccounts.CleanUpDataForAccount
    End Sub

    ''' <summary>
    ''' Applies the accounts edited in the accounts window. Accounts in the new set still marked
    ''' untouched are removed from the client. Accounts left in the client lose their IMAP folder
    ''' dictionary entry and their folders in the list. The client's accounts are then replaced by
    ''' the new set and the settings are saved. With no accounts the configure prompt appears;
    ''' otherwise the folder list is rebuilt.
    ''' </summary>
    Private Sub formAccounts_OnAccountsDataChanged(ByVal oAccounts As Email.Tools.Accounts) Handles formAccounts.OnAccountsDataChanged
        '1. Remove all untouched or unused accounts, and the folders belonging to those accounts
        If oMailClient.accounts.Items.Count > 0 Then

            For Each account As Email.Tools.Account In oAccounts.Items
                If account.bTouched = False Then
                    oMailClient.accounts.Items.Remove(account)
                End If
            Next

            If oMailClient.accounts.Items.Count > 0 Then
                For Each account As Email.Tools.Account In oMailClient.accounts.Items
                    Util.DebugLog("formAccounts_OnAccountsDataChanged removed account " & account.account_data.description)
                    ' The ContainsKey check keeps Remove to keys that are present.
                    If oMailClient.folders.ImapFoldersDictionary.ContainsKey(account.sAccountUID) Then oMailClient.folders.ImapFoldersDictionary.Remove(account.sAccountUID)
                    Me.RemoveImapFoldersFromList(account)
                Next
            End If
        End If

        ' 2. copy all accounts to usual class variables
        oMailClient.accounts.Clear()
        For Each acc As Email.Tools.Account In oAccounts.Items
            ' Every account enters the client with bTouched reset to False, so the next edit
            ' starts from a clean flag.
            acc.bTouched = False
            Util.DebugLog("formAccounts_OnAccountsDataChanged added account " & acc.account_data.description)
            oMailClient.accounts.Items.Add(acc)
        Next

        ' Settings are written to EmailAccountsDataAndSettings.xml in the user path before any
        ' folder rebuild, so they are saved even when no accounts remain.
        oMailClient.Settings.Save(Pronto.Strings.Pathes.User() & "\EmailAccountsDataAndSettings.xml")

        Util.DebugLog("formAccounts_OnAccountsDataChanged start_Form")

        If oAccounts.Items.Count = 0 Then
            ShowConfigureAccountsMessageAndForm()

            Exit Sub
        End If

        ' Set before the folder list is rebuilt below.
        bFirstStart = True

        ' check if the folders list is not built
        If lstFolders.Items.Count = 0 Then
            ' Picks how to rebuild: an empty list gets a full load, no active IMAP account gets
            ' only local folders, and otherwise the IMAP folder list is updated.
            Me.LoadAllFolders()
        ElseIf Not oMailClient.accounts.IsThereAtLeastOneActiveIMAPAccount() Then
            ListLocalEmailFolders()
        Else
            UpdateListOfImapEmailFolders()
        End If

    End Sub

#End Region

    Private Sub ShowFeatureNotImplementedYetMessage()
        ' OK-only dialog with no callback, so nothing runs after it closes.
        MsgBox.Show(localization.msg_FeatureNotImplementedYet, localization.msg_FeatureNotImplementedYet, MsgBox.enButtons.OK, MsgBox.enDefaultBt.No, Nothing)
    End Sub

    Private Sub txtEmailMessages_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEmailMessages.GotFocus
        ' crtFocusedContext records that the message list has focus. LostFocus below resets it to
        ' None.
        crtFocusedContext = FocusedContext.EmailMessage
    End Sub
    Private Sub txtEmailMessages_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtEmailMessages.LostFocus
        crtFocusedContext = FocusedContext.None
    End Sub

#Region "oFolder.currentMessage can be used at this time but it is not necessary, these situations can be handled along with the IMAP ones"

    ' source folder for operation = last long clicked folder
    Private Sub formEmailFolder_PerformAFolderOperation(ByVal folderOperation As frmFolder.eFolderOperationType, ByVal folderName As String, ByVal originalOrReferenceFolderInfo As FolderNameInfo) Handles formEmailFolder.PerformAFolderOperation
        ' Creates or renames a folder from the folder dialog. The reference folder is resolved
        ' from its FolderNameInfo, and an account is resolved only for account-type folders. For
        ' local folders oAccount stays Nothing, so FolderExists checks local names. Local results
        ' are shown at once by relisting local folders and selecting the new name. IMAP results
        ' are selected when IMAPOperationEnded reports CreateMailboxOp or RenameMailboxOp.
        Dim oFolder As MailFolder
        Dim oAccount As Email.Tools.Account = Nothing

        If String.IsNullOrEmpty(folderName) Then Exit Sub

        If originalOrReferenceFolderInfo Is Nothing Then
            Exit Sub
        End If

        If (originalOrReferenceFolderInfo.Type = DirectMailClient.util.FolderType.emailAccount) Then
            oAccount = oMailClient.accounts.ReturnAccountBasedOnAccountUID(originalOrReferenceFolderInfo.AccountUID)
        End If

        oFolder = oMailClient.folders.ReturnFolderBasedOnFolderNameInfo(originalOrReferenceFolderInfo, oMailClient.accounts)

        If oFolder Is Nothing Then
            Exit Sub
        End If

        If originalOrReferenceFolderInfo.Type = DirectMailClient.util.FolderType.local Then
            oAccount = Nothing
        End If

        Select Case folderOperation
            Case frmFolder.eFolderOperationType.NewFolder
                If Not oMailClient.folders.FolderExists(folderName, oAccount) Then
                    ' The new folder takes the account UID, type and hierarchy separator of the
                    ' reference folder, so it is created in the same store and nesting scheme.
                    If Not oMailClient.folders.CreateNewFolder(folderName, originalOrReferenceFolderInfo.AccountUID, originalOrReferenceFolderInfo.Type, originalOrReferenceFolderInfo.HierarchySeparator, Me.oMailClient) Then
                        MsgBox.Show(localization.msg_UnableToCreateFolder, localization.msg_UnableToCreateFolder, MsgBox.enButtons.OK, MsgBox.enDefaultBt.No, Nothing)
                    Else
                        ' RefreshFolderListAndMessagesInfo New Folder
                        If originalOrReferenceFolderInfo.Type = DirectMailClient.util.FolderType.local Then
                            ListLocalEmailFolders()
                            SelectFolderFromList(oMailClient.folders.ReturnFolderBasedOnAccountAndFolderName(Nothing, folderName))
                        End If
                        ' else nothing to be done
                    End If
                Else
                    MsgBox.Show(localization.msg_FolderAlreadyExists, localization.msg_FolderAlreadyExists, MsgBox.enButtons.OK, MsgBox.enDefaultBt.No, Nothing)
                End If
            Case frmFolder.eFolderOperationType.RenameFolder
                ' Stop the operation if it is not permitted

                ' If the current or selected message belongs to oFolder => unload(message) the formNewEmail
                Me.CloseMarkedOrCurrentEmailsFromFolder(oFolder)

                If Not oMailClient.folders.IsFolderValidForDeleteRename(oFolder.name) Then
                    MsgBox.Show(localization.msg_YouAreNotAllowedToRenameOrDeleteThisFolder, localization.msg_YouAreNotAllowedToRenameOrDeleteThisFolder, MsgBox.enButtons.OK, MsgBox.enDefaultBt.No, Nothing)
                    Exit Sub
                End If

                ' The case-insensitive match on the current name also refuses renames that change
                ' only case. For example, "Work" to "work" shows the already-exists message. `Or`
                ' evaluates both tests.
                If (oMailClient.folders.FolderExists(folderName, oAccount) Or (String.Compare(oFolder.name.ToLower, folderName.ToLower) = 0)) Then
                    MsgBox.Show(localization.msg_FolderAlreadyExists, localization.msg_FolderAlreadyExists, MsgBox.enButtons.OK, MsgBox.enDefaultBt.No, Nothing)
                    Exit Sub
                End If

                If Not oMailClient.folders.RenameFolder(oFolder, folderName, Me.oMailClient) Then
                    MsgBox.Show(localization.msg_UnableToRenameFodler, localization.msg_UnableToRenameFodler, MsgBox.enButtons.OK, MsgBox.enDefaultBt.No, Nothing)
                Else
                    If oFolder.type = DirectMailClient.util.FolderType.local Then
                        ' RefreshFolderListAndMessagesInfo Rename
                        ListLocalEmailFolders()
                        Dim folderAfterRename As MailFolder = oMailClient.folders.ReturnFolderBasedOnAccountAndFolderName(Nothing, folderName)
                        SelectFolderFromList(folderAfterRename)
                    End If
                End If
        End Select
    End Sub

    ' source folder for operation = last long clicked folder
    ' destination folder for op1 = selected folder
    Private Sub formEmailFolders_PerformAFolderOperation(ByVal folderOperation As frmFolders.eEmailOperationType, ByVal destinationFolderInfo As FolderNameInfo, ByVal sourceFolderInfo As FolderNameInfo) Handles formEmailFolders.PerformAFolderOperation
        ' Copies or moves messages from the source folder to the destination folder. Both
        ' FolderNameInfo values must resolve, and emails open from the source are closed first.
        ' Moving from a local folder into an account folder is refused. For a local destination,
        ' the sum of its current count and the selected count may not exceed
        ' MAXIMUM_NUMBER_OF_MESSAGES. Example: with a limit N, a destination holding N-2 and 3
        ' selected gives N+1 and stops the operation.
        Dim oSourceFolder As MailFolder
        Dim oDestinationFolder As MailFolder

        If sourceFolderInfo Is Nothing Or destinationFolderInfo Is Nothing Then Exit Sub

        oSourceFolder = oMailClient.folders.ReturnFolderBasedOnFolderNameInfo(sourceFolderInfo, oMailClient.accounts)
        oDestinationFolder = oMailClient.folders.ReturnFolderBasedOnFolderNameInfo(destinationFolderInfo, oMailClient.accounts)

        If oSourceFolder Is Nothing Or oDestinationFolder Is Nothing Then Exit Sub

        ' If the current or selected message belongs to oSourceFolder => unload(message) the formNewEmail
        Me.CloseMarkedOrCurrentEmailsFromFolder(oSourceFolder)

        ' If sourceFolder is a local folder and the destination folder is an imap folder => tell user Operation not permitted
        If oSourceFolder.type = DirectMailClient.util.FolderType.local AndAlso oDestinationFolder.type = DirectMailClient.util.FolderType.emailAccount Then
            ShowMessageIfAppIsActive(localization.msg_OperationNotPermitted, localization.msg_OperationNotPermitted, False)
            Exit Sub
        End If

        If oDestinationFolder.type = DirectMailClient.util.FolderType.local Then
            ' 1000 messages limit exceeded operation stopped
            If oDestinationFolder.allMessages.Count > MAXIMUM_NUMBER_OF_MESSAGES OrElse (oSourceFolder.NumberOfSelectedMessages + oDestinationFolder.allMessages.Count) > MAXIMUM_NUMBER_OF_MESSAGES Then
                ShowNumberOfLocalMessagesExceededMessage(oDestinationFolder.ToString)
                Exit Sub
            End If
        End If

        ' operations with local messages
        If (oSourceFolder.type = DirectMailClient.util.FolderType.local) Then
            ' Beeping brackets only local-source operations. IMAP operations report progress
            ' through the started and ended events instead.
            StartBeeping()
        End If

        Select Case folderOperation
            Case frmFolders.eEmailOperationType.Copy
                ' Selected messages take precedence. With none selected, only the folder's current
                ' message is copied or moved.
                If oSourceFolder.NumberOfSelectedMessages > 0 Then
                    If Not oSourceFolder.CopyMailMessages(oDestinationFolder, oMailClient) Then
                        ShowMessageIfAppIsActive(localization.msg_OperationFailed, localization.msg_OperationFailed, False)
                    End If
                Else
                    If Not oSourceFolder.CopyMailMessage(oSourceFolder.CurrentMailMessage, oDestinationFolder, oMailClient) Then
                        ShowMessageIfAppIsActive(localization.msg_OperationFailed, localization.msg_OperationFailed, False)
                    End If
                End If
            Case frmFolders.eEmailOperationType.Move
                If oSourceFolder.NumberOfSelectedMessages > 0 Then
                    If Not oSourceFolder.MoveMailMessages(oDestinationFolder, oMailClient) Then
                        ShowMessageIfAppIsActive(localization.msg_OperationFailed, localization.msg_OperationFailed, False)
                    End If
                Else
                    If Not oSourceFolder.MoveMailMessage(oSourceFolder.CurrentMailMessage, oDestinationFolder, oMailClient) Then
                        ShowMessageIfAppIsActive(localization.msg_OperationFailed, localization.msg_OperationFailed, False)
                    End If
                End If
        End Select

        If oSourceFolder.type = DirectMailClient.util.FolderType.local Then
            StopBeeping()
        End If

        ' update current message data
        DisplayCurrentMessageInfo()

    End Sub

#End Region


#Region "Handlers for oMailClient events"

    ''' <summary>
    ''' Builds a status line such as "12 &lt;Messages&gt;&lt;In&gt; &lt;Account&gt; &lt;name&gt;"
    ''' from the message count and account name.
    ''' </summary>
    Private Sub oMailClient_OnPOPServerConnected(ByVal AccountName As String, ByVal MessageCount As Integer, ByVal MessagesSize As Integer) Handles oMailClient.POPServerConnected
        With localization
            ShowMessageIfAppIsActive(CStr(MessageCount) & " " & .msg_Messages & .msg_In & " " & .msg_Account & " " & AccountName, "", True)
        End With
    End Sub


    ''' <summary>
    ''' Answers the suspend request through the ByRef flag. Suspend is denied whenever the client
    ''' exists and has a currentOperation, and allowed otherwise, including when the client is
    ''' Nothing.
    ''' </summary>
    Private Sub oMng_On_RequestSuspend(ByRef deny As Boolean) Handles oMng.On_RequestSuspend

        ' if the user wants to suspend the application while an IMAP or POP
        ' command is running => deny suspend until command ends

        ' if there is a command running
        ' if oMailClient.currentOperation is not nothing => request suspend with deny = true
        If Not oMailClient Is Nothing AndAlso Not oMailClient.currentOperation Is Nothing Then
            deny = True
        Else
            deny = False
        End If

    End Sub

    Private Sub oMng_On_Suspending() Handles oMng.On_Suspending
    End Sub

#End Region


    ''' <summary>
    ''' Saves one attachment. A path ending in a backslash is treated as a folder and the
    ''' attachment's own FileName is appended. Otherwise the path is used as the full file name and
    ''' the folder is taken up to its last backslash. Example: "\Docs\" becomes "\Docs\a.pdf", and
    ''' "\Docs\b.pdf" keeps its name with folder "\Docs\". A path with no backslash gives an empty
    ''' folder string.
    ''' </summary>
    Private Sub formViewEmail_OnSaveAttachment(ByVal oAttachment As MailAttachment, ByVal sFileWithPath As String) Handles formViewEmail.OnSaveAttachment
        Dim attachmentNameUsed As Boolean = False
        Dim sFilepath As String = ""
        If sFileWithPath.EndsWith("\") Then
            sFilepath = sFileWithPath
        Else
            attachmentNameUsed = True
            ' obtain the sFilepath extract file path from selected file path
            sFilepath = sFileWithPath.Substring(0, sFileWithPath.LastIndexOf("\") + 1)
        End If

        If Not attachmentNameUsed Then
            sFileWithPath = sFilepath & oAttachment.FileName
        End If

        ' Check available space
        If Memory.GetFreeDiskSpace(sFilepath) > CLng(oAttachment.SizeInKBytes) Then
            Try
                StartBeeping()
                ' SaveAttachments works on a collection, so the single attachment is wrapped in a
                ' one-item MailAttachments.
                Dim oOne As New MailAttachments
                oOne.Add(oAttachment)
                ' A False result is turned into an IOException, so a failed save reaches the same
                ' Catch and error message as a thrown error.
                If Not DecodingAndEncodingHelper.SaveAttachments(oOne, sFileWithPath) Then Throw New IO.IOException(sFileWithPath)
                StopBeeping()

                MsgBox.ShowMessage(localization.msg_FileSaved, localization.msg_FileSaved, MsgBox.enMessageType.Information)
            Catch ex As Exception
                MsgBox.ShowMessage(localization.msg_ErrorIn & " " & localization.msg_SaveAttachment, localization.msg_ErrorIn & " " & localization.msg_SaveAttachment, MsgBox.enMessageType.InformationDone)
            End Try
        Else
            MsgBox.ShowMessage(localization.msg_ErrorIn & " " & localization.msg_SaveAttachment, localization.msg_ErrorIn & " " & localization.msg_SaveAttachment, MsgBox.enMessageType.InformationDone)
        End If

    End Sub

    Private Sub formMyMessageBox_MyMsgBoxUserPressedOK() Handles formMyMessageBox.MyMsgBoxUserPressedOK
    End Sub

#Region "Imap operations handlers"
    Private Sub oMailClient_IMAPMailboxesReceived(ByVal oAccount As Email.Tools.Account) Handles oMailClient.IMAPMailboxesReceived
        ' The progress box shown while the operation ran is hidden first, so it does not cover the
        ' updated list.
        If formMyMessageBox.bShownWhenOperationInProgress Then formMyMessageBox.HideMe()

        Dim selectedFolder As MailFolder = Nothing

        ' The account's folder list is updated before the default folders are checked, so the
        ' check sees the mailboxes just received.
        UpdateListOfIMAPFoldersForAccount(oAccount)

        ' check whether the drafts, sent and deleted items folders are still valid!
        If Not oMailClient.AreDefaultFoldersValid(oAccount) Then
            ' create default folders using imap client
            SetFoldersFoldersForDraftsSentDeleletedMessages(oAccount, True)
        End If

    End Sub

    ''' <summary>
    ''' Runs when an IMAP operation finishes, after hiding the progress box. Create and rename
    ''' select the affected folder, delete and move advance to the next email, and mailbox loads
    ''' focus the message list. A post to the account's chosen Drafts folder removes the older copy
    ''' with the same messageID. Every case ends with a status refresh.
    ''' </summary>
    Private Sub oMailClient_IMAPOperationEnded(ByVal imapOperation As DirectMailClient.util.eIMAPOperations, ByVal mailboxName As String, ByVal oMailMessage As DirectMailClient.MailMessage, ByVal accountEmail As String) Handles oMailClient.IMAPOperationEnded
        Util.DebugLog("oMailClient_IMAPOperationEnded")

        ' hide formMyMessageBox used to show errors
        If formMyMessageBox.bShownWhenOperationInProgress Then formMyMessageBox.HideMe()

        Dim oFolder As MailFolder
        Dim oAccount As Email.Tools.Account

        Select Case imapOperation
            Case DirectMailClient.util.eIMAPOperations.CreateMailboxOp, DirectMailClient.util.eIMAPOperations.RenameMailboxOp
                ' The account is resolved from the event's email address, then the folder from
                ' that account and the mailbox name.
                oFolder = oMailClient.folders.ReturnFolderBasedOnAccountAndFolderName(oMailClient.accounts.ReturnAccountBasedOnEmailAddress(accountEmail), mailboxName)
                SelectFolderFromList(oFolder)
            Case DirectMailClient.util.eIMAPOperations.DeleteMessageOp, DirectMailClient.util.eIMAPOperations.MoveMessageOp
                ' Calls the next-email menu handler with Nothing arguments to move past the
                ' message that just left the folder.
                miNextEmail_Click(Nothing, Nothing)
            Case DirectMailClient.util.eIMAPOperations.OpenMailboxOp, DirectMailClient.util.eIMAPOperations.LoadMoreMessagesOp, DirectMailClient.util.eIMAPOperations.SelectMailboxOp
                txtEmailMessages.Focus()
            Case DirectMailClient.util.eIMAPOperations.PostMessageOp
                oAccount = oMailClient.accounts.ReturnAccountBasedOnEmailAddress(accountEmail)
                ' Applies only when the mailbox equals, by exact string match, the Drafts folder
                ' the user chose for this account.
                If Not oAccount Is Nothing AndAlso oAccount.oIMAPSettings.sUserSelectedDraftsFolder = mailboxName Then
                    'remove the old message from the drafts folder so that the new one can be selected once the drafts is reloaded
                    ' delete previously opened draft message
                    Dim msg As MailMessage = Nothing
                    If Not oMailMessage Is Nothing Then
                        ' Matches by messageID alone and stops at the first hit. The global Drafts
                        ' copy is deleted through DeleteMailMessage.
                        For Each myMsg As MailMessage In oMailClient.folders.Drafts.messages
                            If myMsg.messageID = oMailMessage.messageID Then
                                msg = myMsg
                                Exit For
                            End If
                        Next
                    End If
                    If Not msg Is Nothing Then
                        oMailClient.folders.Drafts.DeleteMailMessage(msg, oMailClient)
                    End If
                    ' delete messages corresponding to message previously deleted from remote server
                    msg = Nothing
                    If Not oMailMessage Is Nothing Then
                        For Each myMsg As MailMessage In oMailClient.folders.Drafts(oAccount).messages
                            If myMsg.messageID = oMailMessage.messageID Then
                                msg = myMsg
                                Exit For
                            End If
                        Next
                    End If
                    ' remove the old message with the same id from folder to avoid duplication
                    If Not msg Is Nothing Then oMailClient.folders.Drafts(oAccount).messages.Remove(msg)
                End If
        End Select

        ' update current message data
        DisplayCurrentMessageInfo()
    End Sub

    Private Sub oMailClient_OnIMAPOperationStarted(ByVal imapOperation As DirectMailClient.util.eIMAPOperations, ByVal mailboxName As String) Handles oMailClient.IMAPOperationStarted
        ' IMAP mailbox names arrive in modified UTF-7, so they are converted to Unicode before
        ' being shown.
        Dim sMailBoxNameForDisplay As String = DirectMailClient.util.ConvertModifiedUTF7ToUnicode(mailboxName)

        With localization
            ' Each operation gets a "please wait" text, and an operation value with no Case shows
            ' nothing. UpdateMessagesOp shows only the bare "please wait".
            Select Case imapOperation
                Case DirectMailClient.util.eIMAPOperations.PostMessageOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_UploadingMessageInTheDraftsFolder, "", True)
                Case DirectMailClient.util.eIMAPOperations.LoadMoreMessagesOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_LoadingMoreMessages & " " & sMailBoxNameForDisplay, "", True)
                Case DirectMailClient.util.eIMAPOperations.OpenMailboxOp, DirectMailClient.util.eIMAPOperations.SelectMailboxOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_DownloadingMessagesListForTheFolder & " " & sMailBoxNameForDisplay, "", True)
                Case DirectMailClient.util.eIMAPOperations.GetMessageOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_DownloadingMessage, "", True)
                Case DirectMailClient.util.eIMAPOperations.ListMailboxesOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_DownloadingTheImapFoldersList, "", True)
                Case DirectMailClient.util.eIMAPOperations.CreateMailboxOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_CreatingIMAPFolder & " " & sMailBoxNameForDisplay, "", True)
                Case DirectMailClient.util.eIMAPOperations.RenameMailboxOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_RenamingIMAPFolder & " " & sMailBoxNameForDisplay, "", True)
                Case DirectMailClient.util.eIMAPOperations.DeleteMailboxOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_DeletingIMAPFolder & " " & sMailBoxNameForDisplay, "", True)
                Case DirectMailClient.util.eIMAPOperations.CopyMessageOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_CopyMessages, "", True)
                Case DirectMailClient.util.eIMAPOperations.MoveMessageOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_MoveMessages, "", True)
                Case DirectMailClient.util.eIMAPOperations.DeleteMessageOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_DeleteMessages, "", True)
                Case DirectMailClient.util.eIMAPOperations.SetupMailboxesAndfoldersList
                    ShowMessageIfAppIsActive(.msg_PleaseWait & " " & .msg_CreatingDefaultMailboxes, "", True)
                Case DirectMailClient.util.eIMAPOperations.UpdateMessagesOp
                    ShowMessageIfAppIsActive(.msg_PleaseWait, "", True)
            End Select
        End With

    End Sub

#End Region


#Region "(Re)Load folders"

    ' reload folders list 
    '   need to update the account for folder mechanism
    '   in order to detect the current account or current local folder
    Private Sub miReloadFoldersListForCurrentAccount_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miReloadFoldersListForCurrentAccount.Click
        Dim oAccount As Email.Tools.Account
        Dim oFolderInfo As FolderNameInfo
        ' Works from the selected folder's info. Without a selection, or without an account for
        ' its UID, nothing is requested.
        oFolderInfo = SelectedMailFolderNameInfo()
        If oFolderInfo Is Nothing Then Exit Sub

        oAccount = oMailClient.accounts.ReturnAccountBasedOnAccountUID(oFolderInfo.AccountUID)
        If oAccount Is Nothing Then
            Exit Sub
        End If

        ' Only account folders whose account has IMAP active request a fresh mailbox list.
        If (oFolderInfo.Type = DirectMailClient.util.FolderType.emailAccount) AndAlso oAccount.oIMAPSettings.bActive Then
            ' update list of imap mailboxes
            oMailClient.ListMailboxes(oAccount)
        End If

    End Sub

    ''' <summary>
    ''' Refreshes message info for the selected account folder, and local folders are ignored. With
    ''' messages already loaded it fetches info for those. With none loaded it fetches the first
    ''' batch.
    ''' </summary>
    Private Sub miReloadMessagesInfoForSelectedFolder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miReloadMessagesInfoForSelectedFolder.Click
        Dim folder As MailFolder = SelectedMailFolder()
        If (folder Is Nothing OrElse folder.type = DirectMailClient.util.FolderType.local) Then Exit Sub

        If (folder.LocalMessagesCount > 0) Then
            oMailClient.FetchExistingMessagesinfo(folder)
        Else
            oMailClient.FetchFirstMessagesinfo(folder)
        End If
    End Sub

#End Region


End Class
