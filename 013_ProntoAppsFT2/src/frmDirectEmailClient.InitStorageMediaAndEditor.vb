' Connects the email client form to its mail storage media and to the host editor. Startup goes
' through HandleMailClientStart, reached from the app menu or a mailto request. It waits for the
' storage directory, probes whether it is writable, asks the storage handler for the card state
' and passes that state to HandleStorageMediaState, which builds the MailClient and then asks for
' accounts or loads folders; dialog callbacks carry the flow on after each prompt. Insert and
' remove notifications rerun the same state handling or shut down through ExitApplication. Shared
' state includes oMailClient, the pending mailto pair bMailToAvailable and sMailToLine, and
' openEmailsList, which maps editor files back to open emails so editor menu, send, reply and
' close act on the foreground email.
Option Strict Off
Option Explicit On

Imports System.Threading.Thread
Imports Pronto

Partial Public Class frmDirectEmailClient
    Inherits System.Windows.Forms.Form

#Region "Application status and handle insert / remove storage media"

    ''' <summary>
    ''' Probes writability by creating a uniquely named empty file in the mail storage root and
    ''' deleting it again. Only an IOException marks the media read-only; other exception types
    ''' propagate to the caller.
    ''' </summary>
    Public Function CheckIfStorageMediaIsReadOnly() As Boolean

        Dim bReadOnly As Boolean = False
        Dim oInputStream As System.IO.Stream = Nothing
        ' The GUID in "N" format gives 32 hex characters with no hyphens, so the probe name cannot
        ' collide with an existing mail file.
        Dim sFilePath As String = System.Guid.NewGuid().ToString("N") & ".tst"

        Try
            oInputStream = System.IO.File.Open(MailStorageMediaName() & "\" & sFilePath, IO.FileMode.Create, IO.FileAccess.ReadWrite)
            oInputStream.Close()

        Catch ex As System.IO.IOException
            bReadOnly = True

        End Try

        ' Cleanup runs whether or not the create succeeded, so a probe file never stays on
        ' writable media.
        If System.IO.File.Exists(MailStorageMediaName() & "\" & sFilePath) Then
            System.IO.File.Delete(MailStorageMediaName() & "\" & sFilePath)
        End If

        Return bReadOnly

    End Function



    ''' <summary>
    ''' Polls for the storage directory so that media inserted just before startup has time to be
    ''' recognized. An empty media name returns False at once, and so does any exception thrown by
    ''' the existence check.
    ''' </summary>
    Private Function IsMailStorageMediaAvailable() As Boolean

        Dim bDirectoryExists As Boolean = False
        Dim sDirectoryPath As String = MailStorageMediaName()

        'this should not be an issue, but for first MPE boot up
        If sDirectoryPath <> "" Then

            'we are waiting the drive to be recognized if it is not
            '50 * 10 miliseconds
            Dim iCounter As Integer = 50


            ' With the counter starting at 50, the directory is checked at counter values 50 down
            ' to 0, which is 51 checks with 50 sleeps of 10 ms, about half a second at most before
            ' giving up.
            While bDirectoryExists = False

                Try
                    If System.IO.Directory.Exists(sDirectoryPath) Then
                        bDirectoryExists = True
                        Exit While
                    End If

                Catch ex As Exception
                    Exit While
                End Try

                'the storage media is not recognized by the device
                If iCounter = 0 Then
                    Exit While
                End If

                'in case of a storage media inserted, 
                'giving some time for the device to recognize it
                Sleep(10)

                iCounter -= 1

            End While

        End If

        Return bDirectoryExists

    End Function

    ''' <summary>
    ''' Central dispatcher for the storage state. IS_NEW hands off to a dialog callback and returns.
    ''' The other states fall through to the shared tail, which exits, asks for an account, loads
    ''' folders or refreshes IMAP folders.
    ''' </summary>
    Private Sub HandleStorageMediaState(status As clsStorageMediaHandling.StorageMediaState)

        Dim bApplicationShouldExit As Boolean = False
        Dim bWaitForProcessInsertEvent As Boolean = False

        Select Case status

            Case clsStorageMediaHandling.StorageMediaState.IS_NEW
                StandardDialogs.MsgBox.Show(
                    localization.msg_WouldYouLikeToUseTheCurrentStorageCardForEmailData,
                    localization.msg_WouldYouLikeToUseTheCurrentStorageCardForEmailData,
                    StandardDialogs.MsgBox.enButtons.YesNo,
                    StandardDialogs.MsgBox.enDefaultBt.Button1,
                    AddressOf NewStorageCardMessageDone)

                ' Returning here skips the shared tail below, because NewStorageCardMessageDone
                ' does that follow-up once the user answers.
                Exit Sub

            Case clsStorageMediaHandling.StorageMediaState.AVAILABLE

                If oMailClient IsNot Nothing Then
                    'user cannot work with emails
                    'unless all acconts are loaded
                    mi_email_Send.Enabled = True
                    mi_email_Send_Later.Enabled = True
                    miMail.Enabled = True
                    tOperation.Enabled = True

                    ' A mailto request saved by EmailClient_MailTo is consumed here when the
                    ' client already exists; the Else branch consumes it inside
                    ' InternalEmailClientInit instead.
                    If bMailToAvailable Then
                        'add a new email
                        ProcessMailToLine(sMailToLine)
                    End If

                Else
                    'this should not be possible here, but just in case
                    If Not (InternalEmailClientInit()) Then
                        ShowApplicationCannotStartErrorMessage()
                        bApplicationShouldExit = True
                    End If
                End If

            Case clsStorageMediaHandling.StorageMediaState.HAS_CHANGED

                'this should not happen here, but just in case
                If Not (InternalEmailClientInit()) Then
                    ShowApplicationCannotStartErrorMessage()
                    bApplicationShouldExit = True
                End If

            Case clsStorageMediaHandling.StorageMediaState.IS_READONLY

                ShowReadOnlyErrorMessage()
                bApplicationShouldExit = True

        End Select

        ' The tail order matters: an exit wins, then a missing account, then an empty folder list
        ' (first load), and only a client with folders already listed gets an IMAP folder refresh.
        If bApplicationShouldExit Then

            ExitApplication()

        ElseIf oMailClient.accounts.Items.Count = 0 Then

            'if there are no email accounts, the user must add a new one
            ShowConfigureAccountsMessageAndForm()

        ElseIf lstFolders.Items.Count = 0 Then

            LoadAllFolders()

        Else

            UpdateListOfImapEmailFolders()

        End If


    End Sub

    ''' <summary>
    ''' Insert and remove events from the storage handler. Removal always shuts the client down, but
    ''' the error message is shown only when the application is active, so background instances exit
    ''' quietly.
    ''' </summary>
    Private Sub oStorageMediaHandling_StorageMediaNotify(ByVal path As String, ByVal inserted As Boolean) Handles oStorageMediaHandling.StorageMediaNotify

        If inserted Then
            'IF NO EMAIL CLIENT INFO DATA IS FOUND, THE RESPONSIBILITY IS IN CHECKCARD'S SUB THROUGH THE CALLBACK
            '-------------------------------------------------------------------------------------------------------------------------------
            'if the current application status is active,
            '     -  not active status is because the user can reorder the applications by insert / remove card
            If IsApplicationActive() Then
                ' CheckCard classifies the inserted card and the result goes through the same
                ' dispatcher used at startup.
                HandleStorageMediaState(oStorageMediaHandling.CheckCard)
            End If

        Else
            'if the current application status is active
            If IsApplicationActive() Then
                StorageCardErrorMessageShow()
            End If

            ' Passing True marks the exit as caused by media removal.
            ExitApplication(True)

        End If

    End Sub

    ''' <summary>
    ''' Callback for the new-card question. CreateDescriptionData runs only after a Yes because
    ''' AndAlso short-circuits; a No or a failed creation both exit.
    ''' </summary>
    Private Sub NewStorageCardMessageDone(ByVal DialogRes As System.Windows.Forms.DialogResult)

        If DialogRes = System.Windows.Forms.DialogResult.Yes AndAlso oStorageMediaHandling.CreateDescriptionData Then

            ' The client is created only if it does not exist yet; an existing client is reused
            ' and goes straight to the account check.
            If oMailClient Is Nothing AndAlso (InternalEmailClientInit() = False) Then
                ShowApplicationCannotStartErrorMessage()
                ExitApplication()
            Else

                If oMailClient.accounts.Items.Count = 0 Then
                    'if there are no email accounts, the user must add a new one
                    ShowConfigureAccountsMessageAndForm()
                Else
                    LoadAllFolders()

                    If bMailToAvailable Then
                        'add a new email
                        ProcessMailToLine(sMailToLine)
                    End If
                End If

            End If

        Else
            ExitApplication()
        End If


    End Sub

#End Region

#Region "Application Messages"

    Private Sub StorageCardErrorMessageShow()
        StandardDialogs.MsgBox.Show(
           localization.msg_EmailClientError_NoStorageCardFound_PleaseInsertTheStorageCardIfYouWantToUseTheEmailClient,
           localization.msg_EmailClientError_NoStorageCardFound_PleaseInsertTheStorageCardIfYouWantToUseTheEmailClient,
           StandardDialogs.MsgBox.enButtons.OK,
           StandardDialogs.MsgBox.enDefaultBt.Button2,
           Nothing)

    End Sub

    Private Sub ShowReadOnlyErrorMessage()

        Audio.ShutUp()

        StandardDialogs.MsgBox.Show(
            localization.msg_EmailClientError_TheStorageMediaIsReadOnly,
            localization.msg_EmailClientError_TheStorageMediaIsReadOnly,
            StandardDialogs.MsgBox.enButtons.OK,
            StandardDialogs.MsgBox.enDefaultBt.Button2,
            Nothing)

    End Sub

    Private Sub ShowApplicationCannotStartErrorMessage()

        Audio.ShutUp()

        StandardDialogs.MsgBox.Show(
            localization.msg_Error_ApplicationCannotStart_PleseCheckTheStorageMedia,
            localization.msg_Error_ApplicationCannotStart_PleseCheckTheStorageMedia,
            StandardDialogs.MsgBox.enButtons.OK,
            StandardDialogs.MsgBox.enDefaultBt.Button2,
            Nothing)

    End Sub

    Private Sub ShowMediaIsReadOnlyMessage()
        Dim msg As String = String.Format("{0} {1}", localization.msg_OperationFailed.Trim(), localization.msg_EmailClientError_TheStorageMediaIsReadOnly.Trim())
        Audio.ShutUp()
        StandardDialogs.MsgBox.Show(
            msg,
            msg,
            StandardDialogs.MsgBox.enButtons.OK,
            StandardDialogs.MsgBox.enDefaultBt.Button2,
            Nothing
        )
    End Sub

    ''' <summary>
    ''' Shows a status message now if the app is active; otherwise a non-persistent message is saved
    ''' in the lastStatusMessage fields and flagged with isShowLastStatusMessage so it can be shown
    ''' later.
    ''' </summary>
    Private Sub ShowMessageIfAppIsActive(sBRL As String, Optional sSPC As String = "", Optional bKeepItOpen As Boolean = False)

        ' Set before the active check, so the message box flag always matches the latest request
        ' even when nothing is shown.
        formMyMessageBox.bShownWhenOperationInProgress = bKeepItOpen

        If IsApplicationActive() Then
            If (sSPC <> "") Then
                ' Beeping is stopped only when there is spoken text to deliver.
                StopBeeping()
            End If
            formMyMessageBox.ShowText(sBRL, sSPC, bKeepItOpen)

        Else
            If Not bKeepItOpen Then
                lastStatusMessageBRL = sBRL
                lastStatusMessageSPC = sSPC
                isShowLastStatusMessage = True
            End If

        End If

    End Sub

#End Region


#Region "Initialization"

    ' Inside a form you just use your name for the var and put WithEvents after the Dim.
    Private WithEvents oMng As Pronto.AppManager
    ''' <summary>
    ''' The FormReader drives localization and raises the Braille and speech events handled in the
    ''' Form Reader region below.
    ''' </summary>
    Private WithEvents oFR As Pronto.FormReader
    Private WithEvents FL_ifc As Pronto.FormReader.clsFileListBox

    ''' <summary>
    ''' Localizes control captions first and then the localization string table, both from the same
    ''' sLocFile.
    ''' </summary>
    Private Sub Localize()
        oFR.LocalizeControls(sLocFile)
        oFR.LocalizeStrings(localization, sLocFile)
    End Sub

    ''' <summary>
    ''' One-time setup. It creates the app manager and form reader, registers the start menu entry
    ''' and moves the mail menu into the editor before localizing.
    ''' </summary>
    Private Sub InitializeProntoAppSpecific()

        oMng = New Pronto.AppManager(Me)
        oFR = New Pronto.FormReader(Me)

        oMng.AddMenuItem(sAppName, 0, 1000)

        Editor_InitializationCodeForEmail()

        Localize()


        ' Mail menus stay disabled until InternalEmailClientInit succeeds or the AVAILABLE state
        ' re-enables them.
        mi_email_Send.Enabled = False
        mi_email_Send_Later.Enabled = False
        miMail.Enabled = False


    End Sub

    '###################################################################################################################
    '###########################################   EMAIL CLIENT  SPECIFIC ##############################################
    '###################################################################################################################


#Region "Email client initialization"

    ''' <summary>
    ''' Builds the MailClient from the account settings file in the user path and the files under
    ''' the configured root directory. On failure oMailClient is reset to Nothing so every later
    ''' check treats the client as not initialized.
    ''' </summary>
    Private Function InternalEmailClientInit() As Boolean


        ' The localized system folder aliases go to MailClient in this fixed order: inbox, drafts,
        ' outbox, sent, deleted.
        Dim sSystemFolders() As String = {localization.Inbox_Alias,
                                      localization.Drafts_Alias,
                                      localization.Outbox_Alias,
                                      localization.SentItems_Alias,
                                      localization.DeletedItems_Alias}


        ' Beeping covers the construction time and is stopped on both the success and the failure
        ' path.
        StartBeeping()

        oMailClient = New DirectMailClient.MailClient(Pronto.Strings.Pathes.User & "\EmailAccountsDataAndSettings.xml",
                                                      DirectMailClient.EmailClientAppSettings.Instance.RootDirectoryPath & "EmailNameCounter.xml",
                                                      sSystemFolders,
                                                      localization.msg_Default, localization.msg_POP, localization.msg_IMAP,
                                                      DirectMailClient.EmailClientAppSettings.Instance.IMAPDataLifeInMinutes,
                                                      DirectMailClient.EmailClientAppSettings.Instance.RootDirectoryPath)


        If oMailClient Is Nothing OrElse oMailClient.folders Is Nothing Then

            oMailClient = Nothing

            StopBeeping()

            Return False

        Else

            mi_email_Send.Enabled = True
            mi_email_Send_Later.Enabled = True
            miMail.Enabled = True

            ' Forms are created only after a valid client exists, and before any pending mailto
            ' opens the new email form.
            InstanciateApplicationForms()

            StopBeeping()


            If bMailToAvailable Then
                'add a new email
                ProcessMailToLine(sMailToLine)
            End If


            Return True
        End If

    End Function

    Private Sub ShowConfigureAccountsMessageAndForm()

        StandardDialogs.MsgBox.Show(
            localization.msg_NoPOP3OrIMAPAccountsDefinedOrEnabled,
            localization.msg_NoPOP3OrIMAPAccountsDefinedOrEnabled,
            StandardDialogs.MsgBox.enButtons.OK,
            StandardDialogs.MsgBox.enDefaultBt.Button2,
            AddressOf ConfigureAccountsCallback)

    End Sub

    ''' <summary>
    ''' Folder loading does not start here; it starts in LoadingEmailsVolatileMessageDone once the
    ''' please-wait message closes.
    ''' </summary>
    Private Sub LoadAllFolders()

        StandardDialogs.MsgBox.ShowVolatile(localization.msg_PleaseWait_LoadingEmails, localization.msg_PleaseWait_LoadingEmails, 7000, AddressOf LoadingEmailsVolatileMessageDone)

    End Sub


    ''' <summary>
    ''' The dialog result is ignored. The folder list is rebuilt from scratch, local folders first,
    ''' and a failure there is fatal. IMAP folders for all accounts are requested only after the
    ''' local list is shown and the operation timer is running.
    ''' </summary>
    Private Sub LoadingEmailsVolatileMessageDone(ByVal DlgRes As System.Windows.Forms.DialogResult)

        lstFolders.Items.Clear()

        StartBeeping()

        If Not oMailClient.folders.LoadLocalFolders Then

            StopBeeping()

            ShowApplicationCannotStartErrorMessage()
            ExitApplication()

        Else

            ListLocalEmailFolders()

            StopBeeping()

            tOperation.Enabled = True
            oMailClient.folders.LoadAllImapFolders(oMailClient.accounts)

        End If

    End Sub

    ''' <summary>
    ''' Only OK opens the accounts form; any other result closes the client, because it cannot work
    ''' without an account.
    ''' </summary>
    Private Sub ConfigureAccountsCallback(ByVal dlgRes As System.Windows.Forms.DialogResult)
        If dlgRes = System.Windows.Forms.DialogResult.OK Then

            ShowAccountsForm()

        Else
            ExitApplication()
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Shuts the client down without disposing it: it drops any pending mailto, disables sending
    ''' and the operation timer, clears queued operations, closes open emails, hides every form
    ''' recorded in listofShownForms, marks the application inactive and hides the main form.
    ''' </summary>
    Private Sub ExitApplication(Optional ByVal bStorageMediaWasRemoved As Boolean = False)

        bMailToAvailable = False
        sMailToLine = ""
        mi_email_Send_Later.Enabled = False
        mi_email_Send.Enabled = False

        tOperation.Enabled = False

        If oMailClient IsNot Nothing Then

            If oMailClient.emailOperationsQueue IsNot Nothing Then
                oMailClient.emailOperationsQueue.Clear()
            End If

            'close edit mail and its' associated opened new/open messages
            'if the close email process needed user interaction will not be closed
            If CloseAllEmails() Then
                miMail.Enabled = False
            End If

            If listofShownForms IsNot Nothing AndAlso listofShownForms.Count > 0 Then

                ' Forms are matched by Name, so each entry in listofShownForms must equal the Name
                ' of one of these form instances to be hidden.
                For Each form As String In listofShownForms

                    Select Case form

                        Case formAccounts.Name
                            formAccounts.Hide()

                        Case formAccountSettings.Name
                            formAccountSettings.Hide()

                        Case formAdvIMAPSettings.Name
                            formAdvIMAPSettings.Hide()

                        Case formAttachments.Name
                            formAttachments.Hide()

                        Case formViewEmail.Name
                            formViewEmail.Hide()

                        Case formNewEmail.Name
                            formNewEmail.Hide()

                        Case formEmailFolder.Name
                            formEmailFolder.Hide()

                        Case formEmailFolders.Name
                            formEmailFolders.Hide()

                        Case formMyMessageBox.Name
                            formMyMessageBox.Hide()

                    End Select

                Next

            End If

            listofShownForms.Clear()

        Else

            miMail.Enabled = False

        End If

        SetApplicationStatus(False)


        Me.Hide()

    End Sub

#End Region


#Region "Application Status handling - methods used for Email Client webserver"

    ''' <summary>
    ''' Shared entry point for the menu click and for mailto requests. The form is made visible
    ''' before any dialog can appear.
    ''' </summary>
    Private Sub HandleMailClientStart()

        If Me.Visible = False Then
            Me.Show()
        Else
            Me.BringToFront()
        End If

        If Not IsMailStorageMediaAvailable() Then
            StorageCardErrorMessageShow()
            ExitApplication()
        Else
            ' Media other than the storage card counts as AVAILABLE without a card check; for
            ' example, a writable non-card path goes straight to AVAILABLE.
            Dim mediaState As clsStorageMediaHandling.StorageMediaState = clsStorageMediaHandling.StorageMediaState.AVAILABLE
            If MailStorageMediaName() = Pronto.Strings.Pathes.StorageCard Then
                mediaState = oStorageMediaHandling.CheckCard()
            End If

            ' The read-only probe overrides whatever state CheckCard returned, IS_NEW included, so
            ' a new read-only card leads to the read-only error and an exit.
            If CheckIfStorageMediaIsReadOnly() Then
                mediaState = clsStorageMediaHandling.StorageMediaState.IS_READONLY
            End If

            HandleStorageMediaState(mediaState)

        End If

    End Sub

    Private Sub oMng_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles oMng.On_MenuItemClick
        HandleMailClientStart()
    End Sub

#End Region

#Region "Form Reader"

    ''' <summary>
    ''' Changes Braille output: the message list loses its label, and the folder list shows folder
    ''' information appended to its label in place of its raw content.
    ''' </summary>
    Private Sub oFR_ON_BrailleOut(ByVal C As Pronto.FormReader.clsControl,
                                ByRef content As String,
                                ByRef label As String) Handles oFR.ON_BrailleOut

        If C.C Is txtEmailMessages Then
            label = ""
        ElseIf C.C Is lstFolders Then
            content = ""
            label = label & FolderInfoForBraille()
        End If

    End Sub


    ''' <summary>
    ''' After a menu is closed by the user, the current email line is spoken again if the message
    ''' list has focus.
    ''' </summary>
    Private Sub oFR_ON_MenuClosed(ByVal manually As Boolean) Handles oFR.ON_MenuClosed
        If manually Then
            If txtEmailMessages.Focused Then

                oFR.SpeechOut(EmailLineInfoForSpeech, True)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces spoken content for the message list and folder list. Focus messages and selection
    ''' changes keep the default speech.
    ''' </summary>
    Private Sub oFR_ON_SpeechOut(ByVal C As Pronto.FormReader.clsControl,
                                 ByRef content As String,
                                 ByRef label As String,
                                 ByRef ContentSpeechControl As Pronto.ParserControl) Handles oFR.ON_SpeechOut

        If C.C Is txtEmailMessages Then

            If Pronto.FormReader.IsFocusedElementMessage OrElse bSelectOrReverseSelectionCalled Then
                'notifications and error messages are not spoken loud
                'detected changes to the selection of the text
            Else

                ' While spelling, only the label is suppressed and the spelled content is kept.
                If ContentSpeechControl.IsSpelling Then
                    label = ""

                ElseIf content <> "" AndAlso
                        txtEmailMessages.Text <> localization.msg_LoadMoreMessages Then
                    content = EmailLineInfoForSpeech()
                End If
                label = ""
            End If

        ElseIf C.C Is lstFolders Then
            If Pronto.FormReader.IsFocusedElementMessage OrElse content = "" Then
            Else
                content = FolderInfoForSpeech()
            End If
        End If

        ' Reset on every call, so a selection change suppresses speech for just the next event.
        bSelectOrReverseSelectionCalled = False

    End Sub


#End Region

#Region "EMAIL CLIENT methods accessible to second instance of application"

    Public Sub ProcessMailToLine(ByVal MailTo As String)

        Dim aParameters() As String

        Dim newMailToSend As DirectMailClient.MailMessage
        'format :
        'MailTo:address&cc=address&bcc=address&subject=this%20is%20the%20subject&body=This%20is%20the%20Body

        bMailToAvailable = False

        ' The method exits when the client or the line is missing.
        If oMailClient Is Nothing OrElse MailTo = "" Then
            Exit Sub
        Else

            newMailToSend = New DirectMailClient.MailMessage()

            If MailTo.Length >= MailTo.IndexOf(":"c) + 1 Then

                'everything after :
                Dim sMailToValue As String = MailTo.Substring(MailTo.IndexOf(":"c) + 1)

                ' A value of one character or none is not parsed, and in that case sMailToLine is
                ' left as it is.
                If sMailToValue.Length > 1 Then

                    'available tokens
                    Dim token() As Char = New Char(1) {"&"c, "?"c}

                    'spliting the string info segments
                    '-----------------------------------------------------------------------
                    aParameters = sMailToValue.Split(token)

                    Dim sLine As String
                    Dim sCmdPart As String
                    Dim sValuePart As String


                    For Each sLine In aParameters

                        If sLine.IndexOf("=") > -1 Then

                            'there is a value 
                            sCmdPart = sLine.Substring(0, sLine.IndexOf("="))
                            sValuePart = sLine.Substring(sLine.IndexOf("=") + 1)

                            ' Only cc, bcc, body and subject are recognized; other names with a
                            ' value are ignored.
                            Select Case sCmdPart.ToLower

                                Case "cc"
                                    newMailToSend.cc = sValuePart

                                Case "bcc"
                                    newMailToSend.bcc = sValuePart

                                Case "body"
                                    newMailToSend.MessageBody = sValuePart

                                Case "subject"
                                    newMailToSend.subject = sValuePart

                            End Select

                        ElseIf sLine.IndexOf("@") > -1 Then
                            'this line contains a To: string, the destination
                            newMailToSend.toField &= sLine

                        End If
                        'other type of lines are not processed or accepted
                    Next


                    ' The new email opens with the default account as sender; with no accounts
                    ' only a message is shown.
                    If oMailClient.accounts.Items.Count > 0 Then

                        formNewEmail.NewEmail(newMailToSend, oMailClient.accounts.DefaultAccount,
                                              oMailClient.accounts, util.eNewEmailType.NewEmail,
                                              util.eReply.ToAll, DirectMailClient.EmailClientAppSettings.Instance.SendEmailsInRTFFormat, False)

                    Else
                        ShowNoAccountDefinedMessage()
                    End If

                    sMailToLine = ""

                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Entry point raised through the EmailClient mailto event. It stores the request and starts
    ''' the client, and one of the startup paths then calls ProcessMailToLine. An empty line is
    ''' ignored.
    ''' </summary>
    Public Sub EmailClient_MailTo(ByVal MailTo As String)
        If MailTo <> "" Then

            bMailToAvailable = True
            sMailToLine = MailTo

            HandleMailClientStart()
        End If
    End Sub


#End Region


    ''' <summary>
    ''' When a viewed email closes, its editor-backed entry is closed and dropped from
    ''' openEmailsList, then the info line of the selected folder is refreshed.
    ''' </summary>
    Private Sub formViewEmail_OnEmailClose(oOpenEmailData As util.OpenEmailInfo) Handles formViewEmail.OnEmailClose

        If oOpenEmailData.Editor_OpenMailParams IsNot Nothing Then
            CloseMessage(oOpenEmailData, False)
            openEmailsList.Remove(oOpenEmailData)
        End If

        Dim mf As DirectMailClient.MailFolder = SelectedMailFolder()

        If mf IsNot Nothing Then
            DisplayEmailInfoLine(mf.CurrentMailMessage, mf)
        End If
    End Sub

#Region "Editor MENU Integration"
    '#######################################################################################################################################
    '########################################################  EDITOR MENU INTEGRATION  ####################################################
    '#######################################################################################################################################

    Private Sub Editor_SetEmailSpecificMenuEntries(bEnabled As Boolean, bIsNewEmail As Boolean)
        mi_email_Reply.Enabled = bEnabled
        mi_email_ReplyToAll.Enabled = bEnabled
        mi_email_ReplyOnlyToSender.Enabled = bEnabled
        mi_email_Forward.Enabled = bEnabled

        mi_email_Header.Enabled = bEnabled
        mi_email_CloseEmail.Enabled = bEnabled
        mi_email_Save_A_Copy_To_File.Enabled = bEnabled

        ' When disabled, the seven email entries above are off and the send entries keep their
        ' current state.
        If Not bEnabled Then
            Exit Sub
        End If

        '-----------------------------------------------------------
        If bIsNewEmail Then
            mi_email_Forward.Enabled = False
            mi_email_Reply.Enabled = False
            mi_email_ReplyOnlyToSender.Enabled = False
            mi_email_ReplyToAll.Enabled = False
        Else
            mi_email_Forward.Enabled = True
            mi_email_Reply.Enabled = True
            mi_email_ReplyOnlyToSender.Enabled = True
            mi_email_ReplyToAll.Enabled = True
        End If

        '-----------------------------------------------------------
        If bIsNewEmail Then
            mi_email_Send.Enabled = True
            mi_email_Send_Later.Enabled = True
        Else
            mi_email_Send.Enabled = False
            mi_email_Send_Later.Enabled = False
        End If

        '-----------------------------------------------------------
        If bIsNewEmail Then
            mi_email_Save_A_Copy_To_File.Enabled = False
        Else
            mi_email_Save_A_Copy_To_File.Enabled = True
        End If

    End Sub

    ''' <summary>
    ''' Moves miMail from the form's own menu into the editor menu and subscribes to the editor and
    ''' mailto events. openEmailsList is created here, so this must run before any editor event
    ''' reaches the handlers below.
    ''' </summary>
    Public Sub Editor_InitializationCodeForEmail()

        MenuItem1.MenuItems.Remove(miMail)
        Editor.API.InsertMenuItem(miMail, sLocFile, "Mail_Editor_Menu")

        AddHandler Editor.API.On_ForegroundFileChanged, AddressOf Editor_ForegroundFileChanged
        AddHandler Editor.API.On_FileClosed, AddressOf Editor_FileClosed
        AddHandler Editor.API.Menu_FileClose_Click, AddressOf Editor_Menu_FileClose_Click

        AddHandler Applications.EmailClient.evMailto, AddressOf EmailClient_MailTo

        openEmailsList = New List(Of util.OpenEmailInfo)
    End Sub

    ''' <summary>
    ''' Menu entries are first set as for an existing email whenever any file is in the foreground;
    ''' if the file belongs to an open email, they are set again from that email's isNewEmail.
    ''' </summary>
    Private Sub Editor_ForegroundFileChanged(File As Editor.API.FileParameters)


        Dim bEmailFileSelected As Boolean = (Not (File Is Nothing))

        Editor_SetEmailSpecificMenuEntries(bEmailFileSelected, False)

        If openEmailsList.Count > 0 Then

            For Each eMail In openEmailsList

                If eMail.Editor_OpenMailParams Is File Then

                    ' Command mode status is not stored, so Editor_PreviousStatus keeps the last
                    ' editing status.
                    If File.Status <> Editor.API.FileParameters.enFileStatus.FF_CmdMode Then
                        eMail.Editor_PreviousStatus = File.Status
                    End If

                    Editor_SetEmailSpecificMenuEntries(True, eMail.isNewEmail)

                    Exit For
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Drops the closed file's email from openEmailsList. If that email was not in the neutral
    ''' state and the operation timer is running, the client form is brought back to front.
    ''' </summary>
    Private Sub Editor_FileClosed(File As Editor.API.FileParameters)

        If openEmailsList.Count = 0 Then
            Exit Sub
        End If

        With openEmailsList
            For i = 0 To .Count - 1
                If .Item(i).Editor_OpenMailParams Is File Then
                    If .Item(i).Editor_PreviousStatus <> Editor.API.FileParameters.enFileStatus.FF_Neutral Then
                        If tOperation.Enabled Then
                            Me.BringToFront()
                        End If
                    End If

                    ' Leaving the loop right after RemoveAt keeps the shrinking index range from
                    ' being reached.
                    .RemoveAt(i)

                    Exit For
                End If
            Next
        End With


    End Sub

    ''' <summary>
    ''' Handled is always set to True, even when the file belongs to no open email.
    ''' </summary>
    Private Sub Editor_Menu_FileClose_Click(File As Editor.API.FileParameters, ByRef Handled As Boolean)

        'just to take care the file is closed when selected from the menu
        For Each eMail In openEmailsList

            If eMail.Editor_OpenMailParams Is File Then

                CloseMessage(eMail, False)

                Exit For
            End If

        Next

        Handled = True

    End Sub

    ''' <summary>
    ''' Has no early exit, so the header form is shown for every list entry matching the foreground
    ''' file: the view form for received mail, the new email form for drafts.
    ''' </summary>
    Private Sub ShowHeaderForCurrentOpenMessage(Optional bForceFocusOnSubject As Boolean = False)

        For Each eMail In openEmailsList

            If eMail.Editor_OpenMailParams Is Editor.API.GetForegroundFile Then

                If eMail.isNewEmail = False Then
                    formViewEmail.Show(eMail, True, localization, bForceFocusOnSubject)
                Else
                    formNewEmail.Show(eMail, True, oMailClient.accounts, False, bForceFocusOnSubject)
                End If

            End If

        Next

    End Sub


    Private Sub mi_email_Header_Click(sender As System.Object, e As System.EventArgs) Handles mi_email_Header.Click
        ShowHeaderForCurrentOpenMessage()
    End Sub


    ''' <summary>
    ''' If the foreground editor file is an existing email, nothing is sent. If no open email is in
    ''' the foreground, a new email is created. Only a new email in the foreground is shown in the
    ''' new email form and sent, now or later depending on bSendLater.
    ''' </summary>
    Private Sub SendOperation(bSendLater As Boolean)

        Dim eMailForeground As util.OpenEmailInfo = Nothing
        Dim bOpenEmailSelected As Boolean = False

        If openEmailsList.Count > 0 Then

            For Each eMail In openEmailsList
                If eMail.Editor_OpenMailParams Is Editor.API.GetForegroundFile Then
                    bOpenEmailSelected = True

                    If Not eMail.isNewEmail Then
                        'sending can not be executed
                        Exit Sub

                    End If

                    eMailForeground = eMail
                    Exit For
                End If
            Next
        End If

        If bOpenEmailSelected = False Then
            CreateNewEmail(True)
        Else
            formNewEmail.Show(eMailForeground, False, oMailClient.accounts, False, False)

            formNewEmail.SendEmail(bSendLater, False)

        End If

    End Sub

    Private Sub mi_email_Send_Click(sender As System.Object, e As System.EventArgs) Handles mi_email_Send.Click
        SendOperation(False)

    End Sub

    Private Sub mi_email_Send_Later_Click(sender As System.Object, e As EventArgs) Handles mi_email_Send_Later.Click
        SendOperation(True)
    End Sub

    Private Sub mi_email_ReplyToAll_Click(sender As System.Object, e As EventArgs) Handles mi_email_ReplyToAll.Click
        ReplyCurrentOpenMessage(util.eReply.ToAll)
    End Sub

    Private Sub mi_email_Reply_Click(sender As System.Object, e As EventArgs) Handles mi_email_Reply.Click
        ReplyCurrentOpenMessage(util.eReply.OnlyTo_ReplyTo)
    End Sub

    Private Sub mi_email_ReplyOnlyToSender_Click(sender As System.Object, e As EventArgs) Handles mi_email_ReplyOnlyToSender.Click
        ReplyCurrentOpenMessage(util.eReply.OnlyToSender)
    End Sub

    Private Sub mi_email_Forward_Click(sender As System.Object, e As EventArgs) Handles mi_email_Forward.Click
        ' The client form comes to front before forwarding, unlike the reply handlers.
        Me.BringToFront()
        ForwardCurrentOpenMessage()
    End Sub


    Private Sub mi_email_CloseEmail_Click(sender As System.Object, e As EventArgs) Handles mi_email_CloseEmail.Click

        For Each eMail In openEmailsList
            If eMail.Editor_OpenMailParams Is Editor.API.GetForegroundFile Then
                CloseMessage(eMail, False)
                Exit For
            End If
        Next

    End Sub
#End Region

#Region "FOLDER OPERATIONS"

    'folder operations

    Private Sub miNewFolder_Click(sender As System.Object, e As EventArgs) Handles miNewFolder.Click

        ' Both folder handlers do nothing when no folder is selected; otherwise the folder form
        ' asks for the name of the new or renamed folder.
        Dim fniFolder As DirectMailClient.FolderNameInfo = SelectedMailFolderNameInfo()

        If fniFolder Is Nothing Then
        Else

            formEmailFolder.RequestInputToFolderOperation(frmFolder.eFolderOperationType.NewFolder, fniFolder, oMailClient)
        End If
    End Sub

    Private Sub miFolderRename_Click(sender As System.Object, e As EventArgs) Handles miFolderRename.Click

        Dim fniFolder As DirectMailClient.FolderNameInfo = SelectedMailFolderNameInfo()

        If fniFolder Is Nothing Then
        Else

            formEmailFolder.RequestInputToFolderOperation(frmFolder.eFolderOperationType.RenameFolder, fniFolder, oMailClient)
        End If

    End Sub

#End Region

End Class
