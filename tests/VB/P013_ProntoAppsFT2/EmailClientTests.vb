' Drives the e-mail client through its main form and dialogs, reaching controls and fields by name
' through Cal. It checks the results in the client's engine, the saved accounts file, the folders
' on disk and the mail that the FT2MailServers fixture's servers received. Each test starts with
' Ready. Message tests seed mail with Receive or SeedServer and pick a folder and message with
' SelectIn before clicking a menu item, because Open, Delete and Forward act on the current folder
' and message, and Open and Delete also depend on which list has the focus. Account tests open
' Tools > Accounts and edit one account at a time in the settings form held by that dialog. They
' compare its working Accounts with the saved file and the engine.
Imports System.IO
Imports System.Linq
Imports DirectMailClient
Imports DirectMailClient.Email.Tools
Imports ProntoAppsFT2
Imports VBTests.FT2Mail

''' <summary>The e-mail client's jobs from the shell's item "Email Client", against the local mail servers.</summary>
Public Class EmailClientTests
    Implements IClassFixture(Of FT2MailServers)

    ''' <summary>
    ''' The account argument is Nothing, which these tests use for the local folders. A folder that
    ''' does not exist comes back as Nothing, as the rename and delete tests expect.
    ''' </summary>
    Private Shared Function Folder(ByVal name As String) As MailFolder
        Return Ui.Run(Function() Engine().folders.ReturnFolderBasedOnAccountAndFolderName(Nothing, name))
    End Function

    Private Shared Function MessageIn(ByVal f As MailFolder, ByVal subject As String) As MailMessage
        ' Returns the first message with exactly this subject, or Nothing when none has it; the
        ' move and delete tests rely on that Nothing.
        Return Ui.Run(Function() f.allMessages.Find(Function(m) m.subject = subject))
    End Function

    Private Shared Function Shown(ByVal form As Object, ByVal name As String) As String
        ' Reads the Text of any named control member, used for text boxes and for the main form's
        ' message line alike.
        Return Ui.Run(Function() DirectCast(Cal.Member(form, name), Control).Text)
    End Function

    ''' <summary>Receives the messages seeded for the POP account into the Inbox.</summary>
    Private Shared Sub Receive(ByVal ParamArray messages() As String)
        ' Seeds the POP mailbox, then receives. The expected outcome names the count; for example,
        ' two messages give "Operation completed. 2 messages". The failure text comes from a
        ' second Forget call.
        SeedServer("ft2pop", messages)
        Activate()
        Forget()
        Press(EmailForm(), "miReceive")
        Assert.True(Outcome("Operation completed. " & messages.Length & " messages"), "received " & Forget())
    End Sub

    ''' <summary>A message to the POP account with a text part and this text file attached.</summary>
    Private Shared Function WithFile(ByVal id As String, ByVal subject As String, ByVal fileName As String, ByVal content As String) As String
        ' Builds a raw message with LF line ends: a multipart/mixed body with boundary b, a plain
        ' text part, and a text/plain part marked as an attachment whose content is given
        ' verbatim. The closing --b-- ends the body, and the Message-ID comes from id so each
        ' seeded message is distinct.
        Return "From: ann@test.local" & vbLf & "To: ft2pop@test.local" & vbLf & "Subject: " & subject & vbLf & "Date: Tue, 1 Dec 2020 09:00:00 +0000" & vbLf & _
               "Message-ID: <" & id & "@test.local>" & vbLf & "MIME-Version: 1.0" & vbLf & "Content-Type: multipart/mixed; boundary=""b""" & vbLf & vbLf & _
               "--b" & vbLf & "Content-Type: text/plain" & vbLf & vbLf & "See the file." & vbLf & "--b" & vbLf & "Content-Type: text/plain; name=""" & fileName & """" & vbLf & _
               "Content-Disposition: attachment; filename=""" & fileName & """" & vbLf & vbLf & content & vbLf & "--b--" & vbLf
    End Function

    ''' <summary>Shows the local folder with this message current; the message line has the focus.</summary>
    Private Shared Sub SelectIn(ByVal f As MailFolder, ByVal m As MailMessage)
        Activate()
        Ui.Run(Sub()
                   Dim folders As ListBox = DirectCast(Cal.Member(EmailForm(), "lstFolders"), ListBox)
                   ' IMAP folders are listed as alias and account (for example "INBOX - Imap"),
                   ' local ones by alias only. FindStringExact gives -1 when the text is absent,
                   ' which clears the selection.
                   folders.SelectedIndex = folders.FindStringExact(If(f.type = DirectMailClient.util.FolderType.IMAP_FOLDER, f.aliasName & " - " & f.accountName, f.aliasName))
                   ' m may be Nothing; callers pass Nothing to show the folder without a current
                   ' message.
                   f.CurrentMailMessage = m
               End Sub)
        FocusOn("txtEmailMessages")
    End Sub

    ''' <summary>Opens the message as the user does (File > Open on its line).</summary>
    Private Shared Sub OpenMessage(ByVal f As MailFolder, ByVal m As MailMessage)
        SelectIn(f, m)
        Ui.Run(Sub() Cal.Click(EmailForm(), "miOpen"))
        Dim view As frmEmail = DirectCast(Dialog("formViewEmail"), frmEmail)
        ' Waits up to 30000 ms until the view is visible and holds this very message instance, not
        ' just one with the same subject.
        Assert.True(Ui.WaitFor(Function() view.Visible AndAlso view.openEmailData.openEmailMessage Is m, 30000), "message form " & Forget())
    End Sub

    ''' <summary>Tools > Accounts.</summary>
    Private Shared Function AccountsDialog() As Form
        Activate()
        Ui.Run(Sub() Cal.Click(EmailForm(), "miAccounts"))
        ' The accounts dialog is a named member of the main form and is only waited on here until
        ' it shows.
        Dim f As Form = Dialog("formAccounts")
        Assert.True(Ui.WaitFor(Function() f.Visible), "accounts form")
        Return f
    End Function

    Private Shared Sub SelectAccount(ByVal f As Form, ByVal name As String)
        Ui.Run(Sub()
                   Dim list As ListBox = DirectCast(Cal.Member(f, "lstAccounts"), ListBox)
                   For i As Integer = 0 To list.Items.Count - 1
                       ' Every item is checked and non-Account items are skipped. With no match
                       ' the selection stays as it was; with duplicate names the last match wins.
                       If TypeOf list.Items(i) Is Account AndAlso DirectCast(list.Items(i), Account).sAccountName = name Then list.SelectedIndex = i
                   Next
               End Sub)
    End Sub

    ''' <summary>Opens the account's settings from the accounts dialog, as its Edit button does.</summary>
    Private Shared Sub EditAccount(ByVal f As Form, ByVal name As String)
        SelectAccount(f, name)
        Ui.Run(Sub() Cal.Click(f, "btnEdit"))
    End Sub

    Private Shared Function SavedAccount(ByVal address As String) As Account
        ' Reads the accounts file from disk on each call, so assertions on it see what was saved,
        ' not the engine's in-memory accounts.
        Return Settings.FromFile(Pronto.Strings.Pathes.User & "\EmailAccountsDataAndSettings.xml").Accounts.ReturnAccountBasedOnEmailAddress(address)
    End Function

    ''' <summary>File > New > Email... in a local folder: the header form, the To and Subject typed, the sender picked.</summary>
    Private Shared Function Compose(ByVal toField As String, ByVal subject As String) As Form
        Activate()
        ' The Inbox is picked first so that the new message starts from a local folder.
        Ui.Run(Sub() Cal.Click(EmailForm(), "miInbox"))
        Ui.Run(Sub() Cal.Click(EmailForm(), "miNewEmail"))
        Dim f As Form = Dialog("formNewEmail")
        Assert.True(Ui.WaitFor(Function() f.Visible), "new message form")
        TypeInto(f, "txtTo", toField)
        TypeInto(f, "txtSubject", subject)
        Ui.Run(Sub()
                   Dim from As ListBox = DirectCast(Cal.Member(f, "lstFrom"), ListBox)
                   from.Focus()
                   ' FindString matches a prefix, so the first sender beginning with "Pop" is
                   ' chosen. Focus goes to the list before the index is set.
                   from.SelectedIndex = from.FindString("Pop")
               End Sub)
        Return f
    End Function

    <Fact>
    Public Sub AccountsAddAPopAndAnImapAccountWithItsFolders()
        Ready()
        Dim imap As Account = Ui.Run(Function() Engine().accounts.ReturnAccountBasedOnEmailAddress("ft2imap@test.local"))
        ' Sent is waited for because the IMAP folder roles may not be filled yet. Once it is set,
        ' Drafts and Trash are read without waiting.
        Assert.True(Ui.WaitFor(Function() imap.oIMAPSettings.sUserSelectedSentFolder = "Sent"))
        Assert.Equal("Drafts", imap.oIMAPSettings.sUserSelectedDraftsFolder)
        Assert.Equal("Trash", imap.oIMAPSettings.sUserSelectedTrashFolder)
        Assert.Equal("Sent", SavedAccount("ft2imap@test.local").oIMAPSettings.sUserSelectedSentFolder)
        Assert.Equal("127.0.0.1", SavedAccount("ft2pop@test.local").oPOPSettings.sPOPAddr)
    End Sub

    <Fact>
    Public Sub AccountsEditOne()
        Ready()
        Dim f As Form = AccountsDialog()
        EditAccount(f, "Pop")
        ' The settings form is a member of the accounts dialog, fetched once here and used by
        ' Edit.
        Dim s As Form = Ui.Run(Function() DirectCast(Cal.Member(f, "formAccountSettings"), Form))
        Ui.Run(Sub() Cal.SetText(s, "txtYourName", "Ann Pop"))
        Forget()
        Press(s, "btnOK")
        Assert.True(Ui.WaitFor(Function() Not s.Visible), Forget())
        Press(f, "btnOK")
        ' Only after both OKs does the saved file carry the new name, which is waited for; the
        ' engine must then hold it as well.
        Assert.True(Ui.WaitFor(Function() SavedAccount("ft2pop@test.local").sYourName = "Ann Pop"))
        Assert.Equal("Ann Pop", Ui.Run(Function() Engine().accounts.ReturnAccountBasedOnEmailAddress("ft2pop@test.local").sYourName))
    End Sub

    <Fact>
    Public Sub AccountsAnInactiveImapAccountShownAfterAnActivePopAccountStaysInactive()
        Ready()
        Dim f As Form = AccountsDialog()
        Dim s As Form = Ui.Run(Function() DirectCast(Cal.Member(f, "formAccountSettings"), Form))
        ' an IMAP account left out when receiving
        Press(f, "btnAdd")
        ' The box is unticked before the details are entered, so the new IMAP account is kept as
        ' not included when receiving.
        Ui.Run(Sub() Cal.Check(s, "chkIncludeThisAccountWhenReceivingMessages", False))
        EnterAccount("Idle", "ft2idle", True)
        Assert.True(Ui.WaitFor(Function() Not s.Visible), Forget())
        ' The flag is read from the dialog's own oMailAccounts, the working copy that OK or Cancel
        ' later settles.
        Dim idle As Account = Ui.Run(Function() DirectCast(Cal.Member(f, "oMailAccounts"), Accounts).ReturnAccountBasedOnEmailAddress("ft2idle@test.local"))
        Assert.False(idle.oIMAPSettings.bActive)
        ' the active Pop account is looked at first, then the idle one
        EditAccount(f, "Pop")
        ' Editing Pop and then Idle checks that the include box is reloaded for each account and
        ' not carried over from the one shown before.
        Assert.True(Ui.Run(Function() DirectCast(Cal.Member(s, "chkIncludeThisAccountWhenReceivingMessages"), CheckBox).Checked))
        Ui.Run(Sub() Cal.Click(s, "btnCancel"))
        EditAccount(f, "Idle")
        Assert.False(Ui.Run(Function() DirectCast(Cal.Member(s, "chkIncludeThisAccountWhenReceivingMessages"), CheckBox).Checked))
        Ui.Run(Sub() Cal.Click(s, "btnCancel"))
        ' Viewing the account and cancelling must not switch the flag back on.
        Assert.False(idle.oIMAPSettings.bActive)
        Press(f, "btnCancel")
        Assert.True(Ui.WaitFor(Function() Not f.Visible))
    End Sub

    <Fact>
    Public Sub AccountsSwitchingTheProtocolThenCancelLeavesTheActiveFlags()
        Ready()
        Dim f As Form = AccountsDialog()
        Dim s As Form = Ui.Run(Function() DirectCast(Cal.Member(f, "formAccountSettings"), Form))
        ' each account, active when receiving, switched by hand to the other protocol and back, then Cancel
        For Each account As String() In New String()() {New String() {"Imap", "chkUsePOP", "chkUseImap"}, New String() {"Pop", "chkUseImap", "chkUsePOP"}}
            EditAccount(f, account(0))
            Assert.True(Ui.Run(Function() DirectCast(Cal.Member(s, "chkIncludeThisAccountWhenReceivingMessages"), CheckBox).Checked))
            Ui.Run(Sub()
                       ' Each account's other protocol is ticked, then its own again, then Cancel
                       ' is clicked. The loop below checks that the other protocol's active flag
                       ' is still False in the working accounts.
                       Cal.Check(s, account(1), True)
                       Cal.Check(s, account(2), True)
                       Cal.Click(s, "btnCancel")
                   End Sub)
        Next
        Dim working As Accounts = Ui.Run(Function() DirectCast(Cal.Member(f, "oMailAccounts"), Accounts))
        Assert.False(working.ReturnAccountBasedOnEmailAddress("ft2imap@test.local").oPOPSettings.bActive)
        Assert.False(working.ReturnAccountBasedOnEmailAddress("ft2pop@test.local").oIMAPSettings.bActive)
        Press(f, "btnCancel")
        Assert.True(Ui.WaitFor(Function() Not f.Visible))
    End Sub

    <Fact>
    Public Sub AccountsAddAndDeleteOne()
        Ready()
        Dim f As Form = AccountsDialog()
        Press(f, "btnAdd")
        EnterAccount("Spare", "ft2spare", False)
        Press(f, "btnOK")
        ' The new account must reach the saved file once OK is pressed.
        Assert.True(Ui.WaitFor(Function() SavedAccount("ft2spare@test.local") IsNot Nothing))
        f = AccountsDialog()
        ' Imap, not the default, is edited first: deleting Spare leaves Pop the default
        EditAccount(f, "Imap")
        Dim s As Form = Ui.Run(Function() DirectCast(Cal.Member(f, "formAccountSettings"), Form))
        Press(s, "btnOK")
        Assert.True(Ui.WaitFor(Function() Not s.Visible), Forget())
        SelectAccount(f, "Spare")
        Press(f, "btnDelete")
        Ui.Answer("Yes")
        ' List items' text begins with the account name, so the deleted account is gone once no
        ' item starts with Spare.
        Assert.True(Ui.WaitFor(Function() Not DirectCast(Cal.Member(f, "lstAccounts"), ListBox).Items.Cast(Of Object)().Any(Function(o) o.ToString().StartsWith("Spare"))))
        Assert.Equal("Pop", Ui.Run(Function() DirectCast(Cal.Member(f, "oMailAccounts"), Accounts).DefaultAccount.sAccountName))
        Press(f, "btnOK")
        Assert.True(Ui.WaitFor(Function() SavedAccount("ft2spare@test.local") Is Nothing))
        ' After OK, the saved file marks Pop as the default and the engine no longer knows the
        ' deleted address.
        Assert.True(SavedAccount("ft2pop@test.local").bDefaultAccount)
        Assert.Null(Ui.Run(Function() Engine().accounts.ReturnAccountBasedOnEmailAddress("ft2spare@test.local")))
    End Sub

    <Fact>
    Public Sub AccountsAnEmptyAddressIsRefused()
        Ready()
        Dim f As Form = AccountsDialog()
        Press(f, "btnAdd")
        Forget()
        ' An empty address is entered, which the settings form refuses with a spoken message box.
        EnterAccount("Nobody", "ft2none", False, "")
        Assert.True(Heard("The e-mail address is not valid."))
        Ui.Answer("OK")
        Dim s As Form = Ui.Run(Function() DirectCast(Cal.Member(f, "formAccountSettings"), Form))
        ' After the message is answered, the settings form stays open for correction.
        Assert.True(Ui.Run(Function() s.Visible))
        Ui.Run(Sub() Cal.Click(s, "btnCancel"))
        Press(f, "btnCancel")
        ' The refused account is not added; the engine still holds its two accounts.
        Assert.Equal(2, Ui.Run(Function() Engine().accounts.Items.Count))
    End Sub

    <Fact>
    Public Sub AccountsShowTheStoredSmtpPortAndImapSslAndCancelWithoutADefault()
        Ready()
        Dim f As Form = AccountsDialog()
        Dim s As Form = Ui.Run(Function() DirectCast(Cal.Member(f, "formAccountSettings"), Form))
        ' Pop sends with SSL on port 587; each account then shows its own stored SMTP port
        EditAccount(f, "Pop")
        Ui.Run(Sub()
                   Cal.Check(s, "chkSMTPuseSSL", True)
                   Cal.SetText(s, "txtSMTPPort", "587")
               End Sub)
        Press(s, "btnOK")
        Assert.True(Ui.WaitFor(Function() Not s.Visible), Forget())
        For Each account As String() In New String()() {New String() {"Imap", "10625"}, New String() {"Pop", "587"}}
            EditAccount(f, account(0))
            ' Imap shows its own stored port 10625 while Pop shows the 587 just saved, so the port
            ' is reloaded for each account.
            Assert.Equal(account(1), Shown(s, "txtSMTPPort"))
            Ui.Run(Sub() Cal.Click(s, "btnCancel"))
        Next
        ' Imap (port 10643, no SSL) shown after its SSL box was checked and cancelled keeps SSL off on OK
        EditAccount(f, "Imap")
        Ui.Run(Sub() Cal.Check(s, "chkUseSSL", True))
        Ui.Run(Sub() Cal.Click(s, "btnCancel"))
        EditAccount(f, "Imap")
        Assert.Equal("10643", Shown(s, "txtIMAPPort"))
        Press(s, "btnOK")
        Assert.True(Ui.WaitFor(Function() Not s.Visible), Forget())
        ' The cancelled SSL tick must not reach the next edit: after OK, the working IMAP settings
        ' still have bUseSSL False.
        Assert.False(Ui.Run(Function() DirectCast(Cal.Member(f, "oMailAccounts"), Accounts).ReturnAccountBasedOnEmailAddress("ft2imap@test.local").oIMAPSettings.bUseSSL))
        Press(f, "btnCancel")
        Assert.True(Ui.WaitFor(Function() Not f.Visible))
        ' accounts of a settings file with no default: one is made the default, then Cancel
        Ui.Run(Sub()
                   ' A fresh accounts form over two accounts with no default has one set as
                   ' default and is then cancelled. There is no assertion, so the test passes if
                   ' this runs without an exception; Using disposes the form.
                   Dim two As New Accounts
                   two.Items.Add(New Account("One"))
                   two.Items.Add(New Account("Two"))
                   Using fresh As New frmAccounts(DirectCast(Cal.Member(EmailForm(), "localization"), clsEmailClientStrings))
                       fresh.InitAccountsForm(two)
                       fresh.Show()
                       Cal.Click(fresh, "btnSetAsDefault")
                       Cal.Click(fresh, "btnCancel")
                   End Using
               End Sub)
    End Sub

    <Fact>
    Public Sub ImapFolderRolesStayWhenAClashIsCancelled()
        Ready()
        Dim f As Form = AccountsDialog()
        Dim s As Form = Ui.Run(Function() DirectCast(Cal.Member(f, "formAccountSettings"), Form))
        EditAccount(f, "Imap")
        Press(s, "btnAdvancedSettings")
        Dim adv As Form = Dialog("formAdvIMAPSettings")
        Assert.True(Ui.WaitFor(Function() adv.Visible), "IMAP folders form")
        Ui.Run(Sub()
                   Dim sent As ListBox = DirectCast(Cal.Member(adv, "lstFoldersForSent"), ListBox)
                   ' Choosing Drafts as the Sent folder clashes with the existing Drafts role. The
                   ' OK answers the message box that reports it, and the advanced dialog is then
                   ' cancelled.
                   sent.SelectedIndex = sent.FindStringExact("Drafts")
               End Sub)
        Press(adv, "btnOK")
        Ui.Answer("OK")
        Press(adv, "btnCancel")
        Assert.True(Ui.WaitFor(Function() Not adv.Visible))
        ' The engine's account object is kept so the wait below can tell when the engine has taken
        ' the saved accounts.
        Dim before As Account = Ui.Run(Function() Engine().accounts.ReturnAccountBasedOnEmailAddress("ft2imap@test.local"))
        Press(s, "btnOK")
        Assert.True(Ui.WaitFor(Function() Not s.Visible), Forget())
        Press(f, "btnOK")
        ' After OK, the engine holds a new account object, so the wait ends only once that has
        ' happened. The four roles must be the original ones.
        Assert.True(Ui.WaitFor(Function() Engine().accounts.ReturnAccountBasedOnEmailAddress("ft2imap@test.local") IsNot before))
        Dim imap As IMAPSettings = Ui.Run(Function() Engine().accounts.ReturnAccountBasedOnEmailAddress("ft2imap@test.local").oIMAPSettings)
        Assert.Equal({"INBOX", "Drafts", "Sent", "Trash"}, {imap.sUserSelectedInboxFolder, imap.sUserSelectedDraftsFolder, imap.sUserSelectedSentFolder, imap.sUserSelectedTrashFolder})
    End Sub

    <Fact>
    Public Sub ReceiveFillsTheMessageList()
        Ready()
        Receive(MailEngine.Mail("rec1", "Receive one", 3), MailEngine.Mail("rec2", "Receive two", 4))
        SelectIn(Folder("Inbox"), Nothing)
        Ui.Run(Sub() Cal.Click(EmailForm(), "miFirstEmail"))
        ' The first message shown is the one seeded second; its line starts with u, the sender and
        ' the subject.
        Assert.StartsWith("u ann@test.local Receive two", Shown(EmailForm(), "txtEmailMessages"))
        Ui.Run(Sub() Cal.Click(EmailForm(), "miNextEmail"))
        Assert.StartsWith("u ann@test.local Receive one", Shown(EmailForm(), "txtEmailMessages"))
    End Sub

    <Fact>
    Public Sub OpenAMessageAndReadItsText()
        Ready()
        Receive(MailEngine.Mail("read1", "Read me", 1))
        OpenMessage(Folder("Inbox"), MessageIn(Folder("Inbox"), "Read me"))
        Assert.Equal("ann@test.local", Shown(Dialog("formViewEmail"), "txtFrom"))
        Assert.Contains("Text of Read me", EditorText())
        ' Opening the message marks it read.
        Assert.True(MessageIn(Folder("Inbox"), "Read me").read)
        Press(Dialog("formViewEmail"), "btnClose")
        ' After closing, the editor text is either Nothing or no longer holds the message text.
        Assert.True(Ui.WaitFor(Function() EditorText() Is Nothing OrElse Not EditorText().Contains("Text of Read me")))
    End Sub

    <Fact>
    Public Sub AnImapFolderListsItsMessagesAndOneOpens()
        Ready()
        SeedServer("ft2imap", MailEngine.Mail("imap1", "Imap hello", 2))
        Dim inbox As MailFolder = Ui.Run(Function() Engine().folders.Inbox(Engine().accounts.ReturnAccountBasedOnEmailAddress("ft2imap@test.local")))
        SelectIn(inbox, Nothing)
        ' Open is clicked with the folder list focused, and the server's message is then waited
        ' for, up to 30000 ms.
        FocusOn("lstFolders")
        Ui.Run(Sub() Cal.Click(EmailForm(), "miOpen"))
        Assert.True(Ui.WaitFor(Function() MessageIn(inbox, "Imap hello") IsNot Nothing, 30000), Forget())
        OpenMessage(inbox, MessageIn(inbox, "Imap hello"))
        Assert.Contains("Text of Imap hello", EditorText())
    End Sub

    <Fact>
    Public Sub ListTheAttachmentsOfAMessageAndSaveOne()
        Ready()
        Receive(WithFile("att1", "With a file", "ft2-list.txt", "Milk, bread"))
        OpenMessage(Folder("Inbox"), MessageIn(Folder("Inbox"), "With a file"))
        Dim view As Form = Dialog("formViewEmail")
        ' The opened message's attachment list starts with the file selected.
        Assert.Equal("ft2-list.txt", Ui.Run(Function() CStr(DirectCast(Cal.Member(view, "lstAttachments"), ListBox).SelectedItem)))
        Dim target As String = Pronto.Strings.Pathes.StorageCard & "\ft2-saved.txt"
        ' A file left over from an earlier run is removed, so the content check reads this save.
        If File.Exists(target) Then File.Delete(target)
        Forget()
        Press(view, "btnSaveAttachment")
        ChooseFile("ft2-saved.txt")
        Assert.True(Heard("File saved."), Forget())
        Ui.Answer("OK")
        Assert.Equal("Milk, bread", File.ReadAllText(target).Trim())
    End Sub

    <Fact>
    Public Sub SaveACopyOfAMessageToAFileAndKeepTheOldFileWhenItFails()
        Ready()
        Receive(MailEngine.Mail("copy1", "Copy me", 1))
        Dim m As MailMessage = MessageIn(Folder("Inbox"), "Copy me")
        OpenMessage(Folder("Inbox"), m)
        ' The message's file is the engine's root directory plus Inbox\ and its .eml name; the
        ' saved copy must have the same text.
        Dim source As String = Ui.Run(Function() Engine().rootDirectory) & "Inbox\" & m.emlFileName
        Forget()
        Ui.Run(Sub() Cal.Click(EmailForm(), "mi_email_Save_A_Copy_To_File"))
        ChooseFile("ft2-copy.eml")
        Assert.True(Heard("File saved."), Forget())
        Ui.Answer("OK")
        ' the save ends once the message box has closed
        Assert.True(Ui.WaitFor(Function() Cal.Member(EmailForm(), "messageToSave") Is Nothing))
        ' The destination path is read from the form's field after the save, so the comparison
        ' uses the file actually written.
        Dim target As String = Ui.Run(Function() CStr(Cal.Member(EmailForm(), "messageDestinationPathAndFileName")))
        Assert.Equal(File.ReadAllText(source), File.ReadAllText(target))
        ' the overwrite is confirmed but the copy fails: the old file stays
        File.Move(source, source & ".away")
        Try
            ' Yes confirms the overwrite and OK closes the failure message; the target must still
            ' hold the first copy.
            Ui.Run(Sub() Cal.Click(EmailForm(), "mi_email_Save_A_Copy_To_File"))
            ChooseFile("ft2-copy.eml")
            Ui.Answer("Yes")
            Ui.Answer("OK")
            Assert.Equal(File.ReadAllText(source & ".away"), File.ReadAllText(target))
        Finally
            ' The source is moved back and the copy deleted even when the check fails.
            File.Move(source & ".away", source)
            File.Delete(target)
        End Try
    End Sub

    <Fact>
    Public Sub ComposeANewMessageWithAnAttachmentAndSendIt()
        Ready()
        ' The attachment is written to the storage card first so that ChooseFile can pick it.
        File.WriteAllText(Pronto.Strings.Pathes.StorageCard & "\ft2-note.txt", "Note for Bob")
        ' a name whose quote and angle bracket are left open is refused; with the bracket closed
        ' (the quote still open) the message goes to that address too
        Dim f As Form = Compose("bob@test.local, ""Carol <carol@test.local", "Hello Bob")
        Forget()
        Press(f, "btnSend")
        Assert.True(Heard("One of the e-mail addresses is not valid."), Forget())
        Press(Dialog("formMyMessageBox"), "btnOK")
        ' The address is typed again with the bracket closed; the sent mail then shows the display
        ' name in quotes.
        TypeInto(f, "txtTo", "bob@test.local, ""Carol <carol@test.local>")
        WriteInEditor("Dear Bob")
        Press(f, "btnAttachments")
        Dim a As Form = Dialog("formAttachments")
        Assert.True(Ui.WaitFor(Function() a.Visible))
        Press(a, "btnAdd")
        ChooseFile("ft2-note.txt")
        ' The add is waited for until the file name appears in the attachment list.
        Assert.True(Ui.WaitFor(Function() DirectCast(Cal.Member(a, "lstAttachments"), ListBox).Items.Contains("ft2-note.txt")))
        Ui.Run(Sub() Cal.Click(a, "btnOK"))
        Forget()
        Press(f, "btnSend")
        Assert.True(Outcome("Operation completed. 1 of 1 messages"), Forget())
        ' Sent returns the mail the server got with this subject line. It must name both
        ' recipients and the attachment, and a copy must also be in Sent Items.
        Dim mail As String = Sent("Subject: Hello Bob")
        Assert.Contains("bob@test.local", mail)
        Assert.Contains("""Carol"" <carol@test.local>", mail)
        Assert.Contains("ft2-note.txt", mail)
        Assert.NotNull(MessageIn(Folder("Sent Items"), "Hello Bob"))
    End Sub

    <Fact>
    Public Sub SendIsRefusedWhenNoAccountIsIncludedForSending()
        Ready()
        ' Only accounts that are active for sending are switched off and later back on, so
        ' accounts that were inactive stay inactive.
        Dim senders As List(Of Account) = Ui.Run(Function() Engine().accounts.Items.Where(Function(a) a.oSMTPSettings.bActive).ToList())
        Try
            Ui.Run(Sub() senders.ForEach(Sub(a) a.oSMTPSettings.bActive = False))
            Dim f As Form = Compose("bob@test.local", "Nobody sends this")
            Forget()
            Press(f, "btnSend")
            ' With no account sending, the send is refused with this message. Closing the mail and
            ' answering No must leave nothing sent.
            Assert.True(Heard("No accounts defined."), Forget())
            Press(Dialog("formMyMessageBox"), "btnOK")
            Press(EmailForm(), "mi_email_CloseEmail")
            Ui.Answer("No")
            Assert.Null(Sent("Subject: Nobody sends this"))
        Finally
            Ui.Run(Sub() senders.ForEach(Sub(a) a.oSMTPSettings.bActive = True))
        End Try
    End Sub

    <Fact>
    Public Sub ReplyAndForwardAMessage()
        Ready()
        Receive(MailEngine.Mail("rep1", "Answer me", 1))
        OpenMessage(Folder("Inbox"), MessageIn(Folder("Inbox"), "Answer me"))
        Ui.Run(Sub() Cal.Click(EmailForm(), "mi_email_Reply"))
        ' The reply's editor text is waited for, with the original text quoted after "> ".
        Assert.True(Ui.WaitFor(Function() EditorText().Contains("> Text of Answer me")), EditorText())
        Forget()
        Press(EmailForm(), "mi_email_Send")
        Assert.True(Outcome("Operation completed. 1 of 1 messages"), Forget())
        Assert.Contains("ann@test.local", Sent("Subject: Re: Answer me"))
        ' Sending the reply marks the original message as replied.
        Assert.True(MessageIn(Folder("Inbox"), "Answer me").replied)

        SelectIn(Folder("Inbox"), MessageIn(Folder("Inbox"), "Answer me"))
        Ui.Run(Sub() Cal.Click(EmailForm(), "miForward"))
        Dim f As Form = Dialog("formNewEmail")
        ' Forward is clicked on the message line without opening the message, and its subject gets
        ' the "Fw: " prefix.
        Assert.True(Ui.WaitFor(Function() f.Visible AndAlso Shown(f, "txtSubject") = "Fw: Answer me", 30000), Forget())
        TypeInto(f, "txtTo", "carol@test.local")
        TypeInto(f, "txtCc", "")
        Forget()
        Press(f, "btnSend")
        Assert.True(Outcome("Operation completed. 1 of 1 messages"), Forget())
        Assert.Contains("carol@test.local", Sent("Subject: Fw: Answer me"))
    End Sub

    <Fact>
    Public Sub ForwardAMessageWithItsAttachment()
        Ready()
        Receive(WithFile("fwd1", "Pass it on", "ft2-fwd.txt", "Eggs, flour"))
        ' Forwarding from the list without opening the message must still carry its attachment.
        SelectIn(Folder("Inbox"), MessageIn(Folder("Inbox"), "Pass it on"))
        Forget()
        Ui.Run(Sub() Cal.Click(EmailForm(), "miForward"))
        Dim f As Form = Dialog("formNewEmail")
        Assert.True(Ui.WaitFor(Function() f.Visible AndAlso Shown(f, "txtSubject") = "Fw: Pass it on", 30000), Forget())
        TypeInto(f, "txtTo", "carol@test.local")
        TypeInto(f, "txtCc", "")
        Press(f, "btnSend")
        Assert.True(Outcome("Operation completed. 1 of 1 messages"), Forget())
        Dim mail As String = Sent("Subject: Fw: Pass it on")
        Assert.Contains("ft2-fwd.txt", mail)
        ' The attachment content is compared with its base64 form, computed here from the ASCII
        ' bytes.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("Eggs, flour")), mail)
    End Sub

    <Fact>
    Public Sub SaveANewMessageAsDraft()
        Ready()
        Dim f As Form = Compose("dave@test.local", "Draft for Dave")
        ' Closing the unsent message and answering Yes saves it in the Drafts folder and as an
        ' .eml file under MailRoot.
        Press(EmailForm(), "mi_email_CloseEmail")
        Ui.Answer("Yes")
        Assert.True(Ui.WaitFor(Function() MessageIn(Folder("Drafts"), "Draft for Dave") IsNot Nothing, 30000))
        Assert.True(File.Exists(MailRoot & "Drafts\" & MessageIn(Folder("Drafts"), "Draft for Dave").emlFileName))
    End Sub

    <Fact>
    Public Sub FolderListsHoldTheLocalAndTheImapFolders()
        Ready()
        Dim names As String() = Ui.Run(Function() DirectCast(Cal.Member(EmailForm(), "lstFolders"), ListBox).Items.Cast(Of Object)().Select(Function(o) o.ToString()).ToArray())
        ' The five local folders come first in this fixed order; the IMAP folders follow, named
        ' with their account.
        Assert.Equal(New String() {"Inbox", "Drafts", "Outbox", "Sent Items", "Deleted Items"}, names.Take(5).ToArray())
        Assert.Contains("INBOX - Imap", names)
        Assert.Contains("Sent - Imap", names)
    End Sub

    <Fact>
    Public Sub CreateRenameAndDeleteAFolder()
        Ready()
        ' The folder dialog is fetched once and reused for both New Folder and Rename.
        Dim dlg As Form = Dialog("formEmailFolder")
        SelectIn(Folder("Inbox"), Nothing)
        Ui.Run(Sub() Cal.Click(EmailForm(), "miNewFolder"))
        Ui.Run(Sub() Cal.SetText(dlg, "txtFolderName", "FT2 Work"))
        Ui.Run(Sub() Cal.Click(dlg, "btnOK"))
        Assert.NotNull(Folder("FT2 Work"))
        ' The new folder becomes the selected list item, which Rename then acts on.
        Assert.Equal("FT2 Work", Ui.Run(Function() DirectCast(Cal.Member(EmailForm(), "lstFolders"), ListBox).SelectedItem.ToString()))
        Ui.Run(Sub() Cal.Click(EmailForm(), "miFolderRename"))
        Ui.Run(Sub() Cal.SetText(dlg, "txtFolderName", "FT2 Done"))
        Ui.Run(Sub() Cal.Click(dlg, "btnOK"))
        Assert.Null(Folder("FT2 Work"))
        ' On failure, the message lists the mail directories and the engine's local folder names.
        Assert.True(Directory.Exists(MailRoot & "FT2 Done"), "renamed dir " & String.Join(",", Directory.GetDirectories("/Storage Card/Mail")) & Ui.Run(Function() String.Join(",", Engine().folders.localFoldersList.ConvertAll(Function(x) x.name).ToArray())))
        FocusOn("lstFolders")
        ' With the folder list focused, Delete removes the folder and its directory rather than a
        ' message.
        Press(EmailForm(), "miDelete")
        Ui.Answer("Yes")
        Assert.True(Ui.WaitFor(Function() Folder("FT2 Done") Is Nothing), "deleted " & Forget())
        Assert.False(Directory.Exists(MailRoot & "FT2 Done"))
    End Sub

    <Fact>
    Public Sub MoveAMessageToAnotherFolder()
        Ready()
        Receive(MailEngine.Mail("mov1", "Move me", 1))
        SelectIn(Folder("Inbox"), MessageIn(Folder("Inbox"), "Move me"))
        Ui.Run(Sub() Cal.Click(EmailForm(), "miMoveMessage"))
        Dim f As Form = Dialog("formEmailFolders")
        Assert.True(Ui.WaitFor(Function() f.Visible))
        Ui.Run(Sub()
                   Dim list As ListBox = DirectCast(Cal.Member(f, "lstDestinationFolders"), ListBox)
                   list.SelectedIndex = list.FindStringExact("Sent Items")
                   Cal.Click(f, "btnOK")
               End Sub)
        ' The move leaves no copy behind: the message is gone from Inbox and present in Sent
        ' Items.
        Assert.Null(MessageIn(Folder("Inbox"), "Move me"))
        Assert.NotNull(MessageIn(Folder("Sent Items"), "Move me"))
    End Sub

    <Fact>
    Public Sub DeleteAMessage()
        Ready()
        Receive(MailEngine.Mail("del1", "Delete me", 1))
        SelectIn(Folder("Inbox"), MessageIn(Folder("Inbox"), "Delete me"))
        Press(EmailForm(), "miDelete")
        Ui.Answer("Yes")
        ' The first Delete moves the message to Deleted Items; deleting it again there removes it
        ' from that folder too.
        Assert.True(Ui.WaitFor(Function() MessageIn(Folder("Deleted Items"), "Delete me") IsNot Nothing))
        Assert.Null(MessageIn(Folder("Inbox"), "Delete me"))
        SelectIn(Folder("Deleted Items"), MessageIn(Folder("Deleted Items"), "Delete me"))
        Press(EmailForm(), "miDelete")
        Ui.Answer("Yes")
        Assert.True(Ui.WaitFor(Function() MessageIn(Folder("Deleted Items"), "Delete me") Is Nothing))
    End Sub

    <Fact>
    Public Sub SearchBySenderAndSubjectThenShowAll()
        Ready()
        Receive(Letter("carol@test.local", "srch1", "Search cake"), Letter("erin@test.local", "srch2", "Search cake too"))
        Dim search As Form = Dialog("formSearch")
        ' The From text matches only one of the two senders, while the Subject text matches both
        ' subjects because one contains the other. Only unread messages are searched, and the
        ' Inbox goes into filter mode.
        For Each criterion As String() In New String()() {New String() {"From", "carol@", "1 messages found in Inbox"}, New String() {"Subject", "Search cake", "2 messages found in Inbox"}}
            SelectIn(Folder("Inbox"), Nothing)
            Forget()
            Ui.Run(Sub() Cal.Click(EmailForm(), "miSearch"))
            Ui.Run(Sub()
                       Dim list As ListBox = DirectCast(Cal.Member(search, "lstSearchCriteria"), ListBox)
                       list.SelectedItem = criterion(0)
                       Cal.SetText(search, "txtSearchText", criterion(1))
                       Cal.Check(search, "chkOnlyUnread", True)
                       Cal.Click(search, "btnSearch")
                   End Sub)
            Assert.True(Heard(criterion(2)), Forget())
            Assert.True(Ui.Run(Function() Folder("Inbox").filterMode))
        Next
        Ui.Run(Sub() Cal.Click(EmailForm(), "miSearch"))
        ' Show All Messages turns the Inbox's filter mode off again.
        Ui.Run(Sub() Cal.Click(search, "btnShowAllMessages"))
        Assert.False(Ui.Run(Function() Folder("Inbox").filterMode))
    End Sub

    <Fact>
    Public Sub MailtoOpensANewMessage()
        Ready()
        ' The mailto link's address, subject and cc query values fill the To, Subject and Cc
        ' fields of a new message.
        Ui.Run(Sub() Pronto.Applications.EmailClient.Mailto("mailto:frank@test.local?subject=Hi Frank&cc=gina@test.local"))
        Dim f As Form = Dialog("formNewEmail")
        Assert.True(Ui.WaitFor(Function() f.Visible))
        Assert.Equal("frank@test.local", Shown(f, "txtTo"))
        Assert.Equal("Hi Frank", Shown(f, "txtSubject"))
        Assert.Equal("gina@test.local", Shown(f, "txtCc"))
    End Sub

End Class
