Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' The key tool's form as the user works it, with its language file localize/1033.xml, against the
''' Dropbox stand-in (stubs/servers/dropbox) on 127.0.0.1:10201.
''' </summary>
Public Class KeyToolTests
    Implements IDisposable

    ''' <summary>
    ''' A new GUID in N format (32 hex digits, no hyphens) keeps instances apart; the server stores
    ''' under Folder/box and the key files go straight into Folder, so the recursive delete in
    ''' Dispose removes both.
    ''' </summary>
    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "p016-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Server As Process
    Private ReadOnly Form As Form

    Public Sub New()
        ' When 007's web-service client has run in this process first, Mono's System.Web.Services has put
        ' the web configuration in place of this .config's; the key tool, a program of its own, reads its
        ' Dropbox addresses from the .config, so the program's configuration is put back.
        Dim manager As System.Type = System.Type.GetType("System.Configuration.ConfigurationManager, System.Configuration, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")
        ' ChangeConfigurationSystem is non-public and static; it is given a fresh
        ' ClientConfigurationSystem made through its non-public constructor, which the True
        ' argument of CreateInstance permits.
        manager.GetMethod("ChangeConfigurationSystem", BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, {Activator.CreateInstance(manager.Assembly.GetType("System.Configuration.ClientConfigurationSystem"), True)})
        Directory.CreateDirectory(Folder)
        ' The port and the app key and secret given here must match the probe below and the values
        ' the key-file test finds decrypted; the relative script path is resolved against the
        ' current directory before that is changed further down.
        Server = Process.Start(New ProcessStartInfo("/usr/bin/python3", "../stubs/servers/dropbox/dropbox.py --port 10201 --folder " & Folder & "/box --app YOUR_DROPBOX_APP_KEY YOUR_DROPBOX_APP_SECRET") With {.UseShellExecute = False, .RedirectStandardError = True})
        ' Reading stderr asynchronously keeps the redirected pipe drained so the server cannot
        ' block on a full buffer; no handler is attached, so the lines are dropped.
        Server.BeginErrorReadLine()
        ' the stand-in takes a moment to listen
        Assert.True(Ui.WaitFor(Function()
                                   ' A connection that opens and closes at once means the server
                                   ' listens; only SocketException counts as "not yet", any other
                                   ' error fails the constructor.
                                   Try
                                       Using c As New Sockets.TcpClient("127.0.0.1", 10201)
                                       End Using
                                       Return True
                                   Catch ex As Sockets.SocketException
                                       Return False
                                   End Try
                               End Function))
        ' The tool finds localize/ in the current folder, as when it is started in bin/.
        Dim here As String = Environment.CurrentDirectory
        ' Only the form's construction and Show run with the changed directory; it is set back
        ' right after.
        Environment.CurrentDirectory = AppDomain.CurrentDomain.BaseDirectory
        Form = Ui.Run(Function()
                          Dim f As New ProntoDropboxKey.main
                          f.Show()
                          Return CType(f, Form)
                      End Function)
        Environment.CurrentDirectory = here
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The form is closed before the server is killed, and WaitForExit lets the process end
        ' before its folder is deleted.
        Ui.Run(Sub() Form.Close())
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub

    Private Function Field(ByVal name As String) As Control
        ' Searching all children finds controls inside nested containers; the first match is used,
        ' and a name with no match throws IndexOutOfRangeException.
        Return Form.Controls.Find(name, True)(0)
    End Function

    Private Sub Type(ByVal name As String, ByVal text As String)
        Ui.Run(Sub() Field(name).Text = text)
    End Sub

    ''' <summary>Waits for the tool's message box, closes it and returns its text.</summary>
    Private Function Message(Optional ByVal timeoutMs As Integer = 10000) As String
        Dim box As Form = Nothing
        Assert.True(Ui.WaitFor(Function()
                                   ' The box is matched by its type name among all open forms and
                                   ' its text read from the private msgbox_text field; the timeout
                                   ' defaults to 10 seconds.
                                   box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm")
                                   Return box IsNot Nothing
                               End Function, timeoutMs), "no message box")
        Return Ui.Run(Function()
                          Dim text As String = CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                          box.Close()
                          Return text
                      End Function)
    End Function

    <Fact>
    Public Sub Starts_with_its_built_in_texts_where_there_is_no_localize_folder()
        ' An error of the start is kept here; without a handler Mono's forms end the interface thread.
        Dim errors As New List(Of Exception)
        Dim onError As New Threading.ThreadExceptionEventHandler(Sub(s, e) errors.Add(e.Exception))
        Dim here As String = Environment.CurrentDirectory
        Dim german As Form = Nothing
        Ui.Run(Sub() AddHandler Application.ThreadException, onError)
        ' Folder has no localize subfolder, so the form must fall back to its built-in texts,
        ' which are the German ones expected below.
        Environment.CurrentDirectory = Folder
        Try
            Ui.Run(Sub()
                       german = New ProntoDropboxKey.main
                       german.Show()
                   End Sub)
            Assert.Empty(errors)
            ' The constructor's English form is open as well, so the German form is checked
            ' through its own reference rather than through Field.
            Assert.Equal("Schlüsseldatei erzeugen", Ui.Run(Function() german.Controls.Find("BT_CreateKeyfile", True)(0).Text))
        Finally
            Environment.CurrentDirectory = here
            Ui.Run(Sub()
                       RemoveHandler Application.ThreadException, onError
                       If german IsNot Nothing Then german.Close()
                   End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub Refuses_an_empty_name_and_an_empty_password()
        Type("TB_Name", "")
        ' The click goes through Ui.Post, not Ui.Run, and Message then waits for the box;
        ' StartsWith allows more text after the name warning.
        Ui.Post(Sub() CType(Field("BT_CreateKeyfile"), Button).PerformClick())
        Assert.StartsWith("Please enter a valid name!", Message())

        ' With name, path and e-mail filled in but no password ever set, the name check passes and
        ' the password check is the one that fails.
        Type("TB_Name", "Key 1")
        Type("TB_Path", Folder)
        Type("TB_Email", "user@example.org")
        Ui.Post(Sub() CType(Field("BT_CreateKeyfile"), Button).PerformClick())
        Assert.Equal("Please enter a valid password!", Message())
    End Sub

    <Fact>
    Public Sub Browse_puts_the_chosen_folder_into_the_path()
        Dim chosen As String = Directory.CreateDirectory(Path.Combine(Folder, "keys")).FullName
        Type("TB_Name", "Key 1")
        Type("TB_Path", Folder)
        Ui.Post(Sub() CType(Field("BT_Browse"), Button).PerformClick())
        Dim dialog As Object = Nothing
        Assert.True(Ui.WaitFor(Function()
                                   ' The dialog is read from the form's private _DLG_Browse field
                                   ' on each poll; the wait ends once a second form, the dialog,
                                   ' is open.
                                   dialog = Form.GetType().GetField("_DLG_Browse", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form)
                                   Return Application.OpenForms.Count > 1
                               End Function))
        Ui.Run(Sub()
                   Dim member = Function(n As String) GetType(FileDialog).GetField(n, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)
                   ' The file name box is prefilled from TB_Name as ProntoDropbox_<name>.pkey; a
                   ' full path under Folder/keys is typed in and confirmed through FileDialog's
                   ' private fields, and TB_Path must then hold just that folder.
                   Assert.Equal("ProntoDropbox_Key 1.pkey", CType(member("fileNameComboBox"), ComboBox).Text)
                   CType(member("fileNameComboBox"), ComboBox).Text = Path.Combine(chosen, "ProntoDropbox_Key 1.pkey")
                   CType(member("openSaveButton"), Button).PerformClick()
               End Sub)
        Assert.True(Ui.WaitFor(Function() Field("TB_Path").Text = chosen))
    End Sub

    ''' <summary>The name heads the file, one byte a character; a letter above U+00FF is written as "?".</summary>
    <Theory>
    <InlineData("Key 1", "Key 1")>
    <InlineData("Ключ 1", "???? 1")>
    Public Sub Writes_the_key_file_encrypted_once_the_user_allowed_access(ByVal name As String, ByVal firstLine As String)
        Type("TB_Name", name)
        Type("TB_Path", Folder)
        Ui.Run(Sub()
                   ' The browser-window setting is switched on through the Settings menu before
                   ' BT_StartWebbrowser is clicked; afterwards the form's private token field
                   ' holds the OAuth token the post below sends.
                   Dim settings = CType(Form.MainMenuStrip.Items("MI_Settings"), ToolStripMenuItem)
                   settings.DropDownItems("MI_UseBrowserWindow").PerformClick()
                   CType(Field("BT_StartWebbrowser"), Button).PerformClick()
               End Sub)
        ' The user allows access on the page the browser window shows (Mono's WebBrowser shows none).
        Dim token As Object = Ui.Run(Function() Form.GetType().GetField("token", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form))
        Dim browser As New WebClient
        ' Posting allow_access=Allow with that token to the server's authorize page does what the
        ' user's click would.
        browser.UploadString("http://127.0.0.1:10201/1/oauth/authorize", "oauth_token=" & CType(token, Evvelio.Net.OAuth.OAuthToken).Token & "&allow_access=Allow")

        Dim file As String = Path.Combine(Folder, "ProntoDropbox_" & name & ".pkey")
        ' The expected message joins Folder and the file name with a backslash, while the file is
        ' opened through Path.Combine; the wait is 20 seconds instead of the default 10.
        Assert.Equal("Key file " & Folder & "\ProntoDropbox_" & name & ".pkey has been created!", Message(20000))
        Dim lines As String() = IO.File.ReadAllLines(file)
        Assert.Equal(firstLine, lines(0))
        ' The second line is Base64: its first 16 bytes are the IV and the rest is the ciphertext.
        Dim data As Byte() = Convert.FromBase64String(lines(1))
        Dim password = GetType(ProntoDropboxKey.Encryption).GetField("C_PASSWORD", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing)
        ' The key is the 16-byte MD5 hash of the UTF-8 bytes of the private constant C_PASSWORD,
        ' so RijndaelManaged with its default 128-bit block, CBC mode and PKCS7 padding decrypts
        ' as AES-128.
        Dim aes As New RijndaelManaged With {.Key = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(CStr(password))), .IV = data.Take(16).ToArray()}
        Dim plain As String = Encoding.UTF8.GetString(aes.CreateDecryptor().TransformFinalBlock(data, 16, data.Length - 16))
        ' The plain text holds CRLF-separated values: VALID_KEYFILE, the app key and secret the
        ' server was started with, then two values of exactly 16 characters each.
        Dim values As String() = plain.Split({vbCrLf}, StringSplitOptions.None)
        Assert.Equal({"VALID_KEYFILE", "YOUR_DROPBOX_APP_KEY", "YOUR_DROPBOX_APP_SECRET"}, values.Take(3).ToArray())
        Assert.Equal(16, values(3).Length)
        Assert.Equal(16, values(4).Length)
    End Sub
End Class
