' Keeps the main mail window's folder list, open-email tracking and compose/reply/forward entry
' points in step with the mail client's data. Local folders are rebuilt at the top of lstFolders,
' and each active IMAP account's folders follow as a sorted block placed after the previous
' account's block. After each rebuild, the previous selection is restored or clamped into the same
' group. Open emails are tracked in openEmailsList and matched to the foreground editor file, and
' closing one hides its form, closes the editor file and deletes its temporary files. Delete
' confirmations arrive as MsgBox callbacks that either move messages to the account's Trash or
' delete them permanently.
Imports Pronto
Imports Pronto.StandardDialogs
Imports System.Xml
Imports System.Runtime.InteropServices
Imports Microsoft.Win32


Imports System.IO

Imports DirectMailClient
Imports DirectMailClient.Email
Imports DirectMailClient.Email.Tools
Imports ProntoAppsFT2.util
Imports System.Windows.Forms
Imports DirectMailClient.util

Partial Public Class frmDirectEmailClient
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Replaces the whole text of txtEmailMessages with the single info line built from the
    ''' message, its folder and the mail client.
    ''' </summary>
    Public Sub DisplayEmailInfoLine(ByVal oMailMessage As MailMessage, ByVal oFolder As MailFolder)
        'oMessage displayed only for a general overview of the message sent to braille "size-name-subject"
        'as this detail should not be forgotten it is displayed always at the top of an email
        Me.txtEmailMessages.Text = MessageInfoForBraille(oMailMessage, oFolder, Me.oMailClient)
    End Sub

#Region "Forms and Forms states handling"

#Region "Compose/Reply/Forward Messages"
    ''' <summary>
    ''' Opens the accounts form only once InstanciateApplicationForms has created it; otherwise
    ''' nothing happens.
    ''' </summary>
    Private Sub ShowAccountsForm()
        If formAccounts IsNot Nothing Then
            If oMailClient IsNot Nothing Then
                'The Account form is called by frmMainMenu, which already checks for current operations
                'if this point of execution is reached there are no Email operations in progress and the
                'queue should be empty so clearing it for safety enough
                oMailClient.emailOperationsQueue.Clear()
            End If
            ' The form is initialised with the live accounts collection and shares this window's
            ' account settings form, so edits made there act on the same objects.
            formAccounts.InitAccountsForm(oMailClient.accounts)
            ' Records the form name in listofShownForms before showing it, so the form is counted
            ' as shown.
            listofShownForms.Add(formAccounts.Name)
            formAccounts.formAccountSettings = Me.formAccountSettings
            formAccounts.ShowMe()
            formAccounts.BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Returns the open email whose editor parameters are the very object the editor reports as the
    ''' foreground file. Returns Nothing when no file is in the foreground, no emails are open, or
    ''' no entry matches, such as when the foreground file is not an email.
    ''' </summary>
    Private Function CurrentOpenEmail() As OpenEmailInfo
        Dim currentPptr As Pronto.Editor.API.FileParameters = Pronto.Editor.API.GetForegroundFile()
        If currentPptr Is Nothing Then
            Return Nothing
        End If
        If openEmailsList.Count = 0 Then
            Return Nothing
        End If

        'assures that the focused element's Pptr will be properly identified in detecting
        'focused message operations(Reply, forward, delete)
        For Each openMessage As OpenEmailInfo In openEmailsList
            ' Compares by reference with Is, not by value, so only the parameters object stored
            ' when the email was opened will match.
            If openMessage.Editor_OpenMailParams Is currentPptr Then
                Return openMessage
            End If
        Next
        Return Nothing

    End Function

    ''' <summary>
    ''' Clears the pending user operation before opening the compose form, then replies from the
    ''' account whose address the message was received on. The Boolean result comes straight from
    ''' formNewEmail.NewEmail.
    ''' </summary>
    Private Function ReplyMessage(ByVal oMessage As MailMessage, ByVal replyType As util.eReply) As Boolean
        currentUserOperation = eUSEROperations.NONE
        Return (formNewEmail.NewEmail(oMessage, oMailClient.accounts.ReturnAccountBasedOnEmailAddress(oMessage.sCurrentAccountMailAddress), oMailClient.accounts, util.eNewEmailType.Reply, replyType, False, False))

    End Function

    ''' <summary>
    ''' Brings this window to the front first, then replies to whichever email is focused in the
    ''' editor. Returns False when nothing is focused or the focused email is a draft still being
    ''' written.
    ''' </summary>
    Private Function ReplyCurrentOpenMessage(ByVal replyType As util.eReply) As Boolean
        Me.BringToFront()
        Dim currentFocusedMessage As OpenEmailInfo = CurrentOpenEmail()
        If currentFocusedMessage Is Nothing Then
            Return False
        End If
        ' Drafts created in this session cannot be replied to, so the user is told and no compose
        ' form opens.
        If currentFocusedMessage.isNewEmail Then
            'Editing email can not be replied will show not permitted message output
            ShowOperationNotPermittedMessage()
            Return False
        End If
        Return ReplyMessage(currentFocusedMessage.openEmailMessage, replyType)
    End Function

    ''' <summary>
    ''' With bSaveAttachments set and at least one attachment, this only writes the attachment list
    ''' to Temporary\&lt;messageID&gt;.xml and saves the attachment files to the same folder, then
    ''' returns True without opening the compose form. Otherwise it opens a Forward compose form
    ''' with reply type ToAll, using the account the message belongs to.
    ''' </summary>
    Private Function ForwardMessage(ByVal oMessage As MailMessage, ByVal bSaveAttachments As Boolean) As Boolean
        If oMessage.attachmentsList.Count > 0 AndAlso bSaveAttachments Then
            ' The messageID is passed through ConvertStringToValidFileName so it can serve as a
            ' file name. CloseMessage later deletes this same .xml path.
            oMessage.attachmentsList.SaveAttachmentsList(EmailClientAppSettings.Instance.RootDirectoryPath & "Temporary\" & ConvertStringToValidFileName(oMessage.messageID) & ".xml")
            oMailClient.SaveAllAttachments(oMessage, EmailClientAppSettings.Instance.RootDirectoryPath & "Temporary\")
            Return True
        End If
        currentUserOperation = eUSEROperations.NONE
        Return (formNewEmail.NewEmail(oMessage, oMailClient.accounts.ReturnAccountBasedOnEmailAddress(oMessage.sCurrentAccountMailAddress), oMailClient.accounts, util.eNewEmailType.Forward, util.eReply.ToAll, False, False))
    End Function

    ''' <summary>
    ''' Forwards the email focused in the editor, asking for its attachments to be saved. A draft
    ''' being composed is refused with the not-permitted message.
    ''' </summary>
    Private Function ForwardCurrentOpenMessage() As Boolean
        Dim currentFocusedMessage As OpenEmailInfo = CurrentOpenEmail()
        If currentFocusedMessage Is Nothing Then
            Return False
        End If
        If currentFocusedMessage IsNot Nothing AndAlso currentFocusedMessage.isNewEmail = False Then
            Return ForwardMessage(currentFocusedMessage.openEmailMessage, True)
        Else
            'Editing email can not be replied will show not permitted message output
            ShowOperationNotPermittedMessage()
            Return False
        End If

    End Function

    ''' <summary>
    ''' Uses the same localized text as both arguments, with a single OK button and no completion
    ''' callback.
    ''' </summary>
    Private Sub ShowOperationNotPermittedMessage()
        MsgBox.Show(localization.msg_OperationNotPermitedOnNewCreatedEmails, localization.msg_OperationNotPermitedOnNewCreatedEmails, MsgBox.enButtons.OK, MsgBox.enDefaultBt.Bt1, Nothing)

    End Sub
#End Region

    ''' <summary>
    ''' Creates each secondary form only when its field is still Nothing, so repeated calls reuse
    ''' the existing instances.
    ''' </summary>
    Private Sub InstanciateApplicationForms()
        If formAttachments Is Nothing Then
            ' formAttachments must exist before the view and compose forms, because both
            ' constructors receive it and share the one attachments form.
            formAttachments = New frmAttachments()
        End If
        If formMyMessageBox Is Nothing Then
            formMyMessageBox = New frmMyMsgBox()
        End If
        If formViewEmail Is Nothing Then
            formViewEmail = New frmEmail(formAttachments)
        End If
        If formNewEmail Is Nothing Then
            formNewEmail = New frmNewEmail(localization, MailStorageMediaName, formAttachments)
        End If
        If formEmailFolder Is Nothing Then
            formEmailFolder = New frmFolder(localization)
        End If
        If formEmailFolders Is Nothing Then
            formEmailFolders = New frmFolders()
        End If
        If formAdvIMAPSettings Is Nothing Then
            formAdvIMAPSettings = New frmAdvIMAPSettings(localization)
        End If
        If formSearch Is Nothing Then
            formSearch = New frmSearch()
        End If

        If formAccountSettings Is Nothing Then
            formAccountSettings = New frmAccountSettings(localization)
        End If

        If formAccounts Is Nothing Then
            formAccounts = New frmAccounts(localization)
        End If
    End Sub

#End Region

#Region "Folders and Emails Lists updates and handling"

    ''' <summary>
    ''' Rebuilds the local-folder entries at the top of lstFolders and leaves the IMAP entries
    ''' alone. It then restores a sensible selection and enables the old-message conversion entry
    ''' when legacy .xpml files are present.
    ''' </summary>
    Private Sub ListLocalEmailFolders()
        Dim bEmladoPresent As Boolean = False
        Dim lastSelectedFolderName As FolderNameInfo = Nothing
        Dim iLastSelectedFolderIndex As Integer = -1
        Dim toBeRemoved As New List(Of FolderNameInfo)
        If Me.lstFolders.Items.Count > 0 Then
            ' The selection is captured before the local entries are removed, so it can be
            ' restored or clamped afterwards.
            lastSelectedFolderName = SelectedMailFolderNameInfo()
            If lastSelectedFolderName IsNot Nothing Then
                iLastSelectedFolderIndex = Me.lstFolders.SelectedIndex
            End If

            ' Matches are collected first and removed in a second pass, because an Items
            ' collection cannot be changed while it is being enumerated.
            For Each fni As FolderNameInfo In Me.lstFolders.Items
                If fni.Type = FolderType.LOCAL_FOLDER Then
                    toBeRemoved.Add(fni)
                End If
            Next

        End If

        If toBeRemoved.Count > 0 Then
            For Each fni As FolderNameInfo In toBeRemoved
                lstFolders.Items.Remove(fni)
            Next
        End If
        Dim crtPos As Integer = 0

        Try
            ' Each local folder is inserted at crtPos and then selected. crtPos then becomes the
            ' selected index plus one, so the next folder goes right after whichever entry ended
            ' up selected, and the local folders stay in the client's order ahead of the IMAP
            ' blocks.
            For Each emFolder As MailFolder In Me.oMailClient.folders.localFoldersList

                Dim newFNI As New FolderNameInfo(emFolder.name, emFolder.aliasName, emFolder.hierarchySeparator, emFolder.type, emFolder.accountUID, emFolder.accountName)
                lstFolders.Items.Insert(crtPos, newFNI)
                ' A folder directory holding any *.xpml file marks old-format messages. One such
                ' folder is enough to enable conversion.
                Dim OK_PPML_Files() As String = System.IO.Directory.GetFiles(EmailClientAppSettings.Instance.RootDirectoryPath & emFolder.name, "*.xpml")
                If OK_PPML_Files.Length > 0 Then
                    bEmladoPresent = True
                End If
                SelectFolderFromList(newFNI)
                crtPos = lstFolders.SelectedIndex + 1
            Next

        Catch ex As Exception
        End Try

        If lstFolders.Items.Count > 0 Then
            ' On first start, with a default account whose POP settings are active, the Inbox is
            ' selected and the first-start flag is cleared so later rebuilds restore the user's
            ' selection instead.
            If bFirstStart AndAlso oMailClient.accounts.DefaultAccount IsNot Nothing AndAlso oMailClient.accounts.DefaultAccount.oPOPSettings.bActive Then
                SelectFolderFromList(oMailClient.folders.Inbox)
                bFirstStart = False
            ElseIf lastSelectedFolderName IsNot Nothing AndAlso lastSelectedFolderName.Type = FolderType.LOCAL_FOLDER Then
                ' If the previously selected entry can still be found by IndexOf it is reselected.
                ' Otherwise the old index is clamped to the last local folder: an old index of 5
                ' with the last local folder at 3 selects 3, while an old index of 2 stays at 2.
                If lstFolders.Items.IndexOf(lastSelectedFolderName) > -1 Then
                    SelectFolderFromList(lastSelectedFolderName)
                ElseIf iLastSelectedFolderIndex > -1 Then
                    If ReturnLastFolderIndexBelongingToAnAccount(Nothing) > -1 Then
                        If ReturnLastFolderIndexBelongingToAnAccount(Nothing) >= iLastSelectedFolderIndex Then
                            lstFolders.SelectedIndex = iLastSelectedFolderIndex
                        Else
                            lstFolders.SelectedIndex = ReturnLastFolderIndexBelongingToAnAccount(Nothing)
                        End If
                    End If
                Else
                    SelectFolderFromList(oMailClient.folders.Inbox)
                End If
            End If
        End If


        ' The conversion prompt appears at most once per run, guarded by bFirstConversionDone.
        ' Later rebuilds only toggle the menu item.
        If bEmladoPresent Then
            mi_convertOldMessages.Enabled = True
            If bFirstConversionDone = False Then
                bFirstConversionDone = True
                ConvertLocalMessagesRequestConfirmation()
            End If
        Else
            mi_convertOldMessages.Enabled = False
        End If

    End Sub

    ''' <summary>
    ''' Scans the whole list and keeps the last matching position. A null or empty UID searches for
    ''' local folders instead of an account's folders. Returns -1 when the list is empty or nothing
    ''' matches.
    ''' </summary>
    Private Function ReturnLastFolderIndexBelongingToAnAccount(ByVal accountUID As String) As Integer
        If lstFolders.Items.Count = 0 Then
            Return -1
        End If
        Dim uidIndex As Integer = -1
        Dim localFoldersSearch As Boolean = False
        If String.IsNullOrEmpty(accountUID) Then
            localFoldersSearch = True
        End If

        For folderIndex As Integer = 0 To Me.lstFolders.Items.Count - 1
            If localFoldersSearch AndAlso TryCast(Me.lstFolders.Items(folderIndex), FolderNameInfo).Type = FolderType.LOCAL_FOLDER Then
                uidIndex = folderIndex
            ElseIf Not localFoldersSearch AndAlso TryCast(Me.lstFolders.Items(folderIndex), FolderNameInfo).AccountUID = accountUID Then
                uidIndex = folderIndex
            End If

        Next
        Return uidIndex

    End Function

    Private Sub mi_convertOldMessages_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mi_convertOldMessages.Click
        ConvertLocalMessagesRequestConfirmation()
    End Sub

    ''' <summary>
    ''' Finds where an account's IMAP block starts: right after the last folder of the nearest
    ''' active IMAP account that comes before it. When no such account exists, the block starts
    ''' right after the last local folder.
    ''' </summary>
    Private Function ReturnFirstInsertionIndexInTheFolderList(ByVal oAccount As Email.Tools.Account) As Integer
        Dim previousSibling As Integer = 0
        Dim previousAccount As Account = Nothing
        ' Inactive IMAP accounts are skipped, so they never count as the preceding account. If
        ' oAccount is not among the accounts, previousAccount ends up as the last active IMAP
        ' account.
        For Each optAccount As Account In oMailClient.accounts.Items
            If Not optAccount.oIMAPSettings.bActive Then
                Continue For
            End If
            If optAccount IsNot oAccount Then
                previousSibling += 1
                previousAccount = optAccount
            Else
                Exit For
            End If
        Next
        Dim firstAIMAPInsertIndex As Integer = 0
        ' With local folders at 0–1 and the preceding account's folders at 2–4, this returns 5.
        ' With no preceding account and no local folders it returns 0.
        For i As Integer = 0 To lstFolders.Items.Count - 1
            If previousAccount Is Nothing Then
                If (TryCast(lstFolders.Items(i), FolderNameInfo)).Type = FolderType.LOCAL_FOLDER Then
                    firstAIMAPInsertIndex = i + 1
                End If
            ElseIf (TryCast(lstFolders.Items(i), FolderNameInfo)).AccountUID = previousAccount.sAccountUID Then
                firstAIMAPInsertIndex = i + 1
            End If
        Next
        Return firstAIMAPInsertIndex
    End Function

    ''' <summary>
    ''' Gives the alphabetical position of a new folder within its account's block. It sorts the
    ''' account's listed names together with the new name and offsets the result by the block start.
    ''' </summary>
    Private Function ReturnSortedInsertionIndexInTheFolderList(ByVal oAccount As Email.Tools.Account, ByVal firstInsertionIndex As Integer, ByVal folderName As String) As Integer
        ' When the block start is the end of the list, the folder is simply appended.
        If lstFolders.Items.Count = firstInsertionIndex Then
            Return firstInsertionIndex
        End If

        Dim crtAccountFoldersList As New List(Of String)
        For Each nameInfo As FolderNameInfo In lstFolders.Items
            If nameInfo.AccountUID = oAccount.sAccountUID Then
                crtAccountFoldersList.Add(nameInfo.Name)
            End If
        Next

        ' Example: the block starts at 3 and holds Drafts and Sent. Adding Inbox sorts to Drafts,
        ' Inbox, Sent; Inbox lands at index 1, so the folder is inserted at 4.
        crtAccountFoldersList.Add(folderName)
        crtAccountFoldersList.Sort()
        Return crtAccountFoldersList.IndexOf(folderName) + firstInsertionIndex
    End Function

    ''' <summary>
    ''' Syncs one account's IMAP entries in lstFolders with the client's cached folder list. It adds
    ''' missing folders in sorted position, removes listed ones no longer in the cache, and restores
    ''' the selection. crtFocusedContext is saved at entry and put back on both exit paths, because
    ''' changing the selection can alter it.
    ''' </summary>
    Private Sub UpdateListOfIMAPFoldersForAccount(ByVal oAccount As Email.Tools.Account)
        If oAccount Is Nothing Then
            Return
        End If
        Dim storedFocusedContext As FocusedContext = Me.crtFocusedContext
        Dim listOfImapFolders As New List(Of MailFolder)
        ' TryGetValue replaces the empty list with the cached one. When the account has no cache
        ' entry, loading is requested and the method returns without changing the list.
        If Not oMailClient.folders.ImapFoldersDictionary.TryGetValue(oAccount.sAccountUID, listOfImapFolders) Then
            oMailClient.folders.LoadImapFoldersForAccount(oAccount)
            Me.crtFocusedContext = storedFocusedContext
            Return
        End If
        'ideally the Account already had a list of MailFolder object and folders cache was filled at a previous run or modification

        Dim lastSelectedFolderName As FolderNameInfo = SelectedMailFolderNameInfo()
        Dim iLastSelectedFolderIndex As Integer = -1
        If lastSelectedFolderName IsNot Nothing Then
            iLastSelectedFolderIndex = Me.lstFolders.Items.IndexOf(lastSelectedFolderName)
        End If
        'sort folders
        If listOfImapFolders.Count > 0 Then
            ' Sorting first makes the new folders arrive in name order.
            listOfImapFolders.Sort(New SortFolderByNameComparer())
        End If
        'identify position of first IMAP insert
        Dim firstAIMAPInsertIndex As Integer = ReturnFirstInsertionIndexInTheFolderList(oAccount)
        'add new mail folders
        For Each imapFolder As ImapMailFolder In listOfImapFolders
            Dim folderAlreadyListed As Boolean = False
            For Each existingFNI As FolderNameInfo In lstFolders.Items
                ' A folder counts as already listed only when both its name and account UID match,
                ' since different accounts can have folders with the same name.
                If imapFolder.name = existingFNI.Name AndAlso imapFolder.accountUID = existingFNI.AccountUID Then
                    folderAlreadyListed = True
                End If
            Next
            If Not folderAlreadyListed Then
                imapFolder.accountName = oAccount.sAccountName
                lstFolders.Items.Insert(ReturnSortedInsertionIndexInTheFolderList(oAccount, firstAIMAPInsertIndex, imapFolder.name), New FolderNameInfo(imapFolder.name, imapFolder.aliasName, imapFolder.hierarchySeparator, imapFolder.type, imapFolder.accountUID, imapFolder.accountName))
                Me.lstFolders.SelectedIndex = firstAIMAPInsertIndex
            End If
        Next
        'remove deleted IMAP folders
        Dim existingImapFolders As New List(Of FolderNameInfo)
        ' Gathers every listed entry for this account. Each entry whose name still exists in the
        ' cache is then struck off, so only renamed or deleted folders remain.
        For Each folderNI As FolderNameInfo In lstFolders.Items
            If folderNI.AccountUID = oAccount.sAccountUID Then
                existingImapFolders.Add(folderNI)
            End If
        Next
        'now find the FolderNameInfo instance by name and remove it from the list of existing imapFolderNames
        For Each msk As MailFolder In listOfImapFolders
            For Each realFoldersName As FolderNameInfo In existingImapFolders
                If msk.name = realFoldersName.Name Then
                    ' Exit For right after Remove is required: continuing the For Each over the
                    ' list just changed would throw.
                    existingImapFolders.Remove(realFoldersName)
                    Exit For
                End If
            Next

        Next

        'at this point the list of imap folders contains the folder object that were renamed or deleted in the account
        If existingImapFolders.Count > 0 Then
            'remove them from the local list of foldersList
            For Each deletedIMAPFolder As FolderNameInfo In existingImapFolders
                lstFolders.Items.Remove(deletedIMAPFolder)
            Next
        End If

        ' Restores the selection the same way ListLocalEmailFolders does, but clamps to this
        ' account's last folder instead of the last local folder. On first start, the Inbox of the
        ' default account is selected only while this account is the default one.
        If lstFolders.Items.Count > 0 Then
            If bFirstStart Then
                If oMailClient.accounts.DefaultAccount Is oAccount Then
                    If oMailClient.folders.Inbox(oMailClient.accounts.DefaultAccount) IsNot Nothing Then
                        bFirstStart = False
                        SelectFolderFromList(oMailClient.folders.Inbox(oMailClient.accounts.DefaultAccount))
                    End If
                End If
            ElseIf lastSelectedFolderName IsNot Nothing Then
                If lstFolders.Items.IndexOf(lastSelectedFolderName) > -1 Then
                    SelectFolderFromList(lastSelectedFolderName)
                ElseIf iLastSelectedFolderIndex > -1 Then
                    If ReturnLastFolderIndexBelongingToAnAccount(lastSelectedFolderName.AccountUID) > -1 Then
                        If ReturnLastFolderIndexBelongingToAnAccount(lastSelectedFolderName.AccountUID) >= iLastSelectedFolderIndex Then
                            lstFolders.SelectedIndex = iLastSelectedFolderIndex
                        Else
                            lstFolders.SelectedIndex = ReturnLastFolderIndexBelongingToAnAccount(lastSelectedFolderName.AccountUID)
                        End If
                    End If
                Else
                    If oMailClient.folders.Inbox(oMailClient.accounts.DefaultAccount) IsNot Nothing Then
                        SelectFolderFromList(oMailClient.folders.Inbox(oMailClient.accounts.DefaultAccount))
                    End If
                End If
            End If
            ' If every path above left nothing selected, the first entry is selected, so a
            ' non-empty list always ends with a selection.
            If lstFolders.SelectedIndex = -1 Then
                lstFolders.SelectedIndex = 0
            End If
        End If
        Me.crtFocusedContext = storedFocusedContext
    End Sub

    ''' <summary>
    ''' Removes every IMAP entry of the given account from the list, collecting the matches first to
    ''' avoid changing Items while it is enumerated.
    ''' </summary>
    Private Sub RemoveImapFoldersFromList(ByVal oAccount As Email.Tools.Account)

        Dim toBeRemoved As New List(Of FolderNameInfo)
        For Each fni As FolderNameInfo In lstFolders.Items
            If fni.Type = FolderType.IMAP_FOLDER AndAlso oAccount.sAccountUID = fni.AccountUID Then

                toBeRemoved.Add(fni)
            End If
        Next

        For Each fni As FolderNameInfo In toBeRemoved
            lstFolders.Items.Remove(fni)
        Next

    End Sub

    ''' <summary>
    ''' Refreshes each active IMAP account's block in order, then drops IMAP entries whose account
    ''' UID no longer resolves to any account.
    ''' </summary>
    Private Sub UpdateListOfImapEmailFolders()
        'List only active IMAPAccounts
        For Each oAccount As Account In oMailClient.accounts.ActiveIMAPAccounts()
            UpdateListOfIMAPFoldersForAccount(oAccount)
        Next
        'Remove folders from deleted or deactivated Accounts
        Dim folderNamesToBeRemoved As New List(Of FolderNameInfo)
        For Each folderNI As FolderNameInfo In lstFolders.Items
            If folderNI.Type = FolderType.IMAP_FOLDER Then
                If oMailClient.accounts.ReturnAccountBasedOnAccountUID(folderNI.AccountUID) Is Nothing Then
                    folderNamesToBeRemoved.Add(folderNI)
                End If
            End If
        Next

        'delete folders of deleted accounts
        For Each folderNI As FolderNameInfo In folderNamesToBeRemoved
            lstFolders.Items.Remove(folderNI)
        Next
    End Sub

    ''' <summary>
    ''' Closes all opened emails, preserving the newly ones
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CloseAllEmails() As Boolean
        If openEmailsList.Count = 0 Then
            Return True
        End If
        Dim isCloseSuccessfull As Boolean = True
        Dim arrToBeClosed As New List(Of OpenEmailInfo)
        arrToBeClosed.AddRange(openEmailsList)
        Dim isAtLeastOneNewMessageOpened As Boolean = False
        ' Iterates a copy of the list. Each closed email leaves the list; new emails are left open
        ' and stay in it.
        For Each openEmailData As OpenEmailInfo In arrToBeClosed
            If openEmailData.isNewEmail = False Then
                CloseMessage(openEmailData, True)
                openEmailsList.Remove(openEmailData)
            Else
                isAtLeastOneNewMessageOpened = True
            End If
        Next
        ' With no drafts present every entry has already been removed, so Clear only guarantees an
        ' empty list.
        If Not isAtLeastOneNewMessageOpened Then
            openEmailsList.Clear()
        End If

        Return Not isAtLeastOneNewMessageOpened
    End Function

    ''' <summary>
    ''' Closes the open emails that the given folder holds, but only those that are marked or are
    ''' the folder's current message. A copy of the list is iterated so entries can be removed while
    ''' looping.
    ''' </summary>
    Private Sub CloseMarkedOrCurrentEmailsFromFolder(ByVal oFolder As MailFolder)
        If openEmailsList.Count = 0 Then
            'no messages open
            Return
        End If
        If oFolder Is Nothing Then
            Return
        End If
        Dim openEmailListCopy As New List(Of OpenEmailInfo)
        openEmailListCopy.AddRange(openEmailsList)
        For Each openedEmailObj As OpenEmailInfo In openEmailListCopy
            If openedEmailObj.Editor_OpenMailParams IsNot Nothing AndAlso openedEmailObj.openEmailMessage IsNot Nothing Then
                ' The open email is found in the folder by its messageID. Emails from other
                ' folders return Nothing and are skipped.
                Dim msg As MailMessage = oFolder.ReturnMessageByUID(openedEmailObj.openEmailMessage.messageID, 0)
                'close message only if it is marked or current
                If msg IsNot Nothing AndAlso (msg.marked Or (oFolder.CurrentMailMessage Is msg)) Then
                    ' Only emails that CloseMessage actually closed leave the list. A draft with
                    ' unsaved changes returns False and stays open.
                    If CloseMessage(openedEmailObj) Then
                        openEmailsList.Remove(openedEmailObj)
                    End If
                End If
            End If

        Next

        Return

    End Sub

    ''' <summary>
    ''' Closes message and would remove it from the opened list if returned value is TRUE
    ''' </summary>
    ''' <param name="openEmailData"></param>
    ''' <param name="ignoreChanges"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CloseMessage(ByVal openEmailData As OpenEmailInfo, Optional ByVal ignoreChanges As Boolean = False) As Boolean
        If openEmailData Is Nothing Then
            Return False
        End If
        'first make sure that the attachment form is not interfering with the close process of the email form
        If formAttachments.oOpenEmail IsNot Nothing AndAlso openEmailData Is formAttachments.oOpenEmail Then
            formAttachments.HideMe()
        End If
        If openEmailData.isNewEmail Then
            'new EmailForm visibility handling
            If formNewEmail.openEmailData IsNot Nothing AndAlso openEmailData Is formNewEmail.openEmailData Then
                formNewEmail.HideMe()
            End If

            'as a new email is created the email, there might be changes on the Subject of the message
            If Not ignoreChanges Then
                ' With the storage media available, saving is offered. Without it, the user is
                ' asked whether to close without saving, defaulting to No. currentlyEditedEmail
                ' records which draft the callback should act on.
                If CheckIfEmailMessageDataHasChanged(openEmailData) Then
                    'Close Email closes without saving if the message was not changed
                    If oStorageMediaHandling.CheckCard() = clsStorageMediaHandling.StorageMediaState.AVAILABLE Then
                        'save the data and continue closing operation
                        AskForSaveOnClosingMessage(openEmailData)
                        Return False
                    Else

                        Dim msgNotAvailable As String = localization.msg_TheStorageMediaIsNotAvailable & " " & localization.msg_DoYouWantToCloseTheMessageWithoutSavingIt
                        currentlyEditedEmail = openEmailData
                        MsgBox.Show(msgNotAvailable, msgNotAvailable, MsgBox.enButtons.YESNO, MsgBox.enDefaultBt.Bt2, New MsgBox.MsgBoxDone(AddressOf IgnoreChangesOnCloseMessageDialogResult))
                        Return False
                    End If
                End If
            End If
        Else
            'view email visibility handling
            If formViewEmail.openEmailData IsNot Nothing AndAlso openEmailData Is formViewEmail.openEmailData Then
                formViewEmail.HideMe()
            End If
        End If

        'this has to be done regardless of the folder type, local or imap if the form might be overwritten in some way
        If openEmailData.Editor_OpenMailParams IsNot Nothing Then
            'first close eml in pptr  
            Pronto.Editor.API.CloseFile(openEmailData.Editor_OpenMailParams)
        End If

        ' Each temporary file is deleted in its own Try block, so a failure on one still lets the
        ' others be attempted. The three files are the .tmp and plain eml copies and the
        ' attachment list .xml that ForwardMessage writes.
        Dim tmpDirectory As String = EmailClientAppSettings.Instance.RootDirectoryPath & "Temporary\"
        Try
            If File.Exists(tmpDirectory & openEmailData.openEmailMessage.emlFileName & ".tmp") Then
                File.Delete(tmpDirectory & openEmailData.openEmailMessage.emlFileName & ".tmp")
            End If
        Catch ex As Exception

        End Try

        Try
            If File.Exists(tmpDirectory & ConvertStringToValidFileName(openEmailData.openEmailMessage.messageID) & ".xml") Then
                File.Delete(tmpDirectory & ConvertStringToValidFileName(openEmailData.openEmailMessage.messageID) & ".xml")
            End If
        Catch ex As Exception

        End Try

        Try
            If File.Exists(tmpDirectory & openEmailData.openEmailMessage.emlFileName) Then
                File.Delete(tmpDirectory & openEmailData.openEmailMessage.emlFileName)
            End If
        Catch ex As Exception

        End Try

        If openEmailData.openEmailMessage IsNot Nothing Then
            ' Clearing the body drops the loaded text once the email is closed.
            openEmailData.openEmailMessage.MessageBody = ""
        End If

        Return True
    End Function

    ''' <summary>
    ''' Closes the opened emails that reference to File with thisMessageFileName passed as parameter
    ''' </summary>
    ''' <param name="sMessageFileName"></param>
    ''' <remarks>used when LocalFolders are SELECTED for close emails from the current folder so they dont interfere
    ''' with possible CUT/PASTE over to a IMAP FOLDER, and the opened emails are orphan until closed by closing the EMail folder
    ''' </remarks>
    Private Sub CloseMessageByFileName(ByVal sMessageFileName As String)
        If openEmailsList.Count = 0 Then
            'no messages open
            Return
        End If
        For Each openEmailObj As OpenEmailInfo In openEmailsList
            If sMessageFileName = openEmailObj.openEmailMessage.emlFileName Then
                If CloseMessage(openEmailObj) Then
                    openEmailsList.Remove(openEmailObj)
                End If
                Return
            End If
        Next

    End Sub

#End Region


    ''' <summary>
    ''' Handles the confirmation dialog for deleting messages of the selected folder. Any answer but
    ''' Yes, a folder without local messages, or an account without a Trash folder ends it without
    ''' action.
    ''' </summary>
    Private Sub DeleteMessagesDialogResult(ByVal dlgRes As System.Windows.Forms.DialogResult)
        If dlgRes <> Windows.Forms.DialogResult.Yes Then
            Return
        End If
        Dim currentFolder As MailFolder = SelectedMailFolder()
        If currentFolder Is Nothing OrElse currentFolder.LocalMessagesCount <= 0 Then
            Return
        End If
        Dim oTrashFolder As MailFolder = oMailClient.folders.Trash(oMailClient.accounts.ReturnAccountBasedOnAccountUID(currentFolder.accountUID))
        If oTrashFolder Is Nothing Then
            Return
        End If
        ' Local folders beep while the operation runs. The matching StopBeeping uses the same
        ' check, so both calls are always paired.
        If currentFolder.type = FolderType.LOCAL_FOLDER Then
            StartBeeping()
        End If
        ' Inside Trash, or when bDeleteCompletely is set, messages are deleted permanently and the
        ' one-shot flag is reset. Otherwise they are moved to the account's Trash.
        If currentFolder Is oTrashFolder Or bDeleteCompletely Then
            currentFolder.DeleteMailMessages(oMailClient)
            bDeleteCompletely = False
        Else
            currentFolder.MoveMailMessages(oTrashFolder, oMailClient)
        End If
        If currentFolder.type = FolderType.LOCAL_FOLDER Then
            StopBeeping()
        End If
        ' The info line is redrawn so it reflects the folder's new current message.
        DisplayCurrentMessageInfo()
    End Sub

    ''' <summary>
    ''' Handles the confirmation for deleting only the current message. Trash is needed only when
    ''' the message is to be moved, so a permanent delete still works for an account without Trash.
    ''' </summary>
    Private Sub DeleteCurrentMessageDialogResult(ByVal dlgRes As System.Windows.Forms.DialogResult)
        If dlgRes <> Windows.Forms.DialogResult.Yes Then
            Return
        End If
        Dim currentFolder As MailFolder = SelectedMailFolder()
        If currentFolder Is Nothing OrElse (currentFolder.CurrentMailMessage Is Nothing) Then
            Return
        End If
        Dim oTrashFolder As MailFolder = oMailClient.folders.Trash(oMailClient.accounts.ReturnAccountBasedOnAccountUID(currentFolder.accountUID))
        If bDeleteCompletely = False AndAlso oTrashFolder Is Nothing Then
            Return
        End If
        If currentFolder.type = FolderType.LOCAL_FOLDER Then
            StartBeeping()
        End If
        ' Trash is recognised by comparing folder names, and that path deletes the message
        ' permanently. bDeleteCompletely is reset after one use.
        If bDeleteCompletely OrElse ((oTrashFolder IsNot Nothing) AndAlso (currentFolder.name = oTrashFolder.name)) Then
            currentFolder.DeleteMailMessage(currentFolder.CurrentMailMessage, oMailClient)
            bDeleteCompletely = False
        Else
            ' Trash is looked up again for the move. It resolves the same way as oTrashFolder,
            ' since both use the folder's account UID.
            currentFolder.MoveMailMessage(currentFolder.CurrentMailMessage, oMailClient.folders.Trash(oMailClient.accounts.ReturnAccountBasedOnAccountUID(currentFolder.accountUID)), oMailClient)
        End If
        If currentFolder.type = FolderType.LOCAL_FOLDER Then
            StopBeeping()
        End If
        DisplayCurrentMessageInfo()
    End Sub

End Class
