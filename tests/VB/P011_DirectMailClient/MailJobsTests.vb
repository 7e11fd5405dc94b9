' Runs the mail engine against local POP, IMAP and SMTP servers. Each test sets its accounts with
' UseAccounts, then calls a MailClient method on the interface thread that queues an operation.
' RunOperations then drains the queue before any assertion. Results come from the events of the
' last RunOperations, the client's folder lists, the files under Root, the IMAP server read
' directly, or the files the SMTP server saved. All tests of the collection share one client and
' its local folders, so each test uses its own server user and filters local messages by account
' address.
Imports System.Linq
Imports System.IO
Imports DirectMailClient
Imports DirectMailClient.Email.Tools
Imports DirectMailClient.util

''' <summary>The jobs of the mail engine, through MailClient and the agent process it starts.</summary>
<Collection("Mail engine")>
Public Class MailJobsTests

    ''' <summary>
    ''' Looks the folder up by account and name in the client's list; a Nothing result shows that a
    ''' folder is gone.
    ''' </summary>
    Private Shared Function Folder(ByVal a As Account, ByVal name As String) As MailFolder
        Return Ui.Run(Function() Client().folders.ReturnFolderBasedOnAccountAndFolderName(a, name))
    End Function

    Private Shared Function MessagesOf(ByVal f As MailFolder, ByVal a As Account) As List(Of MailMessage)
        ' The shared Inbox also holds other tests' messages, so only those for this account's
        ' address count.
        Return Ui.Run(Function() f.allMessages.FindAll(Function(m) m.sCurrentAccountMailAddress = a.sEmailAddress))
    End Function

    ''' <summary>The account's IMAP folders listed, after the given folders were created on the server.</summary>
    Private Shared Function ImapAccount(ByVal user As String, ByVal ParamArray folders() As String) As Account
        Dim a As Account = NewAccount(user)
        ' With POP off, draining the queue runs only the IMAP work.
        a.oPOPSettings.bActive = False
        UseAccounts(a)
        For Each f As String In folders
            ' Each name is created as an IMAP folder with "." as separator. One RunOperations then
            ' drains the creations and the listing together, so afterwards EventLog holds the
            ' listing's event for the caller.
            Ui.Run(Sub() Client().folders.CreateNewFolder(f, a.sAccountUID, FolderType.IMAP_FOLDER, ".", Client()))
        Next
        Ui.Run(Sub() Client().ListMailboxes(a))
        RunOperations()
        Return a
    End Function

#Region "POP"
    <Fact>
    Public Sub PopReceivesTwoMessagesIntoTheInboxWithTheirHeadersInTheDatabase()
        Dim a As Account = NewAccount("pop1")
        ' Unlike the next test, this one turns off leaving received messages on the server.
        a.oPOPSettings.bLeaveReceivedMessagesOnTheServer = False
        UseAccounts(a)
        Seed("pop1", Mail("p1", "First", 1), Mail("p2", "Second", 2))
        ' an entry that an earlier operation left on the queue is not filed into this one
        Dim stale As New IO.StringWriter()
        Call New Xml.Serialization.XmlSerializer(GetType(MailMessage)).Serialize(stale, New MailMessage() With {.subject = "Stale", .messageID = "stale", .sCurrentAccountMailAddress = a.sEmailAddress})
        ' The False first argument opens the queue for writing; the serialized message goes in as
        ' UTF-8 bytes before the receive starts.
        Dim q As New OpenNETCF.WindowsCE.Messaging.P2PMessageQueue(False, "maP2PDQ", 131072, 1)
        q.Send(New OpenNETCF.WindowsCE.Messaging.Message(Text.Encoding.UTF8.GetBytes(stale.ToString())))
        q.Close()
        Ui.Run(Sub() Client().ReceiveMessages())
        RunOperations()
        Assert.Contains("POPReceiveComplete 2", EventLog())
        Dim received As List(Of MailMessage) = MessagesOf(Ui.Run(Function() Client().folders.Inbox), a)
        ' Sorted because arrival order is not checked. Getting exactly First and Second also shows
        ' that the stale entry was not filed.
        Assert.Equal(New String() {"First", "Second"}, received.ConvertAll(Function(m) m.subject).OrderBy(Function(s) s).ToArray())
        For Each m As MailMessage In received
            ' Each message's text lies in Inbox\ under its emlFileName, and its database entry is
            ' found by its messageID.
            Assert.Contains("Text of " & m.subject, File.ReadAllText(Root & "Inbox\" & m.emlFileName))
            Assert.Equal(m.subject, PECDBHandler.Instance.GetLocalEmailMessageFromUID(m.messageID).subject)
        Next
        ' Decoding is queued like the other jobs; its result is a temporary XML that FromTempXML
        ' reads by messageID.
        Ui.Run(Sub() Client().DecodeMessage(received(0), Client().folders.Inbox))
        RunOperations()
        Assert.Equal("Text of First", MailMessage.FromTempXML(Root & "Temporary\", received(0).messageID).MessageBody.Trim())
    End Sub

    <Fact>
    Public Sub PopLeavesMessagesOnTheServerAndASecondReceiveSkipsThem()
        Dim a As Account = NewAccount("pop2")
        UseAccounts(a)
        Seed("pop2", Mail("k1", "Kept one"), Mail("k2", "Kept two"))
        ' a receive that cannot write into the Inbox puts nothing on the skip list
        Directory.Move(Root & "Inbox", Root & "Inbox.away")
        Try
            ' A file named Inbox stands where the folder was, so writing received messages fails;
            ' Finally restores the folder even when an assertion fails.
            File.WriteAllText(Root & "Inbox", "")
            Ui.Run(Sub() Client().ReceiveMessages())
            RunOperations()
            Assert.Contains("POPErrorReceiving ReceiveMessageError", EventLog())
        Finally
            File.Delete(Root & "Inbox")
            Directory.Move(Root & "Inbox.away", Root & "Inbox")
        End Try
        Ui.Run(Sub() Client().ReceiveMessages())
        RunOperations()
        ' Leaving messages on the server stays on here, so both remain there. The receive after
        ' this one gets 0 because both were already taken.
        Assert.Contains("POPReceiveComplete 2", EventLog())
        Ui.Run(Sub() Client().ReceiveMessages())
        RunOperations()
        Assert.Contains("POPReceiveComplete 0", EventLog())
        Dim maildir As String = "/tmp/mail-10400/home/pop2/Maildir/"
        ' cur and new together still hold both messages on the server, and the local Inbox holds
        ' two, not four.
        Assert.Equal(2, Directory.GetFiles(maildir & "cur").Length + Directory.GetFiles(maildir & "new").Length)
        Assert.Equal(2, MessagesOf(Ui.Run(Function() Client().folders.Inbox), a).Count)
    End Sub

    <Fact>
    Public Sub PopWithAWrongPasswordGivesThePopError()
        Dim a As Account = NewAccount("pop3")
        a.oPOPSettings.sPOPPass = "wrong"
        UseAccounts(a)
        Ui.Run(Sub() Client().ReceiveMessages())
        RunOperations()
        ' Contains matches this text as a prefix of the error's name.
        Assert.Contains("POPErrorReceiving POPconnectionEr", EventLog())
    End Sub
#End Region

#Region "IMAP"
    <Fact>
    Public Sub ImapListsTheFoldersWithTheirCounts()
        ' Seeded before the listing, so the INBOX count can be 3.
        Seed("imap1", Mail("i1", "One"), Mail("i2", "Two"), Mail("i3", "Three"))
        Dim a As Account = ImapAccount("imap1")
        Assert.Contains("IMAPMailboxesReceived imap1", EventLog())
        ' The count comes from the folder listing; no headers were fetched.
        Assert.Equal(3, Folder(a, "INBOX").numberOfMessagesOnServer)
    End Sub

    <Fact>
    Public Sub ImapCreatesTheDefaultFolders()
        Dim a As Account = ImapAccount("imap2")
        Ui.Run(Sub() Client().CreateDefaultMailboxes(a))
        RunOperations()
        For Each name As String In New String() {"Sent", "Trash", "Drafts"}
            Assert.NotNull(Folder(a, name))
        Next
    End Sub

    <Fact>
    Public Sub ImapCreatesRenamesAndDeletesAFolder()
        ' A name with a space; after rename and delete, the old name no longer resolves.
        Dim a As Account = ImapAccount("imap3", "Work Items")
        Assert.NotNull(Folder(a, "Work Items"))
        Ui.Run(Sub() Client().folders.RenameFolder(Folder(a, "Work Items"), "Done Items", Client()))
        RunOperations()
        Assert.Null(Folder(a, "Work Items"))
        Assert.NotNull(Folder(a, "Done Items"))
        Ui.Run(Sub() Client().folders.DeleteFolder(Folder(a, "Done Items"), Client()))
        RunOperations()
        Assert.Null(Folder(a, "Done Items"))
    End Sub

    <Fact>
    Public Sub ImapFetchesTheFirstHeadersThenMore()
        Dim mails As New List(Of String)
        ' Message i is dated December i, so Header 25 carries the latest date.
        For i As Integer = 1 To 25
            mails.Add(Mail("h" & i, "Header " & i, i))
        Next
        Seed("imap4", mails.ToArray())
        Dim a As Account = ImapAccount("imap4")
        Dim inbox As MailFolder = Folder(a, "INBOX")
        Ui.Run(Sub() Client().FetchFirstMessagesinfo(inbox))
        RunOperations()
        ' The first fetch stops at 20 of the 25 messages and puts the latest-dated one first;
        ' fetching more brings the other 5.
        Assert.Equal(20, Ui.Run(Function() inbox.allMessages.Count))
        Assert.Equal("Header 25", Ui.Run(Function() inbox.allMessages(0).subject))
        Ui.Run(Sub() Client().FetchMoreMessagesinfo(inbox))
        RunOperations()
        Assert.Equal(25, Ui.Run(Function() inbox.allMessages.Count))
    End Sub

    <Fact>
    Public Sub ImapFetchesOneMessageBody()
        Seed("imap5", Mail("b1", "Body one"))
        Dim a As Account = ImapAccount("imap5")
        Dim inbox As MailFolder = Folder(a, "INBOX")
        Ui.Run(Sub() Client().FetchFirstMessagesinfo(inbox))
        RunOperations()
        Ui.Run(Sub() Client().FetchMessageBody(inbox.allMessages(0), inbox))
        RunOperations()
        Assert.Contains("IMAPMessageBodyReceived INBOX", EventLog())
        ' The body is saved under Temporary\ as the Message-ID without angle brackets plus ".eml".
        Assert.Contains("Text of Body one", File.ReadAllText(Root & "Temporary\b1@test.local.eml"))
    End Sub

    <Fact>
    Public Sub ImapMarksOnlyTheMessageWithAnAttachment()
        ' The second message is multipart/mixed with a PDF part, and only it is expected to carry
        ' the attachment mark.
        Seed("imap9", Mail("n1", "No file"), "From: ann@test.local" & vbLf & "To: bob@test.local" & vbLf & "Subject: One file" & vbLf & "Message-ID: <n2@test.local>" & vbLf & _
             "MIME-Version: 1.0" & vbLf & "Content-Type: multipart/mixed; boundary=""b""" & vbLf & vbLf & "--b" & vbLf & "Content-Type: text/plain" & vbLf & vbLf & "See it." & vbLf & _
             "--b" & vbLf & "Content-Type: application/pdf; name=""a.pdf""" & vbLf & vbLf & "PDF" & vbLf & "--b--" & vbLf)
        Dim inbox As MailFolder = Folder(ImapAccount("imap9"), "INBOX")
        Ui.Run(Sub() Client().FetchFirstMessagesinfo(inbox))
        RunOperations()
        Assert.Equal(New String() {"No file False", "One file True"}, Ui.Run(Function() inbox.allMessages.ConvertAll(Function(m) m.subject & " " & m.hasAttachments).OrderBy(Function(t) t).ToArray()))
    End Sub

    Private Shared Function ServerFlags(ByVal user As String) As Evvelio.Net.Mail.Imap.Flags
        ' Reads the server directly, bypassing the client, and returns the flags of INBOX's first
        ' listed message, so it fits mailboxes seeded with one message.
        Dim imap As New Evvelio.Net.Mail.Imap.ImapClient(True)
        imap.Host = New Evvelio.Net.Mail.ServerInfo With {.Host = "127.0.0.1", .Port = 10443}
        imap.Connect()
        imap.Login(user, "p")
        imap.Select("INBOX")
        Dim flags As Evvelio.Net.Mail.Imap.Flags = imap.ListMessages(New Evvelio.Net.Mail.Imap.SearchCriteria())(0).Flags
        imap.Disconnect()
        Return flags
    End Function

    <Fact>
    Public Sub ImapSetsTheFlaggedAndSeenFlagsAndTheAnsweredOne()
        Seed("imap6", Mail("f1", "Flag me"))
        Dim a As Account = ImapAccount("imap6")
        Dim inbox As MailFolder = Folder(a, "INBOX")
        Ui.Run(Sub() Client().FetchFirstMessagesinfo(inbox))
        RunOperations()
        Dim m As MailMessage = Ui.Run(Function() inbox.allMessages(0))
        ' CStr of the combined enum gives its number as text, which is the form the operation
        ' takes its flags in.
        Dim flags As String = CStr(eIMAPMessageFlags.IMAP_FLAG_FOLLOWUP Or eIMAPMessageFlags.IMAP_FLAG_SEEN)
        ' Queued directly as an IMAP operation, with the flag text and folder name as arguments.
        Ui.Run(Sub() Client().emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.IMAP, eIMAPOperations.SET_MESSAGE_FLAGS, a.sEmailAddress, m, flags, "INBOX"), Client()))
        RunOperations()
        Assert.Equal(Evvelio.Net.Mail.Imap.Flags.Flagged Or Evvelio.Net.Mail.Imap.Flags.Seen, ServerFlags("imap6"))
        m.replied = True
        Ui.Run(Sub() Client().SetFlagsForIMAPMessage(m))
        RunOperations()
        ' Only Answered is expected now, so this call replaces the Flagged and Seen flags set
        ' above rather than adding to them.
        Assert.Equal(Evvelio.Net.Mail.Imap.Flags.Answered, ServerFlags("imap6"))
    End Sub

    <Fact>
    Public Sub ImapCopiesMovesAndDeletesMarkedMessages()
        Seed("imap7", Mail("c1", "Copy me", 1), Mail("c2", "Move me", 2), Mail("c3", "Delete me", 3))
        Dim a As Account = ImapAccount("imap7", "Archive")
        Dim inbox As MailFolder = Folder(a, "INBOX")
        Dim archive As MailFolder = Folder(a, "Archive")
        Ui.Run(Sub() Client().FetchFirstMessagesinfo(inbox))
        RunOperations()
        For Each subject As String In New String() {"Copy me", "Move me", "Delete me"}
            Ui.Run(Sub()
                       ' Each pass marks one message, runs its operation and then unmarks all, so
                       ' the next operation does not also take the previous message.
                       inbox.allMessages.Find(Function(m) m.subject = subject).marked = True
                       Select Case subject
                           Case "Copy me" : inbox.CopyMailMessages(archive, Client())
                           Case "Move me" : inbox.MoveMailMessages(archive, Client())
                           Case Else : inbox.DeleteMailMessages(Client())
                       End Select
                   End Sub)
            RunOperations()
            Ui.Run(Sub() inbox.allMessages.ForEach(Sub(m) m.marked = False))
        Next
        ' INBOX keeps only the copied message; Archive has the copy plus the moved one.
        Assert.Equal(1, inbox.numberOfMessagesOnServer)
        Assert.Equal(2, archive.numberOfMessagesOnServer)
        Assert.Equal(New String() {"Copy me"}, Ui.Run(Function() inbox.allMessages.ConvertAll(Function(m) m.subject).ToArray()))
    End Sub

    <Fact>
    Public Sub ImapAppendsADraft()
        Dim a As Account = ImapAccount("imap8", "Drafts")
        ' The Drafts choice must be saved again with UseAccounts, because ImapAccount saved the
        ' account before this setting was made.
        a.oIMAPSettings.sUserSelectedDraftsFolder = "Drafts"
        UseAccounts(a)
        Dim draft As New MailMessage With {.from = a.YourNameAndAddress(), .toField = "bob@test.local", .subject = "Draft", _
                                           .MessageBody = "Not yet", .sCurrentAccountMailAddress = a.sEmailAddress, .imapMessage = True}
        Ui.Run(Sub() Client().NewDraftMail(draft))
        RunOperations()
        Assert.Equal(1, Folder(a, "Drafts").numberOfMessagesOnServer)
        ' The draft is expected both on the server and in the local Drafts list.
        Assert.NotNull(Ui.Run(Function() Client().folders.Drafts.ReturnMessageByUID(draft.messageID, 0)))
    End Sub
#End Region

#Region "SMTP"
    Private Shared Function Outgoing(ByVal a As Account, ByVal subject As String) As MailMessage
        ' Carries a display name in To and a Bcc address, which the SMTP test follows into the
        ' envelope and the saved text.
        Return New MailMessage With {.from = a.YourNameAndAddress(), .toField = """Bob B"" <bob@test.local>", .bcc = "hidden@test.local", _
                                     .subject = subject, .MessageBody = "Sent text", .sCurrentAccountMailAddress = a.sEmailAddress, .dateMsg = Now}
    End Function

    <Fact>
    Public Sub SmtpSendsTheOutboxWithoutTheBccLineAndALocalMessageGoesToSentItems()
        Dim a As Account = NewAccount("smtp1")
        ' With IMAP off this is a local message, so its sent copy goes to the local Sent Items.
        a.oIMAPSettings.bActive = False
        a.oIMAPSettings.sUserSelectedSentFolder = "Sent"
        UseAccounts(a)
        Dim m As MailMessage = Outgoing(a, "Local send")
        Ui.Run(Sub() Client().SaveNewMail(m))
        RunOperations()
        ' The saved files are sorted by name, so index before picks the first file this send adds,
        ' provided newer names sort after older ones.
        Dim before As Integer = SmtpReceived().Length
        Ui.Run(Sub() Client().SendAllEmailMessages())
        RunOperations()
        Assert.Contains("SMTPSendCompleted 1/1", EventLog())
        Dim sent As String = SmtpReceived()(before)
        ' The saved file starts with the sender line and the recipient line, and the recipient
        ' line includes the Bcc address.
        Assert.StartsWith("smtp1@test.local" & vbLf & "bob@test.local,hidden@test.local" & vbLf, sent)
        ' The text after the second line feed is the message itself, which must not contain the
        ' Bcc address.
        Assert.DoesNotContain("hidden@", sent.Substring(sent.IndexOf(vbLf, sent.IndexOf(vbLf) + 1)))
        Assert.Contains("Subject: Local send", sent)
        ' The sent message leaves the Outbox list and appears in the Sent list, with its eml under
        ' Sent Items.
        Assert.True(File.Exists(Root & "Sent Items\" & m.emlFileName))
        Assert.Null(Ui.Run(Function() Client().folders.Outbox.ReturnMessageByUID(m.messageID, 0)))
        Assert.NotNull(Ui.Run(Function() Client().folders.Sent.ReturnMessageByUID(m.messageID, 0)))
    End Sub

    ''' <summary>Saves a new IMAP message of the account to the Outbox and sends the Outbox.</summary>
    Private Shared Function SendImapMessage(ByVal a As Account, ByVal subject As String) As MailMessage
        ' Saving and sending each get their own RunOperations, so the send finds the message
        ' already in the Outbox.
        Dim m As MailMessage = Outgoing(a, subject)
        m.imapMessage = True
        Ui.Run(Sub() Client().SaveNewMail(m))
        RunOperations()
        Ui.Run(Sub() Client().SendAllEmailMessages())
        RunOperations()
        Return m
    End Function

    <Fact>
    Public Sub SmtpSendOfAnImapMessagePutsTheCopyIntoTheServersSentFolder()
        Dim a As Account = ImapAccount("smtp2", "Sent", "Drafts", "Trash")
        a.oIMAPSettings.sUserSelectedInboxFolder = "INBOX"
        a.oIMAPSettings.sUserSelectedSentFolder = "Sent"
        a.oIMAPSettings.sUserSelectedDraftsFolder = "Drafts"
        a.oIMAPSettings.sUserSelectedTrashFolder = "Trash"
        UseAccounts(a)
        Dim m As MailMessage = SendImapMessage(a, "Imap send")
        Assert.Contains("SMTPSendCompleted 1/1", EventLog())
        Assert.Equal(1, Folder(a, "Sent").numberOfMessagesOnServer)
        ' Once the server took the copy, the Outbox file is gone as well.
        Assert.False(File.Exists(Root & "Outbox\" & m.emlFileName))
        ' a sent copy that the server does not take stays in the local Sent Items
        a.oIMAPSettings.sIMAPPass = "wrong"
        UseAccounts(a)
        Dim kept As MailMessage = SendImapMessage(a, "Imap send kept")
        Assert.Contains("SMTPSendCompleted 1/1", EventLog())
        Assert.True(File.Exists(Root & "Sent Items\" & kept.emlFileName))
    End Sub
#End Region

#Region "Local operations"
    ''' <summary>
    ''' Plain ASCII, so after base64 decoding the saved files can be compared as text.
    ''' </summary>
    Private Const PdfBytes As String = "%PDF-1.4 tiny"

    ''' <summary>A multipart .eml (mixed, or the given subtype) in the local Inbox: a text part and a.pdf.</summary>
    Private Shared Function MultipartInInbox(ByVal id As String, Optional ByVal subtype As String = "mixed") As MailMessage
        ' Uses CRLF lines and boundary XX; the subtype goes into Content-Type, so the same parts
        ' can be sent as multipart/signed.
        Dim eml As String = "From: ann@test.local" & vbCrLf & "To: bob@test.local" & vbCrLf & "Subject: With file" & vbCrLf & _
            "Message-ID: <" & id & ">" & vbCrLf & "MIME-Version: 1.0" & vbCrLf & "Content-Type: multipart/" & subtype & "; boundary=""XX""" & vbCrLf & vbCrLf & _
            "--XX" & vbCrLf & "Content-Type: text/plain; charset=utf-8" & vbCrLf & vbCrLf & "See the file." & vbCrLf & _
            "--XX" & vbCrLf & "Content-Type: application/pdf; name=""a.pdf""" & vbCrLf & "Content-Disposition: attachment; filename=""a.pdf""" & vbCrLf & _
            "Content-Transfer-Encoding: base64" & vbCrLf & vbCrLf & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(PdfBytes)) & vbCrLf & "--XX--" & vbCrLf
        ' Makes sure the client exists, since creating it the first time empties Root.
        Client()
        Dim m As New MailMessage With {.messageID = "<" & id & ">", .subject = "With file"}
        Ui.Run(Sub() Client().folders.Inbox.AddMailMessage(m, False, Client(), False))
        ' Written after adding, at the file name the new folder entry carries.
        File.WriteAllText(Root & "Inbox\" & m.emlFileName, eml)
        Return m
    End Function

    <Fact>
    Public Sub LocalDecodeGivesTheTextAndTheAttachmentList()
        Dim m As MailMessage = MultipartInInbox("dec1@test.local")
        Ui.Run(Sub() Client().DecodeMessage(m, Client().folders.Inbox))
        RunOperations()
        Assert.Contains("LOCALOperationEnded DECODE_MESSAGE", EventLog())
        Dim decoded As MailMessage = MailMessage.FromTempXML(Root & "Temporary\", m.messageID)
        Assert.Equal("See the file.", decoded.MessageBody.Trim())
        Assert.Equal("a.pdf", decoded.attachmentsList.Single().FileName)
        ' a message with an empty body gives an empty text
        File.WriteAllText(Root & "Inbox\" & m.emlFileName, "From: ann@test.local" & vbCrLf & "Subject: Empty" & vbCrLf & vbCrLf)
        Ui.Run(Sub() Client().DecodeMessage(m, Client().folders.Inbox))
        RunOperations()
        ' Compared with "", so the body must come back as an empty string.
        Assert.Equal("", MailMessage.FromTempXML(Root & "Temporary\", m.messageID).MessageBody)
    End Sub

    <Fact>
    Public Sub LocalSavesOneAttachmentAndAllOfThem()
        Dim m As MailMessage = MultipartInInbox("save1@test.local")
        Ui.Run(Sub() Client().DecodeMessage(m, Client().folders.Inbox))
        RunOperations()
        Dim one As String = Path.Combine(Path.GetTempPath(), "h009-one.pdf")
        Dim all As String = Path.Combine(Path.GetTempPath(), "h009-all")
        Directory.CreateDirectory(all)
        ' Both saves are queued and then drained by one RunOperations; saving all uses each
        ' attachment's own file name inside the folder.
        Ui.Run(Sub() Client().SaveAttachment(m, 0, one))
        Ui.Run(Sub() Client().SaveAllAttachments(m, all))
        RunOperations()
        Assert.Equal(PdfBytes, File.ReadAllText(one))
        Assert.Equal(PdfBytes, File.ReadAllText(Path.Combine(all, "a.pdf")))
        ' a multipart/signed message's attachment is saved too
        Dim signed As MailMessage = MultipartInInbox("save2@test.local", "signed")
        Ui.Run(Sub() Client().DecodeMessage(signed, Client().folders.Inbox))
        RunOperations()
        Dim fromSigned As String = Path.Combine(Path.GetTempPath(), "h040-signed.pdf")
        Ui.Run(Sub() Client().SaveAttachment(signed, 0, fromSigned))
        RunOperations()
        Assert.Equal(PdfBytes, File.ReadAllText(fromSigned))
    End Sub

    <Fact>
    Public Sub LocalEncodeWritesAnEmlThatDecodesBackTheSame()
        Dim attachment As String = Path.Combine(Path.GetTempPath(), "h009 note.txt")
        File.WriteAllText(attachment, "Attached text")
        Dim m As New MailMessage With {.from = """Ann"" <ann@test.local>", .toField = "bob@test.local", .subject = "Grüße aus Köln", .MessageBody = "Schöne Grüße", .dateMsg = Now}
        ' FilePath holds the folder and FileName a name with a space, which must survive the round
        ' trip.
        m.attachmentsList.Add(New MailAttachment With {.FileName = Path.GetFileName(attachment), .FilePath = Path.GetTempPath()})
        Client()
        Ui.Run(Sub() Client().SaveNewMail(m))
        RunOperations()
        ' Takes the raw header text between "Subject: " and "X-Mailer", so this check depends on
        ' X-Mailer following the subject; DecodeText turns the encoded header back into the
        ' umlauts.
        Dim subject As String = File.ReadAllText(Root & "Outbox\" & m.emlFileName).Split(New String() {"Subject: "}, StringSplitOptions.None)(1)
        Assert.Equal("Grüße aus Köln", Evvelio.Util.Tools.DecodeText(subject.Substring(0, subject.IndexOf("X-Mailer")).Trim()))
        ' Decoded from the Outbox, where SaveNewMail put the message.
        Ui.Run(Sub() Client().DecodeMessage(m, Client().folders.Outbox))
        RunOperations()
        Dim decoded As MailMessage = MailMessage.FromTempXML(Root & "Temporary\", m.messageID)
        Assert.Equal("Schöne Grüße", decoded.MessageBody.Trim())
        Assert.Equal("h009 note.txt", decoded.attachmentsList.Single().FileName)
    End Sub

    <Fact>
    Public Sub LocalConversionTurnsOldMessagesIntoEmlFiles()
        Client()
        Dim old As New MailMessage With {.messageID = "<old1@test.local>", .from = "ann@test.local", .toField = "bob@test.local", .subject = "Old one", .MessageBody = "From before", .dateMsg = Now}
        Using fs As Stream = File.Create(Root & "Inbox\old1.xpml")
            Call New Xml.Serialization.XmlSerializer(GetType(MailMessage)).Serialize(fs, old)
        End Using
        ' Not a serialized message, so the conversion is expected to count it as invalid; both
        ' .xpml files are expected to be gone afterwards.
        File.WriteAllText(Root & "Inbox\broken.xpml", "not a message")
        Dim result As String = ""
        Ui.Run(Sub()
                   ' Attached before queuing, so this run's completion event is caught.
                   AddHandler Client().LOCALConversionComplete, Sub(n, invalid) result = n & " converted, " & invalid & " invalid"
                   Client().emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.EmailClient, eLOCALOperations.ConvertLocalMessagesToNewFormat, Nothing, Nothing, Nothing, Nothing), Client())
               End Sub)
        RunOperations()
        Assert.Equal("1 converted, 1 invalid", Ui.Run(Function() result))
        Assert.Empty(Directory.GetFiles(Root & "Inbox", "*.xpml"))
        ' Found by the Message-ID with angle brackets, as the old message stored it.
        Dim converted As MailMessage = Ui.Run(Function() Client().folders.Inbox.ReturnMessageByUID("<old1@test.local>", 0))
        Assert.Contains("From before", File.ReadAllText(Root & "Inbox\" & converted.emlFileName))
    End Sub
#End Region

    <Fact>
    Public Sub AccountsAndSettingsAreSavedAndReadBack()
        ' A separate Settings object and file, not the client's accounts file.
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "h009-accounts.xml")
        Dim s As New Settings
        Dim a As Account = NewAccount("saved")
        a.oIMAPSettings.sUserSelectedSentFolder = "Sent"
        s.Accounts.Items.Add(a)
        Assert.True(s.Save(path))
        ' Read back from the file and found by account UID.
        Dim back As Account = Settings.FromFile(path).Accounts.ReturnAccountBasedOnAccountUID(a.sAccountUID)
        Assert.Equal("saved@test.local", back.sEmailAddress)
        Assert.Equal("Sent", back.oIMAPSettings.sUserSelectedSentFolder)
        Assert.Equal("10410", back.oPOPSettings.sPOPPort)
        Dim longer As Account = NewAccount("xsaved")
        s.Accounts.Items.Insert(0, New Account())
        s.Accounts.Items.Add(longer)
        Assert.Same(longer, s.Accounts.ReturnAccountBasedOnEmailAddress("xsaved@test.local"))
        Assert.Same(a, s.Accounts.ReturnAccountBasedOnEmailAddress("saved@test.local"))
        ' The application settings singleton is saved, and its root path is read back from the
        ' saved file.
        Assert.True(EmailClientAppSettings.Instance.Save())
        Assert.Equal(EmailClientAppSettings.Instance.RootDirectoryPath, EmailClientAppSettings.FromFile().RootDirectoryPath)
    End Sub

End Class
