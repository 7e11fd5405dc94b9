Imports System.IO
Imports System.Runtime.InteropServices
Imports Evvelio.Net.Mail
Imports Evvelio.Net.Mail.Smtp
Imports DirectMailClient


''' <summary>
''' Sends one queued .eml file from the Outbox over SMTP, then either moves it to local Sent Items
''' or replaces the server draft with a copy in the IMAP sent folder. Progress and errors are posted
''' to clientWnd as window messages.
''' </summary>
<CLSCompliant(False)> _
Public Class SmtpClient
    Inherits Client

    Private oSmtp As Smtp.SmtpClient
    Private sMessageUID As String = ""
    Private crtSMTPOperation As util.eSMTPOperations

    Public Sub New(ByVal clWnd As IntPtr)
        MyBase.New(MailOperationMode.SMTP, _
                   clWnd)
        Me.oSmtp = New Smtp.SmtpClient
        ' oAcc stays Nothing until SetAccount succeeds. Work dereferences it without a check, so
        ' SetAccount must return True before Work is called.
        Me.oAcc = Nothing
    End Sub

    Public Overrides Function SetAdditionalParameters(ByVal param1 As String, ByVal param2 As String, ByVal param3 As String, ByVal param4 As String) As Boolean
        ' "0" means the current operation is kept. Otherwise the name is parsed ignoring case, and
        ' a name that is not in eSMTPOperations throws.
        If param1 <> "0" Then Me.crtSMTPOperation = CType([Enum].Parse(GetType(util.eSMTPOperations), param1, True), util.eSMTPOperations)
        ' The same value names the .eml file in the Outbox and is the Message-ID list searched for
        ' in the drafts folder.
        If param2 <> "0" Then Me.sMessageUID = param2
        Return True
    End Function

    ''' <summary>
    ''' used to se the account used for sending message.
    ''' </summary>
    ''' <param name="sAccountEmalAddress">this can be the email address included in the account settings and shall be equal to the email address 
    ''' used to send the message\</param>
    ''' <returns>false if no account with this email address is found in the database</returns>
    ''' <remarks></remarks>
    Public Overrides Function SetAccount(ByVal sAccountEmalAddress As String) As Boolean
        ' Settings are read from file on every call, so account changes made since the last call
        ' are picked up.
        Me.oSettings = Email.Tools.Settings.FromFile(Me.sAccountsData)

        If oSettings Is Nothing Then Return False
        Me.oAcc = Me.oSettings.Accounts.ReturnAccountBasedOnEmailAddress(sAccountEmalAddress)
        If Me.oAcc Is Nothing Then Return False

        Return True
    End Function

    Public Overrides Sub Work()
        ' RootDirectoryPath is concatenated directly, so it must end with a backslash. For a UID
        ' "abc" the file is RootDirectoryPath & "Outbox\" & ConvertStringToValidFileName("abc") &
        ' ".eml".
        Me.SendEmailMessage(util.ConvertStringToValidFileName(Me.sMessageUID) & ".eml", _
                            EmailClientAppSettings.Instance.RootDirectoryPath & "Outbox\")
    End Sub

    ''' <summary>
    ''' Message body and other messages are added on the main email activesync sever folder barely 
    ''' when user requests them and therefore this is the first reason when sent messages are not usually added by him.
    ''' This will force a message_sent event if this situation occurs and the user will have confirmation that he can send emails.
    ''' </summary>
    ''' <param name="emlFileName"></param>
    ''' <param name="emlFilePath"></param>
    ''' <remarks></remarks>
    Private Function SendEmailMessage(ByVal emlFileName As String, _
                                      ByVal emlFilePath As String) As Boolean

        Dim sMessagePath As String = Path.Combine(emlFilePath, emlFileName)
        ' The server copy path is taken only when the operation is not NoCopy and a sent folder is
        ' configured. Otherwise the file is moved to local Sent Items.
        Dim bCopyOnServer As Boolean = (Not (Me.crtSMTPOperation = util.eSMTPOperations.NoCopy))
        If (bCopyOnServer AndAlso String.IsNullOrEmpty(Me.oAcc.oIMAPSettings.sUserSelectedSentFolder)) Then bCopyOnServer = False
        Dim alertMsg As Microsoft.WindowsCE.Forms.Message = Microsoft.WindowsCE.Forms.Message.Create(Me.clientWnd, _
                                                                                                     util.UWM_MA_SMTP_SENDING_MESSAGE, _
                                                                                                     IntPtr.Zero, _
                                                                                                     IntPtr.Zero)
        ' PostMessage does not wait for the client, so the client may handle this notice after
        ' sending has already started.
        Microsoft.WindowsCE.Forms.MessageWindow.PostMessage(alertMsg)
        Try
            Dim oServerInf As New ServerInfo
            oServerInf.Host = Me.oAcc.oSMTPSettings.sSMTPAddr
            oServerInf.Port = Me.oAcc.oSMTPSettings.sSMTPPort
            If Me.oAcc.oSMTPSettings.bUseSSL Then
                ' Implicit means TLS starts as soon as the connection opens. There is no
                ' plain-text greeting followed by an upgrade.
                oServerInf.Security = ServerInfo.SecurityMode.Implicit
            Else
                oServerInf.Security = ServerInfo.SecurityMode.None
            End If

            Me.oSmtp.Host = oServerInf
            Me.oSmtp.Username = Me.oAcc.oSMTPSettings.sSMTPUser
            Me.oSmtp.Password = Me.oAcc.oSMTPSettings.sSMTPPass

            LogEC.LogIt("Called: Send email message", _
                        "host", _
                        oServerInf.Host, _
                        "port", _
                        oServerInf.Port, _
                        oServerInf.Security, _
                        "user", _
                        Me.oSmtp.Username)

            Dim fromAddress As Address = New Address
            Dim toAddresses As AddressCollection = New AddressCollection
            Dim ReadFromAddresses As util.eMailClientErrors

            ' The envelope sender and recipients come from this call and are passed to Send
            ' explicitly. The message body is read again from sMessagePath at send time, so any
            ' change this call makes to the file must be complete before Send.
            ReadFromAddresses = util.ReadAddressesAndRemoveBCCFromEmlFile(emlFileName, _
                                                                          emlFilePath, _
                                                                          fromAddress, _
                                                                          toAddresses)
            'Check to see if addresses were read\removed
            If ReadFromAddresses <> util.eMailClientErrors.Success Then
                ' The specific error code from reading the addresses goes to the client in wParam,
                ' instead of the generic SendingMessageError.
                Dim AlertMsg_Dispach As Microsoft.WindowsCE.Forms.Message = Microsoft.WindowsCE.Forms.Message.Create(Me.clientWnd, _
                                                                                                                      util.UWM_MA_SMTP_ERROR, _
                                                                                                                      New System.IntPtr(ReadFromAddresses), _
                                                                                                                      System.IntPtr.Zero)
                Microsoft.WindowsCE.Forms.MessageWindow.PostMessage(AlertMsg_Dispach)
                Return False
            End If

            LogEC.LogIt("from", _
                        "mailboxname:", fromAddress.MailboxName, _
                        "host:", fromAddress.Host)

            Dim oAddr As Address
            For Each oAddr In toAddresses
                LogEC.LogIt("to", _
                            "mailboxname:", oAddr.MailboxName, _
                            "host:", oAddr.Host)
            Next

            oSmtp.Send(fromAddress, toAddresses, sMessagePath)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Dim AlertMsg_Dispach As Microsoft.WindowsCE.Forms.Message = Microsoft.WindowsCE.Forms.Message.Create(Me.clientWnd, _
                                                                                                                  util.UWM_MA_SMTP_ERROR, _
                                                                                                                  New System.IntPtr(util.eMailClientErrors.SendingMessageError), _
                                                                                                                  System.IntPtr.Zero)
            Microsoft.WindowsCE.Forms.MessageWindow.PostMessage(AlertMsg_Dispach)
            Return False
        End Try

        ' Order matters here. The draft is removed and the drafts counts are reported first. Then
        ' the local file is uploaded to the sent folder and those counts are reported. The local
        ' file is deleted only after the upload, because UploadToIMAPFolder reads it from
        ' sMessagePath; a failed upload moves it to local Sent Items instead. The other IMAP
        ' calls' return values are not checked, so completion is posted either way.
        If bCopyOnServer Then
            Me.DeleteFromIMAPFolder(Me.oAcc, _
                                    Me.sMessageUID, _
                                    Me.oAcc.oIMAPSettings.sUserSelectedDraftsFolder)
            Me.SendFolderInfo(Me.oAcc.oIMAPSettings.sUserSelectedDraftsFolder)
            If Not Me.UploadToIMAPFolder(Me.oAcc, _
                                         sMessagePath, _
                                         Me.oAcc.oIMAPSettings.sUserSelectedSentFolder) Then
                File.Move(sMessagePath, EmailClientAppSettings.Instance.RootDirectoryPath & "Sent Items\" & emlFileName)
            End If
            Me.SendFolderInfo(Me.oAcc.oIMAPSettings.sUserSelectedSentFolder)
            Dim AlertMsg_Dispach As Microsoft.WindowsCE.Forms.Message = Microsoft.WindowsCE.Forms.Message.Create(Me.clientWnd, _
                                                                                                                  util.UWM_MA_SMTP_SEND_COMPLETE, _
                                                                                                                  New System.IntPtr(1), _
                                                                                                                  System.IntPtr.Zero)
            Microsoft.WindowsCE.Forms.MessageWindow.PostMessage(AlertMsg_Dispach)
            File.Delete(sMessagePath)
            Return True
        End If

        'Move the message sent in the 'Sent Items' folder
        Try
            ' File.Move throws if a file with the same name already exists in Sent Items. In that
            ' case the method returns False and the Outbox file stays.
            File.Move(sMessagePath, EmailClientAppSettings.Instance.RootDirectoryPath & _
                                    "Sent Items\" & emlFileName)
            Dim AlertMsg_Dispach As Microsoft.WindowsCE.Forms.Message = Microsoft.WindowsCE.Forms.Message.Create(Me.clientWnd, _
                                                                                                                  util.UWM_MA_SMTP_SEND_COMPLETE, _
                                                                                                                  New System.IntPtr(1), _
                                                                                                                  System.IntPtr.Zero)
            Microsoft.WindowsCE.Forms.MessageWindow.PostMessage(AlertMsg_Dispach)

        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Dim AlertMsg_Dispach As Microsoft.WindowsCE.Forms.Message = Microsoft.WindowsCE.Forms.Message.Create(Me.clientWnd, _
                                                                                                                  util.UWM_MA_SMTP_SEND_COMPLETE, _
                                                                                                                  New System.IntPtr(1), _
                                                                                                                  System.IntPtr.Zero)
            Microsoft.WindowsCE.Forms.MessageWindow.PostMessage(AlertMsg_Dispach)
            Return False
        End Try

        Return True
    End Function

#Region "IMAP specific methods"
    ''' <summary>
    ''' Method used to connect or use an existing network connection and then log to IMAP server
    ''' </summary>
    ''' <param name="oIMAP">pass a IMAP instance in order to connect to a  work only if provided with IMAP server settings and it is by default disconnected</param>
    ''' <returns>true - if instance is not null</returns>
    ''' <remarks>connect or use an existing network connection if required</remarks>
    Private Function ConnectToIMAPServer(ByVal oMailAccount As Email.Tools.Account, _
                                         ByRef oIMAP As Imap.ImapClient) As Boolean
        Try
            If oIMAP Is Nothing Then Return False
            ' An existing connection is dropped so every call starts with a fresh connect and
            ' login.
            If oIMAP.State = Imap.ConnectionState.Connected Then oIMAP.Disconnect()
            Dim serverInfo As New ServerInfo
            serverInfo.Host = oMailAccount.oIMAPSettings.sIMAPAddr
            serverInfo.Port = oMailAccount.oIMAPSettings.sIMAPPort
            If oMailAccount.oIMAPSettings.bUseSSL = True Then
                serverInfo.Security = ServerInfo.SecurityMode.Implicit
            Else
                serverInfo.Security = ServerInfo.SecurityMode.None
            End If
            oIMAP.Host = serverInfo
            oIMAP.Connect()
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return False
        End Try

        Try
            ' Login is attempted only when Connect left the client connected. Any other state
            ' returns False without an exception.
            If oIMAP.State = Imap.ConnectionState.Connected Then
                oIMAP.Login(oMailAccount.oIMAPSettings.sIMAPUser, _
                            oMailAccount.oIMAPSettings.sIMAPPass)
                Return True
            End If
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return False
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Semantical public functions for IMAP Client should use the same parameters list, shall be error-robust and after processing shall disconnect from the IMAP server and set the connection instance to null
    ''' </summary>
    ''' <param name="oImap"></param>
    ''' <returns></returns>
    Private Function DisconnectFromIMAPServer(ByRef oImap As Imap.ImapClient) As Boolean
        Try
            If oImap Is Nothing Then Return False
            If oImap.State = Imap.ConnectionState.Connected Then oImap.Disconnect()
            Return True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Use to get UniqueID's list of messages downloaded by the user
    ''' </summary>
    ''' <param name="oImap"></param>
    ''' <returns></returns>
    Private Function SearchForMessagesByMessageID(ByVal msgIDs As String, _
                                                  ByRef oImap As Imap.ImapClient) As List(Of Imap.MessageInfo)
        If oImap Is Nothing Then Return Nothing

        ' IDs are separated by semicolons, and empty entries such as a trailing ";" are skipped.
        ' Each ID adds its own matches. For "a;b", a finds 1 and b finds 2, so the result holds 3.
        Dim sMessageIDs() As String = msgIDs.Split(";"c)
        Dim lMessages As New List(Of Imap.MessageInfo)
        Dim lSearchResults As New List(Of Imap.MessageInfo)
        For Each sMessageID As String In sMessageIDs
            If String.IsNullOrEmpty(sMessageID) = False Then
                lSearchResults.Clear()
                Dim sUIDSearchString As New Imap.StringSearchCriteria("HEADER", _
                                                                        "Message-ID " & """" & sMessageID & """")
                lSearchResults = oImap.ListMessages(sUIDSearchString)
                ' A Nothing result for any single ID discards the earlier matches and returns
                ' Nothing for the whole list.
                If lSearchResults Is Nothing Then Return Nothing
                If lSearchResults.Count > 0 Then lMessages.AddRange(lSearchResults)
            End If
        Next
        Return lMessages
    End Function

    ''' <summary>        
    ''' Delete all the listed messages on the IMAP server and expunge the associated mail box
    ''' </summary>    
    ''' <returns>false if a step in deleting a single message failed with one step</returns>
    Private Function DeleteFromIMAPFolder(ByVal oAccount As Email.Tools.Account, _
                                          ByVal sMessageUID As String, _
                                          ByVal sIMAPFolderName As String) As Boolean
        Dim Result As Boolean = False
        Try
            If String.IsNullOrEmpty(sIMAPFolderName) Or _
                String.IsNullOrEmpty(sMessageUID) Then Return False
            'Make a local IMAP Client instance
            Dim localOIMAPClient As New Imap.ImapClient(True)
            If localOIMAPClient Is Nothing Then Return False
            'Connect to the server. Use the default connection
            If Not ConnectToIMAPServer(oAcc, localOIMAPClient) Then Return False

            'Select the specifed folder
            localOIMAPClient.Select(sIMAPFolderName)
            Dim lMessages As List(Of Imap.MessageInfo) = SearchForMessagesByMessageID(sMessageUID, _
                                                                                      localOIMAPClient)
            ' Nothing from the search is treated as nothing to delete, and the method reports
            ' success.
            If lMessages Is Nothing Then Return True

            ' DeleteMessages is called only when at least one message matched.
            If lMessages.Count > 0 Then localOIMAPClient.DeleteMessages(lMessages.ToArray)

            DisconnectFromIMAPServer(localOIMAPClient)
            'Remove the active reference from the client
            localOIMAPClient = Nothing
            Result = True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Result = False
        End Try
        Return Result
    End Function

    Private Function UploadToIMAPFolder(ByVal oAccount As Email.Tools.Account, _
                                        ByVal sEncodedEmailMessageFile As String, _
                                        ByVal sIMAPFolderName As String) As Boolean
        Dim Result As Boolean = False
        Try
            If String.IsNullOrEmpty(sIMAPFolderName) Then Return False
            ' The upload reads the local file, so it must still exist when this runs.
            If Not File.Exists(sEncodedEmailMessageFile) Then Return False
            'Make a local IMAP Client instance
            Dim localOIMAPClient As New Imap.ImapClient(True)
            If localOIMAPClient Is Nothing Then Return False
            'Connect to the server. Use the default connection
            If Not ConnectToIMAPServer(oAcc, localOIMAPClient) Then Return False
            'Select the specifed folder
            localOIMAPClient.Select(sIMAPFolderName)
            localOIMAPClient.UploadMessage(sIMAPFolderName, _
                                             sEncodedEmailMessageFile)
            DisconnectFromIMAPServer(localOIMAPClient)
            'Remove the active reference from the client
            localOIMAPClient = Nothing
            Result = True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Result = False
        End Try
        Return Result
    End Function

    Private Function SendFolderInfo(ByVal sFolderName As String) As Boolean
        If String.IsNullOrEmpty(sFolderName) Then Return False
        Dim Result As Boolean = False
        Try
            Dim FolderInfo As New util.IMAPFolderInfoStruct
            'Make a local IMAP Client instance
            Dim localOIMAPClient As New Imap.ImapClient(True)
            If localOIMAPClient Is Nothing Then Return False
            'Connect to the server. Use the default connection
            If Not ConnectToIMAPServer(oAcc, localOIMAPClient) Then Return False
            ' Examine opens the folder read-only, so reading the counts does not change the flags
            ' of any message.
            Dim mb As Imap.MailboxSelectionInfo = localOIMAPClient.Examine(sFolderName)
            If Not mb Is Nothing Then
                FolderInfo.iMessagesCount = mb.MessageCount
                FolderInfo.iRecentMessages = mb.Unseen
                FolderInfo.sFolderName = sFolderName
                FolderInfo.sAccountUID = oAcc.sAccountUID
            End If

            Dim cds As util.COPYDATASTRUCT
            ' The block sent as WM_COPYDATA (&H4A) is freed right after SendMessage. This only
            ' works because SendMessage returns after the receiver has handled and copied the
            ' data; posting the message instead would let the receiver read freed memory.
            cds.dwData = 1
            ' cbData is the marshalled size of the structure, not the managed size, so the
            ' receiver must declare the same layout to read it back.
            cds.cbData = Marshal.SizeOf(GetType(util.IMAPFolderInfoStruct))
            cds.lpData = Marshal.AllocHGlobal(cds.cbData)
            'Fill the unmanaged memory block with a copy of the structure object
            Marshal.StructureToPtr(FolderInfo, cds.lpData, False)

            Dim pcds As IntPtr = Marshal.AllocHGlobal(Marshal.SizeOf(cds))
            Marshal.StructureToPtr(cds, pcds, False)

            Dim msg As Microsoft.WindowsCE.Forms.Message = Microsoft.WindowsCE.Forms.Message.Create(clientWnd, _
                                                                                                     util.WM_COPYDATA, _
                                                                                                     New System.IntPtr(1), _
                                                                                                     pcds)
            Microsoft.WindowsCE.Forms.MessageWindow.SendMessage(msg)
            ' The SendMessage call above is synchronous, it blocks until the
            ' message is processed, then returns the result of the message
            ' processing into the message Result property
            Dim i As Integer = msg.Result.ToInt32()
            Marshal.FreeHGlobal(cds.lpData)
            Marshal.FreeHGlobal(pcds)

            DisconnectFromIMAPServer(localOIMAPClient)
            'Remove the active reference from the client
            localOIMAPClient = Nothing
            Result = True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Result = False
        End Try
        Return Result
    End Function

#End Region

End Class
