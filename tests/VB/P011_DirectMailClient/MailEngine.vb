Imports System.IO
Imports DirectMailClient
Imports DirectMailClient.Email.Tools

''' <summary>
''' What the mail tests share: the local mail servers (./servers), the accounts file that the client
''' and its agent read, and one MailClient on the interface thread, driven as 013's timer drives it.
''' </summary>
Public Module MailEngine
    Public Const Root As String = "\Storage Card\Mail\"
    Public ReadOnly AccountsFile As String = Pronto.Strings.Pathes.User & "\EmailAccountsDataAndSettings.xml"
    Public ReadOnly Events As New List(Of String)
    Private oClient As MailClient

    Public Sub Servers(ByVal args As String)
        Dim script As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "tests", "VB", "P011_DirectMailClient", "servers")
        Dim p As Process = Process.Start(New ProcessStartInfo("bash", """" & script & """ " & args) With {.UseShellExecute = False})
        p.WaitForExit()
    End Sub

    ''' <summary>The client, made once: servers started, mail root emptied.</summary>
    Public Function Client() As MailClient
        If oClient IsNot Nothing Then Return oClient
        Servers("start")
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
        Call New Settings().Save(AccountsFile)
        Ui.Run(Sub()
                   oClient = New MailClient(AccountsFile, Root & "EmailNameCounter.xml", Nothing, "", "", "", 10, Root)
                   AddHandler oClient.POPReceiveComplete, Sub(n, silent) Events.Add("POPReceiveComplete " & n)
                   AddHandler oClient.POPErrorReceiving, Sub(name, e, c) Events.Add("POPErrorReceiving " & e.ToString())
                   AddHandler oClient.IMAPMailboxesReceived, Sub(a) Events.Add("IMAPMailboxesReceived " & a.sAccountName)
                   AddHandler oClient.IMAPOperationEnded, Sub(op, box, m, a) Events.Add("IMAPOperationEnded " & CInt(op) & " " & box)
                   AddHandler oClient.IMAPMessageBodyReceived, Sub(a, box, m) Events.Add("IMAPMessageBodyReceived " & box)
                   AddHandler oClient.IMAPError, Sub(name, e) Events.Add("IMAPError " & CInt(e))
                   AddHandler oClient.SMTPSendCompleted, Sub(m, n, total) Events.Add("SMTPSendCompleted " & n & "/" & total)
                   AddHandler oClient.SMTPError, Sub(name, e, n, total) Events.Add("SMTPError " & e.ToString())
                   AddHandler oClient.LOCALOperationEnded, Sub(op, box, m, a) Events.Add("LOCALOperationEnded " & op.ToString())
                   AddHandler oClient.LOCALError, Sub(op, e) Events.Add("LOCALError " & op.ToString())
               End Sub)
        Return oClient
    End Function

    ''' <summary>An account of the local servers for this user (password "p"), POP, IMAP and SMTP active.</summary>
    Public Function NewAccount(ByVal user As String) As Account
        Dim a As New Account(user)
        a.sYourName = "User " & user
        a.sEmailAddress = user & "@test.local"
        a.oPOPSettings = New POPSettings With {.sPOPAddr = "127.0.0.1", .sPOPPort = "10410", .sPOPUser = user, .sPOPPass = "p"}
        a.oIMAPSettings = New IMAPSettings With {.sIMAPAddr = "127.0.0.1", .sIMAPPort = "10443", .sIMAPUser = user, .sIMAPPass = "p", .bActive = True}
        a.oSMTPSettings = New SMTPSettings With {.sSMTPAddr = "127.0.0.1", .sSMTPPort = "10425", .sSMTPUser = user, .sSMTPPass = "p"}
        Return a
    End Function

    ''' <summary>These become the client's only accounts, saved where the agent reads them.</summary>
    Public Sub UseAccounts(ByVal ParamArray accounts() As Account)
        Ui.Run(Sub()
                   Client().accounts.Items.Clear()
                   Client().accounts.Items.AddRange(accounts)
                   Assert.True(Client().Settings.Save(AccountsFile))
               End Sub)
    End Sub

    ''' <summary>Runs the queued operations one after another (as 013's timer does) until none is left.</summary>
    Public Sub RunOperations(Optional ByVal timeoutMs As Integer = 60000)
        Events.Clear()
        Dim until As Date = Now.AddMilliseconds(timeoutMs)
        Do
            Dim idle As Boolean = Ui.Run(Function() Not Client().emailOperationsQueue.RunNextOperation(Client()) AndAlso _
                                                    Client().currentOperation Is Nothing AndAlso Client().oDirectMUA Is Nothing)
            If idle Then Return
            Threading.Thread.Sleep(50)
        Loop While Now < until
        Throw New TimeoutException("mail operations still running: " & Ui.Run(Function() If(Client().currentOperation Is Nothing, "none", _
            Client().currentOperation.currentEmailOperationMode.ToString() & " agent " & (Client().oDirectMUA IsNot Nothing).ToString())) & " " & EventLog())
    End Sub

    ''' <summary>The client's events since the last RunOperations, one line each.</summary>
    Public Function EventLog() As String
        Return Ui.Run(Function() String.Join("|", Events.ToArray()))
    End Function

    ''' <summary>Puts messages into the user's INBOX on the server.</summary>
    Public Sub Seed(ByVal user As String, ByVal ParamArray messages() As String)
        Client()
        Dim files As New List(Of String)
        For Each m As String In messages
            Dim f As String = Path.GetTempFileName()
            File.WriteAllText(f, m.Replace(vbLf, vbCrLf))
            files.Add("""" & f & """")
        Next
        Servers("seed " & user & " " & String.Join(" ", files.ToArray()))
        For Each f As String In files
            File.Delete(f.Trim(""""c))
        Next
    End Sub

    ''' <summary>A plain message with this Message-ID, subject and date (day of December 2020).</summary>
    Public Function Mail(ByVal id As String, ByVal subject As String, Optional ByVal day As Integer = 1) As String
        Return "From: ann@test.local" & vbLf & "To: bob@test.local" & vbLf & "Subject: " & subject & vbLf & _
               "Date: Tue, " & day & " Dec 2020 10:00:00 +0000" & vbLf & "Message-ID: <" & id & "@test.local>" & vbLf & vbLf & "Text of " & subject & vbLf
    End Function

    ''' <summary>The mail the SMTP server received, as saved by smtpd.py (sender, recipients, message).</summary>
    Public Function SmtpReceived() As String()
        Dim folder As String = If(Environment.GetEnvironmentVariable("MAIL_SERVERS"), "/tmp/mail-10400") & "/smtp"
        Dim files As String() = Directory.GetFiles(folder)
        Array.Sort(files)
        Return Array.ConvertAll(files, Function(f) File.ReadAllText(f))
    End Function
End Module

''' <summary>Stops the mail servers when the tests of the mail engine are done.</summary>
Public Class MailServers
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Servers("stop")
    End Sub
End Class

<CollectionDefinition("Mail engine")>
Public Class MailEngineCollection
    Implements ICollectionFixture(Of MailServers)
End Class
