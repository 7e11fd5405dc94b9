Imports System.IO
Imports DirectMailClient
Imports ProntoAppsFT2

''' <summary>
''' The e-mail client as the shell built it, on local mail servers: 009/011's server script
''' (tests/VB/P011_DirectMailClient/servers) run on this part's ports (IMAP 10643, POP3 10610, SMTP
''' 10625) in /tmp/mail-10600. Accounts are made through the client's own account dialogs.
''' </summary>
Public NotInheritable Class FT2Mail
    Public Const MailRoot As String = "\Storage Card\Mail\"
    Public Const ServerDir As String = "/tmp/mail-10600"
    Private Shared bReady As Boolean

    ''' <summary>Runs the server script (start, stop, seed USER FILE...) with the ports 104xx moved to 106xx.</summary>
    Public Shared Sub RunServers(ByVal args As String)
        Dim src As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "tests", "VB", "P011_DirectMailClient")
        Dim bin As String = ServerDir & "-bin"
        Directory.CreateDirectory(bin)
        For Each f As String In New String() {"servers", "smtpd.py"}
            File.WriteAllText(Path.Combine(bin, f), Text.RegularExpressions.Regex.Replace(File.ReadAllText(Path.Combine(src, f)), "\b104(\d\d)\b", "106$1"))
        Next
        Dim psi As New ProcessStartInfo("bash", Path.Combine(bin, "servers") & " " & args) With {.UseShellExecute = False}
        psi.EnvironmentVariables("MAIL_SERVERS") = ServerDir
        Process.Start(psi).WaitForExit()
    End Sub

    ''' <summary>Puts messages (as MailEngine.Mail writes them) into the user's INBOX on the server.</summary>
    Public Shared Sub SeedServer(ByVal user As String, ByVal ParamArray messages() As String)
        Dim files As New List(Of String)
        For Each m As String In messages
            Dim f As String = Path.GetTempFileName()
            File.WriteAllText(f, m.Replace(vbLf, vbCrLf))
            files.Add(f)
        Next
        RunServers("seed " & user & " " & String.Join(" ", files.ToArray()))
        files.ForEach(Sub(f) File.Delete(f))
    End Sub

    Public Shared Function EmailForm() As frmDirectEmailClient
        For Each m As Pronto.AppManager In Pronto.AppManager.Registered
            If TypeOf m.Owner Is frmDirectEmailClient Then Return DirectCast(m.Owner, frmDirectEmailClient)
        Next
        Throw New InvalidOperationException("no e-mail client registered")
    End Function

    Public Shared Function Engine() As MailClient
        Return DirectCast(Cal.Member(EmailForm(), "oMailClient"), MailClient)
    End Function

    ''' <summary>A dialog of the client by its field name (formAccounts, formViewEmail...).</summary>
    Public Shared Function Dialog(ByVal name As String) As Form
        Return Ui.Run(Function() DirectCast(Cal.Member(EmailForm(), name), Form))
    End Function

    ''' <summary>Clicks a menu item or button that may open a modal message box (answered with Ui.Answer).</summary>
    Public Shared Sub Press(ByVal obj As Object, ByVal name As String)
        Ui.Post(Sub() Cal.Click(obj, name))
    End Sub

    Private Shared ReadOnly Said As New Text.StringBuilder

    ''' <summary>Waits until the client said (or showed) the text since the last Forget.</summary>
    Public Shared Function Heard(ByVal text As String, Optional ByVal timeoutMs As Integer = 30000) As Boolean
        Return Ui.WaitFor(Function() Said.Append(Ui.TakeOutput()).ToString().Contains(text), timeoutMs)
    End Function

    ''' <summary>
    ''' Waits for the outcome of a mail operation: the client shows it when the user is in its window
    ''' (else it keeps it until the user comes back), so the user comes back as long as it takes.
    ''' </summary>
    Public Shared Function Outcome(ByVal text As String) As Boolean
        Return Ui.WaitFor(Function()
                              Dim folders As Control = DirectCast(Cal.Member(EmailForm(), "lstFolders"), Control)
                              If Not EmailForm().ContainsFocus Then folders.Focus()
                              Return Said.Append(Ui.TakeOutput()).ToString().Contains(text)
                          End Function, 60000)
    End Function

    Public Shared Function Forget() As String
        Dim s As String = Said.Append(Ui.TakeOutput()).ToString()
        Said.Length = 0
        Return s
    End Function

    ''' <summary>The user comes back to the client: its window gets the focus (on the folder list).</summary>
    Public Shared Sub Activate()
        FocusOn("lstFolders")
    End Sub

    ''' <summary>Puts the focus on a control of the client's window (lstFolders, txtEmailMessages).</summary>
    Public Shared Sub FocusOn(ByVal name As String)
        Assert.True(Ui.WaitFor(Function()
                                   Dim c As Control = DirectCast(Cal.Member(EmailForm(), name), Control)
                                   If Not c.Focused Then
                                       EmailForm().Activate()
                                       c.Focus()
                                   End If
                                   Return c.Focused
                               End Function), "focus on " & name)
    End Sub

    ''' <summary>Fills the account dialog and presses OK.</summary>
    Public Shared Sub EnterAccount(ByVal name As String, ByVal user As String, ByVal imap As Boolean, Optional ByVal address As String = Nothing)
        Dim s As Form = Ui.Run(Function() DirectCast(Cal.Member(Dialog("formAccounts"), "formAccountSettings"), Form))
        Ui.Run(Sub()
                   Cal.SetText(s, "txtName", name)
                   Cal.SetText(s, "txtYourName", "User " & user)
                   Cal.SetText(s, "txtEmailAddress", If(address, user & "@test.local"))
                   Cal.Check(s, If(imap, "chkUseImap", "chkUsePOP"), True)
                   Cal.SetText(s, If(imap, "txtIMAPAddress", "txtPOPAddress"), "127.0.0.1")
                   Cal.SetText(s, If(imap, "txtIMAPPort", "txtPOPPort"), If(imap, "10643", "10610"))
                   Cal.SetText(s, "txtSMTPAddress", "127.0.0.1")
                   Cal.SetText(s, "txtSMTPPort", "10625")
                   Cal.SetText(s, "txtUserName", user)
                   Cal.SetText(s, "txtPassword", "p")
                   Cal.SetText(s, "txtPasswordRepeat", "p")
                   Cal.Check(s, "chkLeaveMessagesOnTheServer", False)
               End Sub)
        Press(s, "btnOK")
    End Sub

    ''' <summary>Types into a field as the user does: the field gets the focus and the text (it loses the focus to the next one).</summary>
    Public Shared Sub TypeInto(ByVal f As Form, ByVal name As String, ByVal text As String)
        Ui.Run(Sub()
                   Dim c As Control = DirectCast(Cal.Member(f, name), Control)
                   c.Focus()
                   c.Text = text
               End Sub)
    End Sub

    ''' <summary>Answers the shell's open or save dialog: picks or types the file name, then OK.</summary>
    Public Shared Sub ChooseFile(ByVal name As String)
        Assert.True(Ui.WaitFor(Function() FileDialog() IsNot Nothing), "file dialog")
        Dim ok As Button = Ui.Run(Function()
                                      Dim found As Button = Nothing
                                      For Each c As Control In FileDialog().Controls
                                          If TypeOf c Is ListBox Then DirectCast(c, ListBox).SelectedItem = name
                                          If TypeOf c Is TextBox Then c.Text = name
                                          If TypeOf c Is Button AndAlso c.Text = "OK" Then found = DirectCast(c, Button)
                                      Next
                                      Return found
                                  End Function)
        Ui.Post(Sub() ok.PerformClick())
    End Sub

    Private Shared Function FileDialog() As Form
        For Each f As Form In Application.OpenForms
            If f.Visible AndAlso (TypeOf f Is Pronto.StandardDialogs.SaveAsDlg OrElse TypeOf f Is Pronto.StandardDialogs.OpenFileDlg) Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>The text of the editor's foreground file (the shell's editor, stand-in), or Nothing.</summary>
    Public Shared Function EditorText() As String
        Return Ui.Run(Function() If(Pronto.Editor.API.GetForegroundFile() Is Nothing, Nothing, Pronto.Editor.API.GetForegroundFile().GetText(Pronto.Editor.API.FileFormat.PlainText)))
    End Function

    ''' <summary>The user writes the text of the editor's foreground file.</summary>
    Public Shared Sub WriteInEditor(ByVal text As String)
        Ui.Run(Sub()
                   For Each f As Form In Application.OpenForms
                       If f.Name = "Editor" Then f.Controls(0).Text = text
                   Next
               End Sub)
    End Sub

    ''' <summary>The mail the SMTP server received whose text holds this, or Nothing.</summary>
    Public Shared Function Sent(ByVal text As String) As String
        For Each f As String In Directory.GetFiles(ServerDir & "/smtp")
            Dim s As String = File.ReadAllText(f)
            If s.Contains(text) Then Return s
        Next
        Return Nothing
    End Function

    ''' <summary>A plain message of this sender, Message-ID and subject (in the form of MailEngine.Mail).</summary>
    Public Shared Function Letter(ByVal from As String, ByVal id As String, ByVal subject As String) As String
        Return MailEngine.Mail(id, subject, 2).Replace("From: ann@test.local", "From: " & from)
    End Function

    ''' <summary>
    ''' The client open with a POP/SMTP account "Pop" (user ft2pop) and an IMAP/SMTP account "Imap"
    ''' (user ft2imap) whose Drafts, Sent and Trash folders are set: on the first call the client
    ''' starts on an empty mail folder of the card, without accounts, and they are added as the
    ''' user adds them.
    ''' </summary>
    Public Shared Sub Ready()
        If bReady Then Return
        RunServers("start")
        If Directory.Exists(MailRoot) Then Directory.Delete(MailRoot, True)
        Call New Email.Tools.Settings().Save(Pronto.Strings.Pathes.User & "\EmailAccountsDataAndSettings.xml")
        Ui.Post(Sub() ProntoShell.Shell.Open("Email Client"))
        Ui.Answer("Yes")
        Ui.Answer("OK")
        Assert.True(Ui.WaitFor(Function() Dialog("formAccounts").Visible), "accounts form " & Ui.TakeOutput())
        Press(Dialog("formAccounts"), "btnAdd")
        EnterAccount("Pop", "ft2pop", False)
        Press(Dialog("formAccounts"), "btnAdd")
        EnterAccount("Imap", "ft2imap", True)
        Press(Dialog("formAccounts"), "btnOK")
        Ui.Answer("OK")
        ' The account's IMAP folders are listed, the default ones created; the folder roles are then
        ' asked for when the user comes back to the client.
        Dim adv As Form = Dialog("formAdvIMAPSettings")
        Assert.True(Ui.WaitFor(Function() frmDirectEmailClient.listofShownForms.Contains(adv.Name), 60000), "IMAP folders form " & Ui.TakeOutput())
        Activate()
        Assert.True(Ui.WaitFor(Function() adv.Visible), "IMAP folders form shown")
        Ui.Run(Sub()
                   Dim sent As ListBox = DirectCast(Cal.Member(adv, "lstFoldersForSent"), ListBox)
                   sent.SelectedIndex = sent.FindStringExact("Sent")
               End Sub)
        Press(adv, "btnOK")
        bReady = True
    End Sub

End Class

''' <summary>Stops the mail servers of the e-mail client's tests when they are done.</summary>
Public Class FT2MailServers
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        FT2Mail.RunServers("stop")
    End Sub
End Class
