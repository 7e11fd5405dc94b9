' Builds a key file for one Dropbox account. The user picks a display name and a target folder,
' and the form gets an OAuth authorize URL from DropboxAuthorization and loads it into WB_1. After
' the user allows access, it exchanges the token and writes the name plus an encrypted block into
' a file in that folder. MI_UseBrowserWindow picks one of two modes. In automatic mode,
' WB_1_DocumentCompleted fills and submits the login form, clicks allow and retries createKeyfile.
' In manual mode, the user works in the visible browser while Timer1 polls createKeyfile whenever
' the browser has focus. Form1_Load must run first, because it creates strings and dropboxAuth,
' which every handler uses.
Imports System.IO
Imports Evvelio.Net.Storage.Dropbox
Imports Evvelio.Net.OAuth

Public Class main

    'App_Key for the Pronto! Dropbox-Manager
    Private Const APP_KEY As String = "YOUR_DROPBOX_APP_KEY"
    Private Const APP_SECRET As String = "YOUR_DROPBOX_APP_SECRET"
    ''' <summary>
    ''' Prefix that KeyFileName puts in front of the trimmed display name.
    ''' </summary>
    Private Const _KeyFileName As String = "ProntoDropbox_"
    Private Const _KeyFileExtension As String = "pkey"

    'Objects needed to access the dropbox
    Private token As OAuthToken = Nothing
    ''' <summary>
    ''' Created in Form1_Load only after readXML, so a culture from the language file reaches the
    ''' Dropbox pages.
    ''' </summary>
    Private dropboxAuth As DropboxAuthorization

    'Support class for strings
    Private strings As clsStrings

    '0... initial status
    '1... login email/passw.
    '2... login/fetching keydata
    '20... file created
    '21... logout
    '30... error
    Private status As Integer = 0

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        'suchen der Sprach-Datei
        '1. localize/LCID.xml
        '2. localize/1033.xml (ENGLISH-language)
        '3. Fileystem.Directory->localize/*.xml
        Dim LCID As Integer = 0
        Dim fname As String
        Try
            ' For example, a de-DE user interface has LCID 1031, so localize/1031.xml is tried
            ' first.
            LCID = System.Globalization.CultureInfo.CurrentUICulture.LCID
        Catch ex As Exception
            ' With 0 the culture file check is skipped and the search starts at 1033.xml.
            LCID = 0
        End Try
        fname = ""
        If LCID <> 0 AndAlso System.IO.File.Exists("localize/" & LCID.ToString & ".xml") Then
            fname = "localize/" & LCID.ToString & ".xml"
        ElseIf System.IO.File.Exists("localize/1033.xml") Then
            fname = "localize/1033.xml"
        ElseIf Directory.Exists("localize") Then
            ' Reached when neither file exists; without a localize folder relative to the working
            ' directory the built-in texts stay.
            Dim FL As FileInfo() = New DirectoryInfo("localize").GetFiles("*.xml")
            ' Only the first file GetFiles returns is used; any other xml files are ignored.
            If FL.Length > 0 Then fname = FL(0).FullName
        End If

        ' If no file was found, the clsStrings defaults stay and the control captions keep their
        ' designer texts.
        strings = New clsStrings
        If fname <> "" Then
            strings.readXML(fname, Me)
        End If

        dropboxAuth = New DropboxAuthorization(APP_KEY, APP_SECRET, strings.culture)
        ' Puts the caret at the start of the help text so nothing in it shows as selected.
        TB_Help.Focus()
        TB_Help.Select(0, 0)
    End Sub

    Private Sub main_Shown(sender As Object, e As System.EventArgs) Handles Me.Shown
        ' Sets the help text and which controls show, from the current MI_UseBrowserWindow.Checked
        ' value.
        updateVisability()
    End Sub

#Region "MENUE"
    Private Sub BT_Exit_Click(sender As System.Object, e As System.EventArgs) Handles BT_Exit.Click
        Me.Close()
    End Sub

    Private Sub MI_UseBrowserWindow_Click(sender As System.Object, e As System.EventArgs) Handles MI_UseBrowserWindow.Click
        ' Reapplies the layout from the item's current Checked state.
        updateVisability()
    End Sub

    Private Sub MI_Exit_Click(sender As System.Object, e As System.EventArgs) Handles MI_Exit.Click
        Me.Close()
    End Sub
#End Region

#Region "Dialog-Struktur"
    Private Sub BT_Browse_Click(sender As System.Object, e As System.EventArgs) Handles BT_Browse.Click
        Dim p As String
        With DLG_Browse
            ' A file that does not exist yet is accepted, because only the folder of the chosen
            ' name is kept.
            .CheckFileExists = False
            .CheckPathExists = True
            .CreatePrompt = False
            p = TB_Path.Text
            If Directory.Exists(p) Then .InitialDirectory = p
            .Filter = strings.DLG_Browse_Filter
            .Title = strings.DLG_Browse_Title
            ' Prefills the current key file name, so the user normally just picks a folder.
            .FileName = KeyFileName()
            .ShowDialog()
        End With
    End Sub

    Private Sub DLG_Browse_FileOk(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles DLG_Browse.FileOk
        Dim p As String
        ' Only the folder goes into TB_Path. The file name typed in the dialog is dropped, because
        ' KeyFileName always rebuilds it from TB_Name.
        p = Path.GetDirectoryName(DLG_Browse.FileName)
        If Directory.Exists(p) Then
            TB_Path.Text = p
        Else
            MessageBox.Show(strings.DLG_Browse_InvalidPath)
        End If
    End Sub
#End Region

#Region "Ab hier beginnt der Code fÃ¼r das automatisierte Erstellen des Schlüssel"
    Private Sub BT_StartWebbrowser_Click(sender As System.Object, e As System.EventArgs) Handles BT_StartWebbrowser.Click
        ' False means manual mode: the browser stays visible and Timer1 polls.
        Start(False)
    End Sub

    Private Sub BT_CreateKeyfile_Click(sender As System.Object, e As System.EventArgs) Handles BT_CreateKeyfile.Click
        Start(True)
    End Sub

    ''' <summary>
    ''' For a name of "  Home  ", this gives the prefix followed by "Home.pkey".
    ''' </summary>
    Private Function KeyFileName() As String
        Dim nm As String = TB_Name.Text.Trim
        Return _KeyFileName & nm & ".pkey"
    End Function

    ''' <summary>
    ''' After input passes, TB_Name and TB_Path are locked, so the file name checked here is the one
    ''' createKeyfile writes later.
    ''' </summary>
    Private Sub Start(ByVal auto As Boolean)
        If checkUserInput() Then
            TB_Name.ReadOnly = True
            TB_Path.ReadOnly = True
            WB_1.Visible = Not auto

            Dim Err As Integer = 0
            Try
                ' Any failure to build the URL, for example with no server connection, ends up in
                ' the Err = 1 message instead of loading a page.
                WB_1.Url = dropboxAuth.BuildAuthorizeUri(token)
            Catch ex As Exception
                Err = 1
            End Try

            If Err = 1 Then
                TB_Info.Visible = True
                Info(strings.Info_NoServerConnection)
            ElseIf auto Then
                TB_Info.Visible = True
                Info(strings.Info_RequestingServer)
            Else
                ' Only the manual path starts polling. In automatic mode, the DocumentCompleted
                ' events drive the flow.
                Timer1.Enabled = True
                TB_Info.Visible = False
                WB_1.Focus()
            End If
        End If

        ' Reset on every call, so the automatic flow in WB_1_DocumentCompleted starts again at the
        ' login step.
        status = 0
    End Sub


    Private Sub Info(ByVal str As String)
        TB_Info.Text = str
        ' Focus also moves to TB_Info, which brings the new text into view.
        TB_Info.Focus()
    End Sub

    ''' <summary>
    ''' Runs the checks in order. Each later check runs only while err is still 0, so the first
    ''' failing check chooses the message and the focused field. Returns True only when all checks
    ''' pass.
    ''' </summary>
    Private Function checkUserInput() As Boolean
        'Reaktion auf Code
        Dim err As Integer = 0
        Dim c As Char

        'NAme kontrollieren
        Dim nm As String = TB_Name.Text.Trim
        ' "My Box-1" passes with 8 characters. "a/b" fails on "/", and a name of 21 characters
        ' fails on length.
        If nm.Length = 0 OrElse nm.Length > 20 Then
            err = 1
        Else
            For Each c In nm
                If Char.IsLetterOrDigit(c) = False AndAlso " _-".IndexOf(c) < 0 Then
                    err = 1
                End If
            Next
        End If

        'Versuchen, das Keyfile anzulegen
        If err = 0 Then
            ' Checks that the folder is writable by creating and deleting the real target file. An
            ' existing key file with that name is deleted here, before any token is fetched.
            Dim fname As String = TB_Path.Text & "/" & KeyFileName()
            If File.Exists(fname) Then
                Try
                    File.Delete(fname)
                Catch ex As Exception
                    err = 2
                End Try
            End If

            If err = 0 Then
                Try
                    Dim f As FileStream
                    f = File.Create(fname, 200)
                    f.Close()
                    File.Delete(fname)
                Catch ex As Exception
                    err = 2
                End Try
            End If
        End If

        'Email + Passwort kontrollieren, wenn automatisch
        If err = 0 And MI_UseBrowserWindow.Checked = False Then
            If TB_Email.Text.Trim = "" Then
                err = 3
            ElseIf TB_PassWord.Text.Trim = "" Then
                err = 4
            End If
        End If

        '2. Fehlermeldung geben und Focus setzen
        If err <> 0 Then
            Dim Str As String = ""
            Select Case err
                Case 1
                    Str = strings.Err_InvalidName
                    TB_Name.Focus()
                    TB_Name.SelectAll()
                Case 2
                    Str = strings.Err_InvalidPath
                    TB_Path.Focus()
                Case 3
                    Str = strings.Err_InvalidEmail
                    TB_Email.Focus()
                Case 4
                    Str = strings.Err_InvalidPW
                    TB_PassWord.Focus()
            End Select
            MessageBox.Show(Str)
            Return False
        End If
        Return True
    End Function


    Private Sub updateVisability()
        ' v is True in automatic mode. It shows the email, password and info fields and hides the
        ' browser button.
        Dim v As Boolean = Not MI_UseBrowserWindow.Checked
        If v Then
            TB_Help.Text = strings.TB_HelpAuto
        Else
            TB_Help.Text = strings.TB_HelpManual
        End If

        L_Email.Visible = v
        TB_Email.Visible = v
        L_PW.Visible = v
        TB_PassWord.Visible = v
        BT_CreateKeyfile.Visible = v
        L_Info.Visible = v
        TB_Info.Visible = v
        BT_StartWebbrowser.Visible = Not v

        ' The browser can be reached with Tab only in manual mode, where the user types into it.
        WB_1.TabStop = Not v
    End Sub
#End Region

#Region "Ab hier beginnt der Code fÃ¼r die normalen Interaktion"
    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick
        '1. Timer verkÃ¼rzen
        Timer1.Interval = 2000 'alle 2 Sekunden

        '2. Wenn Fenster nicht markiert ist: weiter warten
        If WB_1.ContainsFocus = False Then Return


        '3. Versuchen die Keydatei anzulegen
        '4. Wenn keydatei angelegt wurde: Fenster weg damit, Datei anlegen und Info anzeigen
        Dim sKeyFile = createKeyfile()
        If sKeyFile <> "" Then
            MessageBox.Show(strings.Info_FileCreated.Replace("_FILE_", sKeyFile))
        End If


    End Sub


    Private Sub WB_1_DocumentCompleted(sender As System.Object, e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WB_1.DocumentCompleted
        If MI_UseBrowserWindow.Checked Then Exit Sub
        If WB_1.Document.Domain = "www.dropbox.com" Then

            Dim e1, e2, e3, e4 As HtmlElement
            Dim s As String = WB_1.Document.Url.AbsolutePath

            ' On the login page, status 0 means this is the first visit, so the form is filled and
            ' submitted. status 1 means the page came back after a submit, which is shown as a
            ' failed login.
            If s = "/login" Then
                If status = 0 Then
                    Dim login_email As HtmlElement = Nothing
                    Dim login_Passwort As HtmlElement = Nothing
                    Dim login_Button As HtmlElement = Nothing
                    ' All three login inputs must be found by id; otherwise nothing is submitted
                    ' and status stays 0.
                    For Each e1 In WB_1.Document.Body.All
                        If e1.TagName = "INPUT" Then
                            Select Case e1.Id
                                Case "login_email" : login_email = e1
                                Case "login_password" : login_Passwort = e1
                                Case "login_submit" : login_Button = e1
                            End Select
                        End If
                    Next
                    If login_email IsNot Nothing AndAlso login_Passwort IsNot Nothing AndAlso login_Button IsNot Nothing Then
                        Info(strings.Info_LoggingIn)
                        status = 1
                        login_email.OuterHtml = "<INPUT value=""" & System.Net.WebUtility.HtmlEncode(TB_Email.Text.Trim) & """" & login_email.OuterHtml.Substring(6)
                        ' The password is not trimmed, unlike the email, so its spaces are sent as
                        ' typed.
                        login_Passwort.OuterHtml = "<INPUT value=""" & System.Net.WebUtility.HtmlEncode(TB_PassWord.Text) & """" & login_Passwort.OuterHtml.Substring(6)
                        login_Button.InvokeMember("click")
                    End If

                ElseIf status = 1 Then
                    Info(strings.Info_LoginFailed)
                End If

            ElseIf s = "/1/oauth/authorize" Then
                ' status 0 also applies here, for when the session is already logged in and the
                ' login page is skipped.
                If status = 1 Or status = 0 Then
                    Dim allow_access As HtmlElement = Nothing
                    For Each e1 In WB_1.Document.Body.All
                        If e1.TagName = "INPUT" Then
                            Select Case e1.Name
                                Case "allow_access" : allow_access = e1
                            End Select
                        End If
                    Next

                    If allow_access IsNot Nothing Then
                        Info(strings.Info_FetchingKeydata)
                        status = 2
                        ' After the click, createKeyfile is tried up to 11 times with a 500 ms
                        ' sleep after each try. That is at most about 5.5 s of waiting on the UI
                        ' thread.
                        allow_access.InvokeMember("click")

                        Dim sKeyFile As String
                        Dim c As Integer = 0
                        'Versuche bis zu 11 x 500 ms zu machen
                        For c = 0 To 10
                            sKeyFile = createKeyfile()
                            If sKeyFile <> "" Then
                                Info(strings.Info_FileCreated.Replace("_FILE_", sKeyFile))
                                status = 20
                                Exit For
                            End If
                            System.Threading.Thread.Sleep(500)
                        Next

                        ' If none of the tries gave a file, status becomes 30, so later loads of
                        ' this page do nothing.
                        If status <> 20 Then
                            Info(strings.Info_CouldntCreate)
                            status = 30
                        End If

                    End If

                ElseIf status = 20 Then
                    ' On a new load of the authorize page after the file was written, the link
                    ' whose markup starts with an href to /logout is clicked once. status 21 stops
                    ' any further clicks.
                    Dim logout_Link As HtmlElement = Nothing

                    For Each e1 In WB_1.Document.Body.All
                        If e1.TagName = "A" Then
                            If e1.OuterHtml.StartsWith("<A href=""/logout") Then
                                logout_Link = e1
                            End If
                        End If
                    Next

                    If logout_Link IsNot Nothing Then
                        status = 21
                        logout_Link.InvokeMember("click")
                    End If
                End If
            End If
        End If

        ' Keeps TB_Info focused after every page load, so the browser does not keep focus.
        TB_Info.Focus()
    End Sub

    ''' <summary>
    ''' Returns the full path of the written file, or "" if any step throws.
    ''' </summary>
    Private Function createKeyfile() As String
        Dim f As FileStream = Nothing
        Try
            'Fetch Tokens
            token = dropboxAuth.RequestAccessToken(token)
            Timer1.Enabled = False

            'Prepare Filename
            Dim sContent As String
            Dim c As Char

            Dim fname As String = TB_Path.Text
            ' Adds a backslash only when it is missing, so "C:\Keys" and "C:\Keys\" give the same
            ' path.
            If Not fname.EndsWith("\") Then fname = fname & "\"
            fname = fname & KeyFileName()

            If File.Exists(fname) Then
                Try
                    File.Delete(fname)
                Catch ex As Exception
                    'DO NOTHING
                End Try
            End If
            f = File.Create(fname, 200)

            ' The first line is the plain name followed by CRLF. After it comes one AESEncrypt
            ' result over five CRLF-separated lines: the marker, the two app values, the token and
            ' its secret.
            sContent = TB_Name.Text.Trim & vbCr & vbLf
            sContent = sContent & Encryption.AESEncrypt("VALID_KEYFILE" & vbCr & vbLf & "YOUR_DROPBOX_APP_KEY" & vbCr & vbLf & "YOUR_DROPBOX_APP_SECRET" & vbCr & vbLf & token.Token & vbCr & vbLf & token.Secret)
            For Each c In sContent
                ' Each character becomes one byte (ISO 8859-1); a character above U+00FF, which the
                ' name check lets through, has no such byte and is written as "?".
                f.WriteByte(CByte(If(AscW(c) > 255, AscW("?"c), AscW(c))))
            Next
            f.Close()
            ' A non-empty result is what ends the retry loop and the manual poll message.
            Return fname

        Catch ex As Exception
            ' A failed write closes the file, so a retry can delete and create it again.
            If f IsNot Nothing Then f.Close()
            Return ""
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Holds every text the form shows. The German and English field values are the defaults, and
    ''' readXML overwrites them from a language file.
    ''' </summary>
    Private Class clsStrings
        'von Hand setzen
        Public culture As String = "de-DE"

        'text
        Public TB_HelpAuto As String = "Help automated"
        Public TB_HelpManual As String = "Help manual"

        'Dialog
        Public DLG_Browse_Filter As String = "Schlüsseldateien (*.pkey)|*.pkey|Alle Dateien (*.*)|*.*"
        Public DLG_Browse_Title As String = "Speicherort wählen"
        Public DLG_Browse_InvalidPath As String = "Bitte einen gültigen Speicherort auswählen!"

        'Infohinweise
        Public Info_RequestingServer As String = "Anfrage an DropBox-Server läuft..."
        ''' <summary>
        ''' _FILE_ is replaced with the written path before the text is shown.
        ''' </summary>
        Public Info_FileCreated As String = "Schlüsseldatei _FILE_ wurde erstellt!"
        Public Info_LoggingIn As String = "Anmeldung wird durchgeführt..."
        Public Info_LoginFailed As String = "Anmeldung fehlgeschlagen: Bitte überprüfen Sie Email und Passwort!"
        Public Info_FetchingKeydata As String = "DropBox.com erzeugt Schlüsseldaten..."
        Public Info_CouldntCreate As String = "Fehler: Schlüsseldatei konnte nicht erstellt werden!"
        Public Info_NoServerConnection As String = "Fehler: Verbindung mit Dropbox-Server konnte nicht hergestellt werden!"

        'Fehler
        Public Err_InvalidName As String = "Bitte einen gültigen Namen eingeben! Erlaubt sind alphanumerische Zeichen, " & _
                                        "Leerzeichen, Bindestrich und Unterstrich. Maximale Länge: 20 Zeichen."
        Public Err_InvalidPath As String = "Datei kann nicht angelegt werden! Bitte überprüfen Sie den Pfad!"
        Public Err_InvalidEmail As String = "Bitte eine gültige Email eingeben!"
        Public Err_InvalidPW As String = "Bitte ein gültiges Passwort eingeben!"


        'Funktion zum Konfiguriert der Texte
        Public Sub readXML(ByVal fname As String, ByVal f As main)
            Dim langFile As New localization
            langFile.OpenConfigInfo(fname)

            'Menu
            f.MI_File.Text = langFile.GetOrInitString("controls", "MI_File", "File")
            f.MI_Exit.Text = langFile.GetOrInitString("controls", "MI_Exit", "Exit")
            f.MI_Settings.Text = langFile.GetOrInitString("controls", "MI_Settings", "Settings")
            f.MI_UseBrowserWindow.Text = langFile.GetOrInitString("controls", "MI_UseBrowserWindow", "Use Browser Window")

            'Labels
            f.L_Name.Text = langFile.GetOrInitString("controls", "L_Name", "Name shown on Pronto for this Dropbox-Account:")
            f.L_Path.Text = langFile.GetOrInitString("controls", "L_Path", "Path where the keyfile will be stored on this computer:")
            f.L_Email.Text = langFile.GetOrInitString("controls", "L_Email", "Email of your Dropbox-account:")
            f.L_PW.Text = langFile.GetOrInitString("controls", "L_Password", "Password of your Dropbox-account:")
            f.L_Info.Text = langFile.GetOrInitString("controls", "L_Info", "Info:")

            'Buttons
            f.MI_UseBrowserWindow.Text = langFile.GetOrInitString("controls", "MI_UseBrowserWindow", "use a browser-window to login")
            f.BT_Browse.Text = langFile.GetOrInitString("controls", "BT_browse", "Browse")
            f.BT_CreateKeyfile.Text = langFile.GetOrInitString("controls", "BT_CreateKeyfile", "create keyfile")
            f.BT_StartWebbrowser.Text = langFile.GetOrInitString("controls", "BT_StartWebbrowser", "open browser-window")
            f.BT_Exit.Text = langFile.GetOrInitString("controls", "BT_Exit", "exit")


            'Die Werte für die Strings
            TB_HelpAuto = langFile.GetOrInitString("controls", "TB_HelpAuto", TB_HelpAuto)
            TB_HelpManual = langFile.GetOrInitString("controls", "TB_HelpManual", TB_HelpManual)


            'Kultur einsetzen
            culture = langFile.GetOrInitString("Dropbox", "culture", culture)

            'Dialog
            DLG_Browse_Filter = langFile.GetOrInitString("DLG_Browse", "filter", DLG_Browse_Filter)
            DLG_Browse_Title = langFile.GetOrInitString("DLG_Browse", "title", DLG_Browse_Title)
            DLG_Browse_InvalidPath = langFile.GetOrInitString("DLG_Browse", "invalidPath", DLG_Browse_InvalidPath)

            'Infohinweise
            Info_RequestingServer = langFile.GetOrInitString("Info", "requestingServer", Info_RequestingServer)
            ' The replacement text should keep _FILE_, because only that marker gets the file
            ' path.
            Info_FileCreated = langFile.GetOrInitString("Info", "fileCreated", Info_FileCreated)
            Info_LoggingIn = langFile.GetOrInitString("Info", "loggingIn", Info_LoggingIn)
            Info_LoginFailed = langFile.GetOrInitString("Info", "loginFailed", Info_LoginFailed)
            Info_FetchingKeydata = langFile.GetOrInitString("Info", "fetchingKeydata", Info_FetchingKeydata)
            Info_CouldntCreate = langFile.GetOrInitString("Info", "couldntCreate", Info_CouldntCreate)
            Info_NoServerConnection = langFile.GetOrInitString("Info", "noSeverConnection", Info_NoServerConnection)

            'Fehler
            Err_InvalidName = langFile.GetOrInitString("Err", "invalidName", Err_InvalidName)
            Err_InvalidPath = langFile.GetOrInitString("Err", "invalidPath", Err_InvalidPath)
            Err_InvalidEmail = langFile.GetOrInitString("Err", "invalidEmail", Err_InvalidEmail)
            Err_InvalidPW = langFile.GetOrInitString("Err", "invalidPassword", Err_InvalidPW)
        End Sub
    End Class
End Class
