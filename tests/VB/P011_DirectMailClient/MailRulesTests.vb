' Each test drives the mail client on its interface thread through Ui.Run, which queues mail
' operations, and then calls RunOperations to drain that queue before checking the outcome. The
' outcome is read from the files under Root, from the text the client's error events leave in
' EventLog, or from the decoded temporary XML that MailMessage.FromTempXML reads back by message
' ID. Other tests need only the MIME helpers or the POP skip list, and they work on files in the
' system temp folder.
Imports System.IO
Imports DirectMailClient
Imports DirectMailClient.Email.Tools
Imports DirectMailClient.util

''' <summary>The rules under the mail jobs: arguments, MIME helpers, the POP skip list, the agent's errors.</summary>
<Collection("Mail engine")>
Public Class MailRulesTests

    <Fact>
    Public Sub AFolderNameWithSpacesReachesTheAgentAsOneArgument()
        Dim m As New MailMessage With {.messageID = "<args1@test.local>", .subject = "Spaced", .MessageBody = "In a spaced folder", .dateMsg = Now}
        ' A local folder is created whose name contains a space, and the next line finds it again
        ' by name, with Nothing as the account.
        Assert.True(Ui.Run(Function() Client().folders.CreateNewFolder("My Mail", "", FolderType.LOCAL, "", Client())))
        Dim spaced As MailFolder = Ui.Run(Function() Client().folders.ReturnFolderBasedOnAccountAndFolderName(Nothing, "My Mail"))
        Ui.Run(Sub() spaced.AddMailMessage(m, True, Client(), False))
        RunOperations()
        ' The .eml must lie in a directory named exactly "My Mail", with the space kept.
        Assert.True(File.Exists(Root & "My Mail\" & m.emlFileName))
        ' Decoding hands the agent the spaced folder path; if that path were split at the space,
        ' the body would never reach the temporary XML read below.
        Ui.Run(Sub() Client().DecodeMessage(m, spaced))
        RunOperations()
        Assert.Equal("In a spaced folder", MailMessage.FromTempXML(Root & "Temporary\", m.messageID).MessageBody.Trim())
    End Sub

    <Fact>
    Public Sub AFailedAgentStartIsReportedAndTheNextOperationRuns()
        Dim m As New MailMessage With {.messageID = "<start1@test.local>", .subject = "Started", .MessageBody = "After a failed start", .dateMsg = Now}
        Ui.Run(Sub() Client().folders.Inbox.AddMailMessage(m, True, Client(), False))
        RunOperations()
        Dim agent As String = Pronto.Strings.Pathes.ProgramFolder() & "\MailAgent.exe"
        ' Renaming the agent's executable makes its start fail; Finally puts it back even if the
        ' run throws, so later tests still find an agent.
        File.Move(agent, agent & ".away")
        Try
            Ui.Run(Sub()
                       Client().DecodeMessage(m, Client().folders.Inbox)
                       ' Only one queued operation is run here, so the failed start is the
                       ' operation whose error is checked.
                       Client().emailOperationsQueue.RunNextOperation(Client())
                   End Sub)
        Finally
            File.Move(agent & ".away", agent)
        End Try
        Assert.Contains("LOCALError DECODE_MESSAGE", EventLog())
        ' After the failure the queue still accepts and runs a new decode of the same message.
        Ui.Run(Sub() Client().DecodeMessage(m, Client().folders.Inbox))
        RunOperations()
        Assert.Equal("After a failed start", MailMessage.FromTempXML(Root & "Temporary\", m.messageID).MessageBody.Trim())
    End Sub

    <Fact>
    Public Sub MimeHelpersSplitAddressesNameContentTypesAndEncodeHeaders()
        ' Semicolons and commas both separate entries, and a comma inside quotes stays in the
        ' display name; "not an address" yields no entry, so two remain.
        Dim list As List(Of clsEmailAddress) = DecodingAndEncodingHelper.SplitEmailLine("""Doe, John"" <jd@x.test>; a@b.c, not an address")
        Assert.Equal(New String() {"Doe, John|jd@x.test", "|a@b.c"}, list.ConvertAll(Function(a) a.DisplayName & "|" & a.EmailAddress).ToArray())
        list = DecodingAndEncodingHelper.SplitEmailLine("Sean O'Brien <sob@x.ie>, a@b.c")
        Assert.Equal(New String() {"Sean O'Brien|sob@x.ie", "|a@b.c"}, list.ConvertAll(Function(a) a.DisplayName & "|" & a.EmailAddress).ToArray())
        Assert.Equal("application/pdf", DecodingAndEncodingHelper.GetContentTypeFromFileName("x.pdf"))
        ' A file name without an extension falls back to text/plain.
        Assert.Equal("text/plain", DecodingAndEncodingHelper.GetContentTypeFromFileName("README"))
        Assert.Equal(".jpg", DecodingAndEncodingHelper.GetFileExtensionByContentType("image/jpeg"))
        ' Non-ASCII text becomes a UTF-8 Q encoded word: a space turns into "_", so a literal
        ' underscore and question mark must be escaped as =5F and =3F.
        Assert.Equal("=?utf-8?Q?Gr=C3=BC=C3=9Fe_a=5Fb=3F?=", DecodingAndEncodingHelper.EncodeSingleText("Grüße a_b?"))
        Assert.Equal("Plain", DecodingAndEncodingHelper.EncodeSingleText("Plain"))
        ' The encoded display name is quoted, a bare address gets angle brackets, and ";" becomes
        ' ", ".
        Assert.Equal("""=?utf-8?Q?J=C3=B6rg?="" <j@x.test>, <a@b.c>", DecodingAndEncodingHelper.EncodeEmailAddresses("Jörg <j@x.test>; a@b.c"))
    End Sub

    <Fact>
    Public Sub ASavedMessageHasAnEnglishDateWithTheZoneWithoutAColon()
        Dim eml As String = Path.Combine(Path.GetTempPath(), "h040-date.eml")
        Dim m As New MailMessage With {.messageID = "<date1@test.local>", .subject = "Dated", .MessageBody = "Body", .dateMsg = New Date(2024, 3, 5, 10, 0, 0)}
        ' The thread culture is saved and restored in Finally, so German formatting cannot leak
        ' into other tests on this thread.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Assert.True(DecodingAndEncodingHelper.EncodeMailMessageToFile(m, Path.GetTempPath(), eml, False))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        ' 5 March 2024 is a Tuesday; the names must stay English under de-DE, the zone offset is
        ' four digits with no colon, and \r? allows CRLF line ends.
        Assert.Matches("(?m)^Date: Tue, 05 Mar 2024 10:00:00 [+-]\d{4}\r?$", File.ReadAllText(eml))
    End Sub

    <Fact>
    Public Sub ThePopSkipListKnowsAMessageOnlyBySubjectDateAndUidTogether()
        Dim path As String = IO.Path.Combine(IO.Path.GetTempPath(), "h009-left.xml")
        Dim list As New clsListOfMessagesLeftOnServer
        list.CurrentMessagesList.Add(New clsDataForAMessageLeftOnServer With {.sMessageSubject = "Hi", .sMessageDate = "Tue, 1 Dec 2020", .sMessageUID = "u1"})
        Assert.True(list.SaveMessagesList(path))
        Dim back As clsListOfMessagesLeftOnServer = clsListOfMessagesLeftOnServer.ReturnMessagesListFromFile(path)
        ' A message counts as received only when subject, date and UID all match; changing either
        ' the UID or the subject alone gives False.
        Assert.True(back.EmailIsAlreadyReceived("Hi", "Tue, 1 Dec 2020", "u1"))
        Assert.False(back.EmailIsAlreadyReceived("Hi", "Tue, 1 Dec 2020", "u2"))
        Assert.False(back.EmailIsAlreadyReceived("Hello", "Tue, 1 Dec 2020", "u1"))
        ' A list file that does not exist gives Nothing rather than an exception.
        Assert.Null(clsListOfMessagesLeftOnServer.ReturnMessagesListFromFile(path & ".missing"))
    End Sub

    <Fact>
    Public Sub TheAgentsErrorsReachTheClientsErrorEvents()
        Dim known As Account = NewAccount("err1")
        Dim wrong As Account = NewAccount("err2")
        wrong.oIMAPSettings.sIMAPPass = "wrong"
        UseAccounts(known, wrong)
        Dim unsaved As Account = NewAccount("err3")
        ' This account is added to the client's list but is not passed to UseAccounts, which is
        ' why the agent cannot find it.
        Ui.Run(Sub() Client().accounts.Items.Add(unsaved))
        ' the agent does not find the account: its exit code
        Ui.Run(Sub() Client().ListMailboxes(unsaved))
        RunOperations()
        Assert.Contains("IMAPError " & CInt(eMailClientErrors.CANNOT_START_IMAP_OPERATION), EventLog())
        ' the server refuses the login
        Ui.Run(Sub() Client().ListMailboxes(wrong))
        RunOperations()
        Assert.Contains("IMAPError " & CInt(eMailClientErrors.IMAP_LOGIN_FAILED), EventLog())
        ' a message whose .eml is not in the Outbox
        Dim lost As New MailMessage With {.messageID = "<lost@test.local>", .sCurrentAccountMailAddress = known.sEmailAddress}
        Ui.Run(Sub() Client().SendEmailMessage(lost))
        RunOperations()
        Assert.Contains("SMTPError SendingMessageError", EventLog())
        ' Decoding the same message, whose .eml is not there, fails as a LOCAL error.
        Ui.Run(Sub() Client().DecodeMessage(lost, Client().folders.Inbox))
        RunOperations()
        Assert.Contains("LOCALError DECODE_MESSAGE", EventLog())
        ' a "use SSL" account does not send in plain text to a plain server
        Dim secured As Account = NewAccount("err4")
        secured.oSMTPSettings.bUseSSL = True
        UseAccounts(secured)
        Dim before As Integer = SmtpReceived().Length
        Dim m As New MailMessage With {.from = "err4@test.local", .toField = "bob@test.local", .subject = "Secret", .sCurrentAccountMailAddress = secured.sEmailAddress, .dateMsg = Now}
        ' Saving first places the message's .eml, so the send below can fail only because of the
        ' SSL setting.
        Ui.Run(Sub() Client().SaveNewMail(m))
        RunOperations()
        Ui.Run(Sub() Client().SendEmailMessage(m))
        RunOperations()
        Assert.Contains("SMTPError SendingMessageError", EventLog())
        ' An unchanged count shows that nothing reached the plain SMTP server.
        Assert.Equal(before, SmtpReceived().Length)
    End Sub
End Class
