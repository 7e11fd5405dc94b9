' Runs the IMAP operation chosen by the caller against one mail account and reports the results to
' a client window through window messages. The caller first calls SetAccount to load the account,
' then SetAdditionalParameters to store the operation and its string arguments, then Work, which
' dispatches on the stored operation. Each operation opens its own session through Connect, which
' also logs in, does its server work, and closes the session with Disconnect. Folder lists, known
' message sequences and downloaded or uploaded messages pass through files under the application
' root directory. Folder counts are sent by WM_COPYDATA, message summaries go as XML over a
' point-to-point queue, and failures are logged and posted as UWM_MA_IMAP_ERROR with an error code
' in wParam.
Option Explicit On
Imports System.Text
Imports System.Net.Sockets
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml.Serialization

Imports Evvelio.Net.Mail
Imports Evvelio.Net.Mail.Imap
Imports DirectMailClient
Imports DirectMailClient.Threading
Imports Microsoft.WindowsCE.Forms

Imports DirectMailClient.util
Imports DirectMailClient.Email.Tools
<CLSCompliant(False)> Public Class ProntoImapClient
    Inherits Client

#Region "Declarations"
    ''' <summary>
    ''' Created in the constructor and shared by every operation; Connect drops any live session on
    ''' it before opening a new one.
    ''' </summary>
    Private WithEvents oImap As ImapClient
    Private oCurrentMessageEntry As util.IMAPMessageEntryStruct
    Private oIMAPFolderEntries As New ImapFoldersXML
    ''' <summary>
    ''' Holds the Message-ID header value from param2. The code uses it in HEADER searches and in
    ''' .eml file names, not as a server UID.
    ''' </summary>
    Private messageUID As String = ""
    ''' <summary>
    ''' Holds param3. It is the destination folder for copy and move, the new name for rename, and
    ''' the quoted flag mask for SetFlagsForMessage.
    ''' </summary>
    Private partID_or_mailbox_name2 As String = ""
    ''' <summary>
    ''' Holds param4. It is the folder that an operation selects, creates, deletes, renames from, or
    ''' appends to.
    ''' </summary>
    Private mailbox_name As String = ""
    ''' <summary>
    ''' Set by SetAdditionalParameters. Work reads it to pick the operation, and FetchMessagesInfo
    ''' reads it again to decide how much message info to send.
    ''' </summary>
    Private crtImapOperation As util.eIMAPOperations
#End Region

    ''' <summary>
    ''' Only posts the reason code to the client window as an IMAP error; no field of this class is
    ''' changed.
    ''' </summary>
    Public Sub CancelRetrieve(ByVal Reason As DirectMailClient.util.eMailClientErrors)
        PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(CType(Reason, Integer)), IntPtr.Zero))
    End Sub


    Sub New(ByVal clWnd As IntPtr)
        MyBase.New(Client.MailOperationMode.IMAP, clWnd)
        oImap = New Evvelio.Net.Mail.Imap.ImapClient(True)
    End Sub

    ''' <summary>
    ''' Reloads all settings from the sAccountsData file on every call and keeps the account whose
    ''' address matches. It returns False when the file cannot be loaded or no account matches.
    ''' Every operation reads oAcc, so this must succeed before Work runs.
    ''' </summary>
    Public Overrides Function SetAccount(ByVal sAccountEmalAddress As String) As Boolean
        oSettings = DirectMailClient.Email.Tools.Settings.FromFile(sAccountsData)
        If oSettings Is Nothing Then
            Return False
        End If
        oAcc = oSettings.Accounts.ReturnAccountBasedOnEmailAddress(sAccountEmalAddress)
        If oAcc Is Nothing Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' param1 and param2 must both be non-empty, even for folder operations that never read param2;
    ''' otherwise False is returned and nothing is stored. param1 is parsed by name with case
    ''' ignored, so "imap_list_mailbox" selects IMAP_LIST_MAILBOX. An unknown name makes Enum.Parse
    ''' throw to the caller.
    ''' </summary>
    Public Overrides Function SetAdditionalParameters(ByVal param1 As String, ByVal param2 As String, ByVal param3 As String, ByVal param4 As String) As Boolean
        If String.IsNullOrEmpty(param1) Or String.IsNullOrEmpty(param2) Then
            Return False
        End If
        crtImapOperation = CType(System.Enum.Parse(GetType(util.eIMAPOperations), param1, True), util.eIMAPOperations)
        messageUID = param2
        partID_or_mailbox_name2 = param3
        mailbox_name = param4

        Return True
    End Function

    ''' <summary>
    ''' Returns True only after a successful login. The two Try blocks let a connect failure and a
    ''' login failure post different codes. If connecting fails, the state is not Connected, so the
    ''' login block is skipped and False is returned without a second error post.
    ''' </summary>
    Private Function Connect(ByVal oMailAccount As DirectMailClient.Email.Tools.Account) As Boolean
        Dim oServer As ServerInfo
        Try
            If oImap.State = ConnectionState.Connected Then
                oImap.Disconnect()
            End If
            oServer = New ServerInfo
            oServer.Host = oMailAccount.oIMAPSettings.sIMAPAddr
            ' The port is stored as a string. A non-numeric value throws here and is reported
            ' through the general handler as IMAP_ERROR, not as a connection failure.
            oServer.Port = CType(oMailAccount.oIMAPSettings.sIMAPPort, Integer)
            If (oMailAccount.oIMAPSettings.bUseSSL) Then
                oServer.Security = ServerInfo.SecurityMode.SSL
            Else
                oServer.Security = ServerInfo.SecurityMode.None
            End If
            oImap.Host = oServer
            oImap.Connect()
            DirectMailClient.LogEC.LogIt("Called IMAP connect", "Host:", oServer.Host, _
            "Port:", oServer.Port, oServer.Security)
        Catch exc As Evvelio.Net.Mail.Imap.ImapException
            LogEC.LogIt(exc.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.IMAP_CONNECTION_FAILED), IntPtr.Zero))
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.IMAP_ERROR), IntPtr.Zero))
        End Try
        Try
            If oImap.State = ConnectionState.Connected Then
                oImap.Login(oMailAccount.oIMAPSettings.sIMAPUser, oMailAccount.oIMAPSettings.sIMAPPass)
                LogEC.LogIt("imapuser", oMailAccount.oIMAPSettings.sIMAPUser)
                ' Every successful Connect posts this notice, so one Work call may post it more
                ' than once when an operation ends by calling ListMailboxes, which connects again.
                PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_SERVER_CONNECTED, IntPtr.Zero, IntPtr.Zero))
                Return True
            End If
        Catch exc As Evvelio.Net.Mail.Imap.ImapException
            LogEC.LogIt(exc.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.IMAP_LOGIN_FAILED), IntPtr.Zero))
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.IMAP_ERROR), IntPtr.Zero))
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Only disconnects when the state is Connected, so calling it after a failed Connect does
    ''' nothing. Callers ignore its result.
    ''' </summary>
    Private Function Disconnect() As Boolean
        Try
            If oImap.State = ConnectionState.Connected Then
                oImap.Disconnect()
            End If
            Return True
        Catch exc As Evvelio.Net.Mail.Imap.ImapException
            LogEC.LogIt(exc.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.IMAP_DISCONNECT_FAILED), IntPtr.Zero))
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.IMAP_ERROR), IntPtr.Zero))
        End Try
        Return Nothing
    End Function


    ''' <summary>
    ''' MAIL_LIST, IMAP_GET_MESSAGES_INFO and IMAP_REFRESH_MESSAGES_INFO share FetchMessagesInfo,
    ''' which branches on crtImapOperation again. MAIL_RETRIEVE_MULTIPART, MAIL_RETRIEVE_PARTID and
    ''' any value not listed here do nothing.
    ''' </summary>
    Public Overrides Sub Work()
        Select Case crtImapOperation
            Case util.eIMAPOperations.IMAP_LIST_MAILBOX
                ListMailboxes()
            Case util.eIMAPOperations.IMAP_CREATE_DEFAULT_FOLDERS
                CreateDefaultFolders()
            Case util.eIMAPOperations.MAIL_LIST, util.eIMAPOperations.IMAP_GET_MESSAGES_INFO, util.eIMAPOperations.IMAP_REFRESH_MESSAGES_INFO
                FetchMessagesInfo()
            Case util.eIMAPOperations.MAIL_RETRIEVE_MULTIPART
                ' Nu mai e cazul
            Case util.eIMAPOperations.MAIL_RETRIEVE_PARTID
                ' Nu mai e cazul...
            Case util.eIMAPOperations.MAIL_RETRIEVE_FULL
                GetCompleteEncodedMessage()
            Case util.eIMAPOperations.IMAP_APPEND
                AppendToFolder()
            Case util.eIMAPOperations.IMAP_DELETE
                DeleteMessages()
            Case util.eIMAPOperations.IMAP_COPY_ITEM
                CopyMessages()
            Case util.eIMAPOperations.IMAP_MOVE_ITEM
                MoveMessages()

            Case util.eIMAPOperations.IMAP_CREATE_FOLDER
                CreateFolder()
            Case util.eIMAPOperations.IMAP_DELETE_FOLDER
                DeleteFolder()
            Case util.eIMAPOperations.IMAP_RENAME_FOLDER
                RenameFolder()
            Case util.eIMAPOperations.IMAP_SET_FLAGS_FOR_MESSAGE
                SetFlagsForMessage()
        End Select
    End Sub

    ''' <summary>
    ''' For each of the four standard names, a non-null Examine result means the folder exists and
    ''' it is skipped. A null result or an exception leads to create and subscribe. One failing
    ''' folder does not stop the others, a single error is posted at the end, and the folder list is
    ''' refreshed only when all four succeeded.
    ''' </summary>
    Private Sub CreateDefaultFolders()
        Dim bErrors As Boolean = False
        If Not Connect(oAcc) Then
            Exit Sub
        End If
        For Each sFolder As String In New List(Of String)(New String() {"Inbox", "Sent", "Trash", "Drafts"})
            Dim selInfo As MailboxSelectionInfo
            Try
                selInfo = oImap.Examine(sFolder)
                If Not selInfo Is Nothing Then
                    Continue For
                End If

            Catch ex As Exception
                LogEC.LogIt(ex.ToString())
            End Try
            Try
                oImap.CreateMailbox(Nothing, sFolder)
                oImap.Subscribe(sFolder)
            Catch ex As Exception
                LogEC.LogIt(ex.ToString())
                bErrors = True
            End Try
        Next
        If bErrors Then
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.CREATING_DEFAULT_FOLDERS_FAILED), IntPtr.Zero))
        End If
        ' Disconnects before ListMailboxes because ListMailboxes opens its own session through
        ' Connect.
        Disconnect()
        If Not bErrors Then
            ListMailboxes()
        End If
    End Sub

    ''' <summary>
    ''' Creates mailbox_name and subscribes to it. On success, ListMailboxes rewrites the account's
    ''' folder list file so the client sees the new folder.
    ''' </summary>
    Private Sub CreateFolder()
        Dim bErrors As Boolean = False
        Try
            If Not Connect(oAcc) Then
                Exit Sub
            End If
            oImap.CreateMailbox(Nothing, Me.mailbox_name)
            oImap.Subscribe(Me.mailbox_name)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.CREATING_FOLDER_FAILED), IntPtr.Zero))
            bErrors = True
        End Try
        Disconnect()
        If Not bErrors Then
            ListMailboxes()
        End If

    End Sub

    ''' <summary>
    ''' Renames mailbox_name to partID_or_mailbox_name2 and subscribes under the new name. Any
    ''' exception in the sequence posts RENAMING_FOLDER_FAILED and skips the list refresh.
    ''' </summary>
    Private Sub RenameFolder()
        Dim bErrors As Boolean = False
        Try
            If Not Connect(oAcc) Then
                Exit Sub
            End If
            oImap.ListMailboxes(Nothing, False)

            oImap.RenameMailbox(Me.mailbox_name, Me.partID_or_mailbox_name2)
            oImap.Subscribe(Me.partID_or_mailbox_name2)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.RENAMING_FOLDER_FAILED), IntPtr.Zero))
            bErrors = True
        End Try
        Disconnect()
        If Not bErrors Then
            ListMailboxes()
        End If
    End Sub

    ''' <summary>
    ''' Deletes mailbox_name on the server. The folder list is reloaded only when the delete raised
    ''' no exception.
    ''' </summary>
    Private Sub DeleteFolder()
        Dim bErrors As Boolean = False
        Try
            If Not Connect(oAcc) Then
                Exit Sub
            End If
            oImap.DeleteMailbox(Me.mailbox_name)

        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.DELETING_FOLDER_FAILED), IntPtr.Zero))
            bErrors = True
        End Try
        Disconnect()
        If Not bErrors Then
            ListMailboxes()
        End If
    End Sub

    ''' <summary>
    ''' Reads the marked-message file for mailbox_name and deletes it at once, so a marked set is
    ''' used only once, even if the later lookup or server command fails. It returns Nothing when
    ''' the file is missing or unreadable; otherwise it returns the list of entries still found on
    ''' the server, which may be empty. The searches run in whatever mailbox the caller has
    ''' selected.
    ''' </summary>
    Private Function ReturnAllFoundMarkedMessages() As List(Of MessageInfo)
        Dim lResultList As New List(Of MessageInfo)
        ' The file sits at the file system root. For example, folder "Inbox" gives
        ' "\MarkedMessagesForFolder_" followed by the converted name.
        Dim MarkedMsgsFilePath As String = "\MarkedMessagesForFolder_" + util.ConvertStringToValidFileName(Me.mailbox_name)
        If Not System.IO.File.Exists(MarkedMsgsFilePath) Then
            Return Nothing
        End If
        Dim oMarkedMsgs As MarkedMessagesInfo = MarkedMessagesInfo.FromFile(MarkedMsgsFilePath)
        Try
            System.IO.File.Delete(MarkedMsgsFilePath)
        Catch exc As Exception
            LogEC.LogIt(exc.ToString())
        End Try

        If oMarkedMsgs Is Nothing Then
            Return Nothing
        End If
        For Each msgInfo As MarkedMessageInfo In oMarkedMsgs
            Dim iFoundMsgInfo As MessageInfo = Me.SearchForMessagesByMarkedMessageInfo(msgInfo)
            If Not iFoundMsgInfo Is Nothing Then
                lResultList.Add(iFoundMsgInfo)
            End If
        Next
        Return lResultList
    End Function

    ''' <summary>
    ''' An entry matches only when both its Message-ID and its sequence number equal those of a
    ''' server result. For example, a message marked with sequence 5 that now sits at sequence 4 is
    ''' not found. Entries with an empty id or a sequence of -1 are ignored.
    ''' </summary>
    Private Function SearchForMessagesByMarkedMessageInfo(ByVal markedMsgInfo As MarkedMessageInfo) As MessageInfo
        Dim lResultList As New List(Of MessageInfo)
        If String.IsNullOrEmpty(markedMsgInfo.sMessageID) OrElse markedMsgInfo.iSequenceNumber = -1 Then
            Return Nothing
        End If
        lResultList.Clear()
        ' The id is wrapped in double quotes so the HEADER search takes it as one string.
        lResultList = Me.oImap.ListMessages(New StringSearchCriteria("HEADER", "Message-ID """ + markedMsgInfo.sMessageID + """"))
        If lResultList Is Nothing Then
            Return Nothing
        End If
        If lResultList.Count > 0 Then
            For Each iMsgInfo As MessageInfo In lResultList
                If iMsgInfo.Envelope.MessageID = markedMsgInfo.sMessageID AndAlso iMsgInfo.SequenceNumber = markedMsgInfo.iSequenceNumber Then
                    Return iMsgInfo
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Selects the source folder, resolves the marked messages in it, and copies them to
    ''' partID_or_mailbox_name2. Finding no marked messages counts as COPY_FAILED, but the
    ''' destination's counts are still sent.
    ''' </summary>
    Private Sub CopyMessages()
        Dim bErrors As Boolean = False
        Try
            If Not Connect(oAcc) Then
                Exit Sub
            End If
            oImap.Select(Me.mailbox_name)
            Dim lFoundMessages As List(Of MessageInfo) = Me.ReturnAllFoundMarkedMessages()
            If Not lFoundMessages Is Nothing AndAlso lFoundMessages.Count > 0 Then
                oImap.CopyMessages(lFoundMessages.ToArray(), Me.partID_or_mailbox_name2)
            Else
                bErrors = True
            End If

            SendFolderInfo(Me.partID_or_mailbox_name2)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            bErrors = True
        End Try
        If bErrors Then
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.COPY_FAILED), IntPtr.Zero))
        End If
        Disconnect()
    End Sub

    ''' <summary>
    ''' Same flow as CopyMessages. Counts are sent for both the source and the destination because a
    ''' move changes both folders.
    ''' </summary>
    Private Sub MoveMessages()
        Dim bErrors As Boolean = False
        Try
            If Not Connect(oAcc) Then
                Exit Sub
            End If
            oImap.Select(Me.mailbox_name)
            Dim lFoundMessages As List(Of MessageInfo) = Me.ReturnAllFoundMarkedMessages()
            If Not lFoundMessages Is Nothing AndAlso lFoundMessages.Count > 0 Then
                oImap.MoveMessages(lFoundMessages.ToArray(), partID_or_mailbox_name2)
            Else
                bErrors = True
            End If
            SendFolderInfo(Me.mailbox_name)
            Me.SendFolderInfo(Me.partID_or_mailbox_name2)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            bErrors = True
        End Try
        If bErrors Then
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.MOVE_FAILED), IntPtr.Zero))
        End If
        Disconnect()
    End Sub

    ''' <summary>
    ''' Deletes each resolved message with its own call, so an exception part way through leaves the
    ''' earlier ones deleted and reports DELETE_FAILED.
    ''' </summary>
    Private Sub DeleteMessages()
        Dim bErrors As Boolean = False
        Try
            If Not Connect(oAcc) Then
                Exit Sub
            End If
            oImap.Select(Me.mailbox_name)
            Dim lFoundMessages As List(Of MessageInfo) = Me.ReturnAllFoundMarkedMessages()
            If Not lFoundMessages Is Nothing AndAlso lFoundMessages.Count > 0 Then
                For Each msginfo As MessageInfo In lFoundMessages
                    oImap.DeleteMessage(msginfo)
                Next
            Else
                bErrors = True
            End If
            SendFolderInfo(Me.mailbox_name)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            bErrors = True
        End Try
        If bErrors Then
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.DELETE_FAILED), IntPtr.Zero))
        End If
        Disconnect()
    End Sub

    ''' <summary>
    ''' Walks a mailbox tree depth first, adding an entry with server counts for each selectable
    ''' mailbox. NoSelect mailboxes get no entry, but their children are still walked. An
    ''' ImapException on one mailbox is logged and the walk still goes into its children and returns
    ''' True; only other exceptions return False. Results of the recursive calls are ignored, so
    ''' only a failure at a top-level mailbox reaches the caller.
    ''' </summary>
    Public Function EnumerateMaiboxes(ByRef oIMAPFolderEntries As ImapFoldersXML, ByVal oMailbox As Evvelio.Net.Mail.Imap.Mailbox) As Boolean
        If oMailbox Is Nothing OrElse oIMAPFolderEntries Is Nothing Then
            Return False
        End If
        Try
            ' Tests the NoSelect bit alone. A mailbox whose flags include NoSelect together with
            ' other bits is still skipped.
            If Not (oMailbox.Flags And MailboxFlags.NoSelect) = MailboxFlags.NoSelect Then
                Dim oNewImapEntry As New DirectMailClient.IMAPFolderXMLEntry
                oNewImapEntry.FolderName = oMailbox.FullName
                oNewImapEntry.FriendlyFolderName = oMailbox.ToString
                oNewImapEntry.HierarchySeparator = oMailbox.Delimiter
                oNewImapEntry.AccountUID = oAcc.sAccountUID
                Dim oInfo As MailboxSelectionInfo = oImap.Examine(oMailbox)
                If Not oInfo Is Nothing Then
                    oNewImapEntry.iNumberOfMessagesOnServer = oInfo.MessageCount
                    ' The unseen count from Examine is what fills the recent-messages field.
                    oNewImapEntry.iNumberOfRecentMessagesOnServer = oInfo.Unseen
                End If
                oIMAPFolderEntries.Add(oNewImapEntry)
            End If

            If oMailbox.Children.Count = 0 Then
                Return True
            End If
            For Each oSubMailbox As Evvelio.Net.Mail.Imap.Mailbox In oMailbox.Children.Values
                EnumerateMaiboxes(oIMAPFolderEntries, oSubMailbox)
            Next
            Return True
        Catch ex As ImapException
            LogEC.LogIt(ex.ToString)
            If oMailbox.Children.Count = 0 Then
                Return True
            End If
            For Each oSubMailbox As Evvelio.Net.Mail.Imap.Mailbox In oMailbox.Children.Values
                EnumerateMaiboxes(oIMAPFolderEntries, oSubMailbox)
            Next
            Return True
        Catch exc As Exception
            LogEC.LogIt(exc.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists all top-level mailboxes, walks each tree into one folder list, and saves it as
    ''' "Temporary\IMAPFOLDERSFOR_" plus the account UID. The Finally block disconnects on every
    ''' path, including the Exit Sub after a failed Connect.
    ''' </summary>
    Private Sub ListMailboxes()
        Try
            If Not Connect(oAcc) Then
                Exit Sub
            End If
            Dim bErrors As Boolean
            Dim oFolderEntries As New ImapFoldersXML
            bErrors = False
            For Each Mbox As Evvelio.Net.Mail.Imap.Mailbox In oImap.ListMailboxes(Nothing, False)
                If Not EnumerateMaiboxes(oFolderEntries, Mbox) Then
                    bErrors = True
                End If
            Next
            ' Or evaluates both sides, so the list is saved even when it is empty. Then a failed
            ' save or zero entries posts FETCHING_FOLDERS_LIST_FAILED.
            If Not oFolderEntries.Save(EmailClientAppSettings.Instance.RootDirectoryPath + "Temporary\IMAPFOLDERSFOR_" + oAcc.sAccountUID) Or oFolderEntries.Count = 0 Then
                PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.FETCHING_FOLDERS_LIST_FAILED), IntPtr.Zero))
                Exit Sub
            End If
            If oFolderEntries.Count > 0 Then
                If bErrors Then
                    ' Entries were saved, but at least one top-level tree returned False, so the
                    ' list is reported as partial.
                    PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.FETCHING_FOLDERS_LIST_PARTIALY_RECEIVED), IntPtr.Zero))
                End If
            End If
        Catch exc As IO.IOException
            LogEC.LogIt(exc.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.NOT_ENOUGH_SPACE), IntPtr.Zero))
        Catch exc As Exception
            LogEC.LogIt(exc.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.FETCHING_FOLDERS_LIST_FAILED), IntPtr.Zero))
        Finally
            Me.Disconnect()
        End Try
    End Sub

    ''' <summary>
    ''' Uploads a local .eml file into mailbox_name. The file is read from the Drafts directory when
    ''' the target is the account's chosen drafts folder, and from Temporary otherwise. A missing
    ''' file posts APPEND_FAILED before any connection is made.
    ''' </summary>
    Private Sub AppendToFolder()
        Dim bErrors As Boolean = False
        Try
            Dim strPath As String = ""
            If Me.mailbox_name = Me.oAcc.oIMAPSettings.sUserSelectedDraftsFolder Then
                strPath = EmailClientAppSettings.Instance.RootDirectoryPath + "Drafts\" + util.ConvertStringToValidFileName(Me.messageUID) + ".eml"
            Else
                strPath = EmailClientAppSettings.Instance.RootDirectoryPath + "Temporary\" + util.ConvertStringToValidFileName(Me.messageUID) + ".eml"
            End If
            If Not System.IO.File.Exists(strPath) Then
                PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.APPEND_FAILED), IntPtr.Zero))
                Exit Sub
            End If

            If Not Me.Connect(Me.oAcc) Then
                Exit Sub
            End If

            oImap.Select(Me.mailbox_name)
            ' Server copies with the same Message-ID are deleted before the upload, so re-saving
            ' the same message replaces it instead of adding a duplicate.
            Dim lFoundMessages As List(Of MessageInfo) = Me.oImap.ListMessages(New StringSearchCriteria("HEADER", "Message-ID """ + Me.messageUID + """"))
            If Not lFoundMessages Is Nothing AndAlso lFoundMessages.Count > 0 Then
                Me.oImap.DeleteMessages(lFoundMessages.ToArray())
            End If
            oImap.UploadMessage(Me.mailbox_name, strPath)
            ' The local file is removed only after a successful upload; on an exception it is
            ' kept.
            System.IO.File.Delete(strPath)
            SendFolderInfo(Me.mailbox_name)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            bErrors = True
        End Try
        If bErrors Then
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.APPEND_FAILED), IntPtr.Zero))
        End If
        Disconnect()
    End Sub

    ''' <summary>
    ''' Examines the folder and sends its message count, unseen count, name and account UID to the
    ''' client window. Empty names are skipped. If Examine returns Nothing, the structure is sent
    ''' with its default field values.
    ''' </summary>
    Private Sub SendFolderInfo(ByVal sFolderName As String)
        If String.IsNullOrEmpty(sFolderName) Then
            Exit Sub
        End If
        Try
            Dim oFolderInfo As New DirectMailClient.util.IMAPFolderInfoStruct
            Dim reply As Message
            Dim selInfo As MailboxSelectionInfo = oImap.Examine(sFolderName)

            If Not selInfo Is Nothing Then
                oFolderInfo.iMessagesCount = selInfo.MessageCount
                oFolderInfo.iRecentMessages = selInfo.Unseen
                oFolderInfo.sFolderName = sFolderName
                oFolderInfo.sAccountUID = oAcc.sAccountUID
            End If

            ' WM_COPYDATA carries a pointer, so both the folder struct and the COPYDATASTRUCT are
            ' copied into unmanaged memory allocated here.
            Dim cds As New DirectMailClient.util.COPYDATASTRUCT
            cds.dwData = 1
            cds.cbData = Marshal.SizeOf(GetType(DirectMailClient.util.IMAPFolderInfoStruct))
            cds.lpData = Marshal.AllocHGlobal(cds.cbData)
            Marshal.StructureToPtr(oFolderInfo, cds.lpData, False)
            Dim pcds As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(cds))
            Marshal.StructureToPtr(cds, pcds, False)
            reply = Message.Create(clientWnd, DirectMailClient.util.WM_COPYDATA, New System.IntPtr(1), pcds)
            ' SendMessage blocks until the receiver has handled the data, which is why both blocks
            ' can be freed right after it returns.
            MessageWindow.SendMessage(reply)
            Dim result As Integer = reply.Result.ToInt32
            Marshal.FreeHGlobal(cds.lpData)
            Marshal.FreeHGlobal(pcds)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.FETCHING_FOLDERS_LIST_FAILED), IntPtr.Zero))
        End Try
    End Sub

    ''' <summary>
    ''' Serializes each entry to XML, converts it to UTF-8, and sends it as its own queue message in
    ''' list order. The loop stops at the first send that does not report success, so later entries
    ''' are not sent. A null list throws inside the Try and is reported as IMAP_ERROR.
    ''' </summary>
    Private Function SendMessagesInfo(ByVal listOfMessagesInfo As List(Of MessageInfo)) As Integer
        Try
            For Each msgInfo As MessageInfo In listOfMessagesInfo
                Dim msg As MessageInfo = msgInfo
                Dim serializer As New XmlSerializer(GetType(MessageInfo))
                Dim sw As New StringWriter()
                serializer.Serialize(sw, msgInfo)
                Dim buffer As Byte() = Encoding.UTF8.GetBytes(sw.ToString())
                sw.Close()
                If omaP2PQueue.Send(New OpenNETCF.WindowsCE.Messaging.Message(buffer)) <> OpenNETCF.WindowsCE.Messaging.ReadWriteResult.Success Then
                    Return 0
                End If
                msg = Nothing
            Next
        Catch ex As Exception
            LogEC.LogIt(ex.ToString())
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.IMAP_ERROR), IntPtr.Zero))
        End Try
    End Function

    ''' <summary>
    ''' Compares the folder's current sequence numbers with those stored in a per-folder,
    ''' per-account file. It sends info for a batch of new messages (MAIL_LIST and GET) or for all
    ''' remembered ones (REFRESH). Then it drops sequences no longer on the server, rewrites the
    ''' file, and sends the folder counts.
    ''' </summary>
    Private Sub FetchMessagesInfo()
        Try
            If Not Connect(oAcc) Then
                Exit Sub
            End If

            ' Select the current folder
            If oImap.Select(mailbox_name) Is Nothing Then
                Exit Sub
            End If
            ' Serialize all folder related info from a sequence to ANOTHER, in a FILE.
            Dim sFolderInfoFileName As String = DirectMailClient.EmailClientAppSettings.Instance.RootDirectoryPath + "Temporary\" + util.ConvertStringToValidFileName(mailbox_name) + "_" + oAcc.sAccountUID + ".xml"

            ' IMAP SEARCH command
            Dim searchResults As MessageSequence = oImap.SearchMessages(New SearchCriteria())

            ' An empty search deletes the stored file so the next run starts fresh. No folder info
            ' is sent in this case.
            If searchResults Is Nothing OrElse searchResults.Count = 0 Then
                ' Sometimes NO messages returned -> because of server not responding in a blink of eye - no need for event.
                Try
                    System.IO.File.Delete(sFolderInfoFileName)
                Catch exc As Exception
                    LogEC.LogIt(exc.ToString())
                End Try
                Exit Sub
            End If

            Dim previousMessageSeq As MessageSequence = util.MessageSequenceFromFile(sFolderInfoFileName)
            ' IMAP_GET_MESSAGES_INFO always starts from an empty set, so every current message
            ' counts as new. Or evaluates both sides, and the file read still happens.
            If previousMessageSeq Is Nothing Or Me.crtImapOperation = util.eIMAPOperations.IMAP_GET_MESSAGES_INFO Then
                previousMessageSeq = New MessageSequence
            End If

            ' The old file is removed before any new info is sent. It is written again only when
            ' sequences remain at the end, so an exception later on leaves no file.
            If System.IO.File.Exists(sFolderInfoFileName) Then
                Try
                    System.IO.File.Delete(sFolderInfoFileName)
                Catch exc As Exception
                    LogEC.LogIt(exc.ToString())
                End Try
            End If

            Dim messagesToBeFetched As New MessageSequence

            Dim startFrom As Integer = 0
            Dim iLast20Seqs As New MessageSequence
            Dim iVanishedSeqs As New MessageSequence
            If Me.crtImapOperation = util.eIMAPOperations.IMAP_GET_MESSAGES_INFO Or Me.crtImapOperation = util.eIMAPOperations.MAIL_LIST Then
                messagesToBeFetched.AddRange(searchResults.Difference(previousMessageSeq))
                Dim iCount As Integer = 0
                If messagesToBeFetched.Count > 0 Then
                    ' Reads the new sequences from the end backward, and the size check comes
                    ' before each add. For example, with 7 new entries and a setting of 3, indices
                    ' 6, 5 and 4 are taken and the loop stops. A setting of 0 or less takes
                    ' nothing.
                    For i As Integer = messagesToBeFetched.Count - 1 To 0 Step -1
                        If iCount >= EmailClientAppSettings.Instance.iRetrieveAtOnceAproximatelyThisNumberOfMessages Then
                            Exit For
                        End If
                        iLast20Seqs.Add(messagesToBeFetched(i))
                        iCount += 1
                    Next
                End If
                ' iLast20Seqs holds the sequences from most recent to oldest.
                If iLast20Seqs.Count > 0 Then
                    ' The batch is remembered before it is sent, so these sequences are treated as
                    ' known on the next run even if the queue send fails.
                    previousMessageSeq.AddRange(iLast20Seqs)
                    SendMessagesInfo(oImap.ListMessages(iLast20Seqs))
                End If
            End If

            If previousMessageSeq.Count > 0 Then
                messagesToBeFetched.Clear()
                messagesToBeFetched.AddRange(previousMessageSeq)
                iVanishedSeqs.Clear()
                iVanishedSeqs.AddRange(previousMessageSeq.Difference(searchResults))
                If iVanishedSeqs.Count > 0 Then
                    ' Iterates a copy of the remembered set and removes matching values from the
                    ' original, so removals do not shift the indexes being walked.
                    For i As Integer = 0 To messagesToBeFetched.Count - 1
                        For z As Integer = 0 To iVanishedSeqs.Count - 1
                            If messagesToBeFetched(i) = iVanishedSeqs(z) Then
                                previousMessageSeq.Remove(messagesToBeFetched(i))
                            End If
                        Next
                    Next
                End If
                If previousMessageSeq.Count > 0 Then
                    ' Only REFRESH resends info for every remembered message. MAIL_LIST and GET
                    ' have already sent just their new batch above.
                    If Me.crtImapOperation = util.eIMAPOperations.IMAP_REFRESH_MESSAGES_INFO Then
                        SendMessagesInfo(oImap.ListMessages(previousMessageSeq))
                    End If
                    util.MessageSequenceToFile(sFolderInfoFileName, previousMessageSeq)
                End If
            End If

            SendFolderInfo(mailbox_name)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.FETCHING_MESSAGES_INFO_FAILED), IntPtr.Zero))
        End Try
        Disconnect()
    End Sub

    ''' <summary>
    ''' Finds the message in mailbox_name by Message-ID, takes the first match, and downloads it to
    ''' Temporary under its envelope Message-ID when util allows its size. Missing arguments or no
    ''' match post FETCHING_MESSAGE_FAILED. No success message is posted here.
    ''' </summary>
    Private Sub GetCompleteEncodedMessage()
        Dim sMessagePath As String = ""
        Try
            If String.IsNullOrEmpty(mailbox_name) Or String.IsNullOrEmpty(messageUID) Then
                PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.FETCHING_MESSAGE_FAILED), IntPtr.Zero))
                Exit Sub
            End If

            If Not Connect(oAcc) Then
                Exit Sub
            End If

            Dim lFoundMessages As New List(Of Evvelio.Net.Mail.Imap.MessageInfo)
            Dim oCriteriaCollection As New SearchCriteriaCollection
            oCriteriaCollection.Add(New StringSearchCriteria("HEADER", "Message-ID """ + messageUID + """"))
            oImap.Select(mailbox_name)
            lFoundMessages = oImap.ListMessages(oCriteriaCollection)
            If lFoundMessages Is Nothing OrElse lFoundMessages.Count <= 0 Then
                PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.FETCHING_MESSAGE_FAILED), IntPtr.Zero))
                Exit Sub
            End If

            Dim oToOperateMessage As MessageInfo = lFoundMessages(0)

            ' The size checks are tried in order. If the download is allowed it proceeds;
            ' otherwise an exceeded limit posts MESSAGE_LIMIT_EXCEEDED, and any other refusal
            ' posts NOT_ENOUGH_SPACE.
            If util.IsMessageDownloadableOrSendable(oToOperateMessage.Size, EmailClientAppSettings.Instance.RootDirectoryPath) Then
                sMessagePath = EmailClientAppSettings.Instance.RootDirectoryPath + "Temporary\" + util.ConvertStringToValidFileName(oToOperateMessage.Envelope.MessageID) + ".eml"
                oImap.DownloadMessage(oToOperateMessage, sMessagePath)
            ElseIf util.IsMessageLimitExceeded(oToOperateMessage.Size) Then
                PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.MESSAGE_LIMIT_EXCEEDED), IntPtr.Zero))
            Else
                PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.NOT_ENOUGH_SPACE), IntPtr.Zero))
            End If
            Disconnect()

        Catch exc As Exception
            LogEC.LogIt(exc.ToString)
            ' sMessagePath is set only just before the download, so a partial file is removed only
            ' when the failure came at or after that point.
            If (Not String.IsNullOrEmpty(sMessagePath)) Then
                If IO.File.Exists(sMessagePath) Then
                    IO.File.Delete(sMessagePath)
                End If
            End If
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.FETCHING_MESSAGE_FAILED), IntPtr.Zero))
        End Try

    End Sub

    ''' <summary>
    ''' The flag value comes in partID_or_mailbox_name2 as a bit mask of Flagged, Seen, Answered and
    ''' Forwarded. When no bit is present, no command is sent.
    ''' </summary>
    Private Sub SetFlagsForMessage()
        Dim sMessagePath As String = ""
        Try
            If String.IsNullOrEmpty(mailbox_name) Or String.IsNullOrEmpty(messageUID) Then
                PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.SETTING_FLAGS_FAILED), IntPtr.Zero))
                Exit Sub
            End If

            If Not Connect(oAcc) Then
                Exit Sub
            End If

            Dim lFoundMessages As New List(Of Evvelio.Net.Mail.Imap.MessageInfo)
            Dim oCriteriaCollection As New SearchCriteriaCollection
            oCriteriaCollection.Add(New StringSearchCriteria("HEADER", "Message-ID """ + messageUID + """"))
            oImap.Select(mailbox_name)
            lFoundMessages = oImap.ListMessages(oCriteriaCollection)
            If lFoundMessages Is Nothing OrElse lFoundMessages.Count <= 0 Then
                PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.SETTING_FLAGS_FAILED), IntPtr.Zero))
                Exit Sub
            End If

            Dim oToOperateMessage As MessageInfo = lFoundMessages(0)
            Dim aFlags As New List(Of Evvelio.Net.Mail.Imap.Flags)
            ' Surrounding double quotes are trimmed before the text is converted to Byte; for
            ' example "\"5\"" gives 5. Text that is not numeric or is above 255 throws and is
            ' reported as SETTING_FLAGS_FAILED.
            Dim iConvertedFlag As Byte = CType(Me.partID_or_mailbox_name2.Trim(Chr(Asc(""""c))), Byte)
            ' Each bit is tested on its own. The first two masks come from the IMAP flag
            ' enumeration and the last two from the general message flag enumeration, so a value
            ' with several bits adds several flags.
            If (iConvertedFlag And DirectMailClient.util.eIMAPMessageFlags.IMAP_FLAG_FOLLOWUP) = DirectMailClient.util.eIMAPMessageFlags.IMAP_FLAG_FOLLOWUP Then
                aFlags.Add(Evvelio.Net.Mail.Imap.Flags.Flagged)
            End If
            If (iConvertedFlag And DirectMailClient.util.eIMAPMessageFlags.IMAP_FLAG_SEEN) = DirectMailClient.util.eIMAPMessageFlags.IMAP_FLAG_SEEN Then
                aFlags.Add(Evvelio.Net.Mail.Imap.Flags.Seen)
            End If
            If (iConvertedFlag And DirectMailClient.util.eMessageFlags.FLAG_ANSWERED) = DirectMailClient.util.eMessageFlags.FLAG_ANSWERED Then
                aFlags.Add(Evvelio.Net.Mail.Imap.Flags.Answered)
            End If
            If (iConvertedFlag And DirectMailClient.util.eMessageFlags.FLAG_FORWARDED) = DirectMailClient.util.eMessageFlags.FLAG_FORWARDED Then
                aFlags.Add(Evvelio.Net.Mail.Imap.Flags.Forwarded)
            End If
            If aFlags.Count > 0 Then
                ' All collected flags go to the first matching message in a single SetFlags call.
                oImap.SetFlags(oToOperateMessage, aFlags.ToArray())
            End If

            Disconnect()

        Catch exc As Exception
            LogEC.LogIt(exc.ToString)
            PostMessage(Message.Create(clientWnd, UWM_MA_IMAP_ERROR, New IntPtr(eMailClientErrors.SETTING_FLAGS_FAILED), IntPtr.Zero))
        End Try
    End Sub
End Class
