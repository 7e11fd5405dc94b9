' Drives an external mail agent process for IMAP, POP, SMTP and local message work, and turns what
' it reports into folder updates and UI events. Public request methods wrap each task as a
' MailOperation and enqueue it. The queue's PerformOperation handler quotes the arguments, checks
' connectivity, sets currentOperation and starts the agent with seven command-line arguments, the
' first being this window's handle. The agent answers through custom window messages handled in
' WndProc, and through a point-to-point queue whose entries are deserialized into messages for the
' current folder. When the agent exits, its exit code is posted back to this window and selects
' either the error path or the completion path; both clear currentOperation.
Imports System.Collections.Generic
Imports System.Text
Imports OpenNETCF
Imports OpenNETCF.net
Imports OpenNETCF.Win32
Imports System
Imports System.IO
Imports System.xml
Imports System.xml.serialization
Imports System.windows.forms
Imports Microsoft.WindowsCE.Forms
Imports OpenNETCF.WindowsCE.Messaging
Imports System.Threading
Imports System.Runtime.InteropServices

Imports DirectMailClient.util
Imports DirectMailClient.Email
Imports DirectMailClient.Email.Tools
Imports System.Data

''' <summary>
''' Built on a message window so the agent process, given Hwnd, can post progress and results back;
''' all agent feedback is therefore handled on this window's thread.
''' </summary>
<CLSCompliant(False)> _
Public Class MailClient
    Inherits MessageWindow

    Private Shared MessageIndex As Long

    ''' <summary>
    ''' Base folder of the mail store. The database handler, MailFolders and the temporary XML
    ''' written by EncodeMessage and DecodeMessage all sit under it, and "Temporary\" is appended
    ''' directly, so the value needs a trailing backslash as the default has.
    ''' </summary>
    Public rootDirectory As String
    Public WithEvents folders As MailFolders
    Private convertThread As Threading.Thread
    ''' <summary>
    ''' Passed unchanged to MailFolders when the folders are loaded in the constructor.
    ''' </summary>
    Private iIMAPDataLifeInMinutes As Integer

#Region "Client General Events"

    Event OnOutOfMemoryException()
    Event IMAPOperationStarted(ByVal imapOperation As eIMAPOperations, ByVal mailboxName As String)
    Event IMAPOperationEnded(ByVal imapOperation As eIMAPOperations, ByVal mailboxName As String, ByVal oMailMessage As MailMessage, ByVal accountEmail As String)
    Event LOCALOperationStarted(ByVal localOperation As eLOCALOperations)
    Event LOCALOperationEnded(ByVal localOperation As eLOCALOperations, ByVal mailboxName As String, ByVal oMailMessage As MailMessage, ByVal accountEmail As String)
    Event LOCALMessageSavedToLocalDraft()
    Event IMAPMailboxesReceived(ByVal oAccount As Account)
    Event LOCALError(ByVal localOperation As eLOCALOperations, ByVal ecError As eMailClientErrors)
    Event NoInternetConnection()
    Event StartBeep()
    Event StopBeep()
    Event ShowPleaseWaitMessage()
#End Region

    ''' <summary>
    ''' Settings loaded from file; Nothing when loading failed, in which case the accounts property
    ''' also returns Nothing.
    ''' </summary>
    Private oAccountsSettingsAndData As Tools.Settings
    ''' <summary>
    ''' Read end of the queue the agent's message data arrives on; each new entry raises
    ''' DataOnQueueChanged.
    ''' </summary>
    Private WithEvents oMAP2PMessageQueue As P2PMessageQueue
    ''' <summary>
    ''' Operations are serialized through this queue; its PerformOperation event starts each one in
    ''' turn.
    ''' </summary>
    Public WithEvents emailOperationsQueue As New MailOperationsQueue
    ''' <summary>
    ''' The operation the agent is working on. It is set just before dispatch and cleared on
    ''' completion, on error or when conversion completes. Its mailbox fields keep the unquoted
    ''' names, so folder lookups made while handling results match the folder names.
    ''' </summary>
    Public currentOperation As MailOperation
    ''' <summary>
    ''' The running agent process; WithEvents so its Exited event can report the exit code. It is
    ''' replaced for each operation and disposed when the exit message arrives.
    ''' </summary>
    Public WithEvents oDirectMUA As System.Diagnostics.Process

    ''' <summary>
    ''' Every agent notification lands here, with its numbers carried in WParam and LParam; only the
    ''' listed messages are handled and all others go to the base window.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        Dim copyData As COPYDATASTRUCT
        Dim folderInfo As IMAPFolderInfoStruct
        Dim oMailMessage As MailMessage
        Dim sUID As String
        Dim oAccount As Account

        Select Case m.Msg
            Case UWM_MA_STARTED
                ' The start methods post or send this message right after the process starts, so
                ' the flag shows the operation is now running in the agent.
                If currentOperation IsNot Nothing Then currentOperation.bProcessingInMA = True
            Case UWM_MA_EXITED
                ' The exit code arrives in WParam from oDirectMUA_Exited. The process object is
                ' released before branching, so the next operation can create its own.
                If oDirectMUA IsNot Nothing Then oDirectMUA.Dispose()
                oDirectMUA = Nothing
                If currentOperation IsNot Nothing Then
                    currentOperation.bProcessingInMA = False
                    ' A zero exit code means success. Any other value is handed on as the error
                    ' code: an exit code of 5 reaches MAHandleOperationError as eMailClientErrors
                    ' value 5.
                    If m.WParam.ToInt32 <> 0 Then
                        MAHandleOperationError(currentOperation, m.WParam.ToInt32, m.LParam.ToInt32)
                    Else
                        MAHandleOperationEnded(currentOperation, m.WParam.ToInt32, m.LParam.ToInt32)
                    End If
                End If
            Case UWM_MC_CONVERSION_STARTED
                RaiseEvent LOCALConversionStarted()
            Case UWM_MC_CONVERSION_COMPLETED
                RaiseEvent LOCALConversionComplete(m.WParam.ToInt32, m.LParam.ToInt32)
                ' Conversion runs in-process on a thread rather than in the agent, so this
                ' message, not an agent exit, is what ends the operation.
                currentOperation = Nothing
            Case UWM_MC_CONVERSION_ERROR
                RaiseEvent LOCALConversionError()
            Case UWM_MC_CONVERSION_PROGRESS
                RaiseEvent LOCALConversionProgress(m.WParam.ToInt32, m.LParam.ToInt32)
            Case WM_COPYDATA
                ' LParam points to a COPYDATASTRUCT. Only payload kind 1 in WParam is read, as an
                ' IMAPFolderInfoStruct at lpData; other kinds are ignored.
                copyData = CType(Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)
                If m.WParam.ToInt32 = 1 Then
                    folderInfo = CType(Marshal.PtrToStructure(copyData.lpData, GetType(IMAPFolderInfoStruct)), IMAPFolderInfoStruct)
                    folders.UpdateIMAPFolderCount(folderInfo, Me)
                End If
            Case UWM_MA_POP_SERVER_CONNECTED
                If currentOperation IsNot Nothing Then
                    ' Silent operations run without progress events; only the counters are still
                    ' kept.
                    If Not currentOperation.bSilentOperation Then
                        RaiseEvent POPServerConnected(crtReceiveAccountName, m.WParam.ToInt32, m.LParam.ToInt32)
                    End If
                End If
            Case UWM_MA_POP_DOWNLOAD_PROGRESS
                If currentOperation IsNot Nothing Then
                    If Not currentOperation.bSilentOperation Then
                        RaiseEvent POPReceiveProgress(crtReceiveAccountName, m.WParam.ToInt32, m.LParam.ToInt32)
                    End If
                End If
            Case UWM_MA_POP_DOWNLOAD_COMPLETE
                ' WParam is the number of messages downloaded for one account. It is summed across
                ' the batch and reported when the last account finishes.
                totalNrOfReceivedMessages += m.WParam.ToInt32
            Case UWM_MA_SMTP_SEND_COMPLETE
                iSentMessages += 1
                ' A send-complete that arrives after the operation was cleared only bumps the
                ' counter.
                If currentOperation Is Nothing Then Return

                sUID = ""
                If currentOperation.oMailMessage IsNot Nothing Then sUID = currentOperation.oMailMessage.messageID

                ' The sent message is looked up in the database by messageID, so the copy removed
                ' from Outbox is the stored one. When the operation has no message, an empty UID
                ' is used.
                oMailMessage = PECDBHandler.Instance.GetLocalEmailMessageFromUID(sUID)
                If oMailMessage IsNot Nothing AndAlso folders.Outbox.messages.Count > 0 Then
                    folders.Outbox.DeleteMailMessage(oMailMessage, Me)
                    ' Only SEND_LOCAL_MESSAGE sends are filed into the local Sent folder;
                    ' SEND_IMAP_MESSAGE sends are only removed from Outbox here.
                    If CType([Enum].Parse(GetType(eSMTPOperations), currentOperation.subEmailOperation, True), eSMTPOperations) = eSMTPOperations.SEND_LOCAL_MESSAGE AndAlso folders.Sent IsNot Nothing Then
                        folders.Sent.AddMailMessage(oMailMessage, False, Me, True)
                    End If
                End If

                ' The completion event waits for the last expected message. With three outbox
                ' messages, iTotalMessagesToSend is 3; each sending-message notice lifts
                ' iCurrentMessageToSend to 1, 2, then 3, and only the send-complete after the
                ' third raises SMTPSendCompleted.
                If iCurrentMessageToSend >= iTotalMessagesToSend Then
                    RaiseEvent SMTPSendCompleted(oMailMessage, iSentMessages, iTotalMessagesToSend)
                End If
            Case UWM_MA_SMTP_SENDING_MESSAGE
                If currentOperation Is Nothing Then Return

                ' Progress needs the account name; for an unknown account the counter is left
                ' untouched.
                oAccount = accounts.ReturnAccountBasedOnEmailAddress(currentOperation.sAccountMailAddress)
                If oAccount Is Nothing Then Return

                iCurrentMessageToSend += 1
                RaiseEvent SMTPSendingMessage(oAccount.sAccountName, iCurrentMessageToSend, iTotalMessagesToSend)
            ' All four protocol error messages share one path: WParam is the error code and LParam
            ' is passed along.
            Case UWM_MA_POP_ERROR, UWM_MA_IMAP_ERROR, UWM_MA_SMTP_ERROR, UWM_MA_LOCAL_ERROR
                If currentOperation IsNot Nothing Then
                    MAHandleOperationError(currentOperation, m.WParam.ToInt32, m.LParam.ToInt32)
                End If
            Case Else
                ' Unhandled messages get the base window's default processing.
                MyBase.WndProc(m)
        End Select
    End Sub

    ''' <summary>
    ''' Shared failure path for agent error messages, non-zero exit codes and processes that failed
    ''' to start. It dispatches on the operation's mode to the protocol-specific handler.
    ''' </summary>
    Private Sub MAHandleOperationError(ByVal operation As MailOperation, ByVal wParam As Integer, ByVal lParam As Integer)
        RaiseEvent StopBeep()
        ' currentOperation is cleared before dispatch, so queue data arriving after the error is
        ' not filed: the check in oMAP2PMessageQueue_DataOnQueueChanged leaves it to be dropped.
        currentOperation = Nothing
        If operation Is Nothing Then
            Return
        End If

        Select Case operation.currentEmailOperationMode
            Case eMailOperationMode.IMAP
                IMAPHandleError(operation, wParam)
            Case eMailOperationMode.LOCAL
                RaiseEvent LOCALError(operation.subEmailOperation, wParam)
            Case eMailOperationMode.POP
                ' For POP, LParam is passed as the received-message count, and the error is
                ' flagged for caching.
                POPHandleReceiveError(crtReceiveAccountName, wParam, lParam, True)
            Case eMailOperationMode.SMTP
                SMTPHandleErrors(operation, wParam)
        End Select
    End Sub

    ''' <summary>
    ''' Success path reached on a zero exit code; it clears currentOperation first, like the error
    ''' path.
    ''' </summary>
    Private Sub MAHandleOperationEnded(ByVal operation As MailOperation, ByVal wParam As Integer, ByVal lParam As Integer)
        RaiseEvent StopBeep()
        currentOperation = Nothing
        If operation Is Nothing Then
            Return
        End If

        Select Case operation.currentEmailOperationMode
            Case eMailOperationMode.IMAP
                IMAPOperationHasEnded(operation)
            Case eMailOperationMode.LOCAL
                RaiseEvent LOCALOperationEnded(operation.subEmailOperation, operation.sMailBoxName, operation.oMailMessage, operation.sAccountMailAddress)
            Case eMailOperationMode.POP
                ' One POP operation covers one account, so the complete event waits until
                ' CheckIfReceiveIsComplete shows every active account has been started.
                If CheckIfReceiveIsComplete() Then
                    RaiseEvent POPReceiveComplete(totalNrOfReceivedMessages, operation.bSilentOperation)
                End If
        End Select
    End Sub

#Region "MAILCLIENT CONVERSION EVENTS"
    Public Event LOCALConversionStarted()
    Public Event LOCALConversionError()
    Public Event LOCALConversionProgress(ByVal messageNo As Integer, ByVal messageCount As Integer)
    Public Event LOCALConversionComplete(ByVal totalConvertedMessages As Integer, ByVal numberOfInvalidMessages As Integer)
#End Region

#Region "IMAP Events"
    Event IMAPMessageBodyReceived(ByVal oAccount As Account, ByVal sFolderName As String, ByVal oMailMessage As MailMessage)
    Event IMAPMessagesInfoReceived(ByVal oAccount As Account, ByVal folderName As String)
    Event IMAPError(ByVal AccountName As String, ByVal eError As eMailClientErrors)

    ''' <summary>
    ''' Applies account-level recovery for some IMAP errors before reporting the error under the
    ''' account's name.
    ''' </summary>
    Private Sub IMAPHandleError(ByVal operation As MailOperation, ByVal eError As eMailClientErrors)
        Dim oAccount = accounts.ReturnAccountBasedOnEmailAddress(operation.sAccountMailAddress)
        If oAccount Is Nothing Then
            Return
        End If

        If eError = eMailClientErrors.CREATING_DEFAULT_FOLDERS_FAILED Then
            ' When the server's default folders cannot be created, the account switches to local
            ' folders, and CreateDefaultMailboxes stops queuing for it.
            oAccount.oIMAPSettings.bUseLocalFolders = True
        End If

        If eError = eMailClientErrors.FETCHING_FOLDERS_LIST_PARTIALY_RECEIVED Then
            ' A partly received folder list is still loaded, so the folders that did arrive are
            ' shown.
            folders.LoadImapFoldersForAccount(oAccount)
        End If

        RaiseEvent IMAPError(oAccount.sAccountName, eError)
    End Sub

    Private Sub IMAPOperationHasEnded(ByVal operation As MailOperation)
        Dim oAccount = accounts.ReturnAccountBasedOnEmailAddress(operation.sAccountMailAddress)
        If oAccount Is Nothing Then
            Return
        End If

        ' subEmailOperation is parsed case-insensitively by name or numeric value into the IMAP
        ' sub-operation.
        Dim imapOperation As eIMAPOperations = [Enum].Parse(GetType(eIMAPOperations), operation.subEmailOperation, True)

        Select Case imapOperation
            Case eIMAPOperations.RENAME_FOLDER
                Dim oFolder As MailFolder = folders.ReturnFolderBasedOnAccountAndFolderName(oAccount, operation.sMailBoxName)
                If oFolder IsNot Nothing Then
                    ' The raw new name is kept for server commands. The alias shown to the user is
                    ' decoded from the modified UTF-7 that IMAP uses for mailbox names.
                    oFolder.name = operation.sMessagePartID_or_sMailBoxName2
                    oFolder.aliasName = ConvertModifiedUTF7ToUnicode(operation.sMessagePartID_or_sMailBoxName2)
                End If
                folders.LoadImapFoldersForAccount(oAccount)
            Case eIMAPOperations.LIST_MAILBOXES, eIMAPOperations.CREATE_FOLDER, eIMAPOperations.DELETE_FOLDER, eIMAPOperations.CREATE_DEFAULT_MAILBOXES
                folders.LoadImapFoldersForAccount(oAccount)
            Case eIMAPOperations.DELETE_MESSAGE, eIMAPOperations.MOVE_MESSAGE
                Dim oFolder = folders.ReturnFolderBasedOnAccountAndFolderName(oAccount, operation.sMailBoxName)
                If oFolder Is Nothing Then
                    Exit Select
                End If

                ' Deleting or moving applies to the selected messages when any are marked;
                ' otherwise it applies to the message currently open.
                If oFolder.NumberOfSelectedMessages > 0 Then
                    oFolder.RemoveMarkedMessages()
                ElseIf oFolder.CurrentMailMessage IsNot Nothing Then
                    oFolder.RemoveMessageWithUID(oFolder.CurrentMailMessage.messageID, oFolder.CurrentMailMessage.sequenceNumber)
                End If
            Case eIMAPOperations.FETCH_MORE_MESSAGES_INFO, eIMAPOperations.FETCH_EXISTING_MESSAGES_INFO
                Dim oFolder As MailFolder = folders.ReturnFolderBasedOnAccountAndFolderName(oAccount, operation.sMailBoxName)
                If oFolder Is Nothing Then
                    Exit Select
                End If

                ' Fetching more or existing headers renumbers the folder's messages before sorting
                ' by date; a first fetch only sorts.
                oFolder.UpdateMessagesSequence(rootDirectory)
                oFolder.SortAllEmailsByDate()
            Case eIMAPOperations.FETCH_FIRST_MESSAGES_INFO
                Dim oFolder As MailFolder = folders.ReturnFolderBasedOnAccountAndFolderName(oAccount, operation.sMailBoxName)
                If oFolder Is Nothing Then
                    Exit Select
                End If

                oFolder.SortAllEmailsByDate()
            Case eIMAPOperations.FETCH_COMPLETE_ENCODED_MESSAGE
                RaiseEvent IMAPMessageBodyReceived(oAccount, operation.sMailBoxName, operation.oMailMessage)
        End Select

        Dim sMailbox = operation.sMailBoxName
        ' After a rename, the ended event carries the new name, so listeners can find the folder
        ' under it.
        If imapOperation = eIMAPOperations.RENAME_FOLDER Then sMailbox = operation.sMessagePartID_or_sMailBoxName2
        RaiseEvent IMAPOperationEnded(operation.subEmailOperation, sMailbox, operation.oMailMessage, operation.sAccountMailAddress)
    End Sub

    ''' <summary>
    ''' Starts the agent for one IMAP sub-operation; it is called from the queue handler with a copy
    ''' whose mailbox arguments are already quoted.
    ''' </summary>
    Public Sub PerformIMAPOperation(ByVal operation As MailOperation)
        Dim imapOperation As eIMAPOperations = [Enum].Parse(GetType(eIMAPOperations), operation.subEmailOperation, True)
        ' Silent operations raise no start event.
        If Not operation.bSilentOperation Then RaiseEvent IMAPOperationStarted(imapOperation, operation.sMailBoxName)

        Dim oAccount = accounts.ReturnAccountBasedOnEmailAddress(operation.sAccountMailAddress)
        Try
            oDirectMUA = New System.Diagnostics.Process()
            oDirectMUA.StartInfo.FileName = DevicePath("\Flashdisk\Pronto\MailAgent.exe")

            Dim sMessageUID = "0"
            If operation.oMailMessage IsNot Nothing Then sMessageUID = operation.oMailMessage.messageID

            ' Seven space-separated arguments: window handle for replies, mode, sub-operation
            ' number, account address, message UID or "0", part ID or second mailbox name, and
            ' mailbox name.
            oDirectMUA.StartInfo.Arguments = String.Format("{0} {1} {2} {3} {4} {5} {6}", _
                    CType(Me.Hwnd, Integer).ToString, CInt(eMailOperationMode.IMAP), CInt(imapOperation), _
                        operation.sAccountMailAddress, sMessageUID, operation.sMessagePartID_or_sMailBoxName2, operation.sMailBoxName)

            oDirectMUA.EnableRaisingEvents = True
            If oDirectMUA.Start = False Then
                oDirectMUA = Nothing
                ' A failed start goes through the error path with currentOperation, which the
                ' dispatcher has already set to this operation, so the operation is ended and
                ' reported.
                MAHandleOperationError(currentOperation, eMailClientErrors.CANNOT_START_IMAP_OPERATION, 1)
                Return
            End If
            ' Posted, so bProcessingInMA is set when the window next processes its messages.
            MessageWindow.PostMessage(Microsoft.WindowsCE.Forms.Message.Create(Me.Hwnd, UWM_MA_STARTED, IntPtr.Zero, IntPtr.Zero))
        Catch ex As Exception
            oDirectMUA = Nothing
            MAHandleOperationError(currentOperation, eMailClientErrors.CANNOT_START_IMAP_OPERATION, 1)
        End Try
    End Sub

    ''' <summary>
    ''' The cookie must be an Account; folders passes one through RetrieveMailboxesList.
    ''' </summary>
    Public Sub ListMailboxes(ByVal oCookie As Object)
        Dim oAccount As Account = TryCast(oCookie, Account)
        emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.IMAP, eIMAPOperations.LIST_MAILBOXES, oAccount.sEmailAddress, Nothing, Nothing, Nothing, False), Me)
    End Sub

    Public Sub CreateDefaultMailboxes(ByVal oCookie As Object)
        Dim oAccount As Account = TryCast(oCookie, Account)
        ' Accounts that keep their folders locally get no server-side default mailboxes.
        If oAccount.oIMAPSettings.bUseLocalFolders = False Then
            emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.IMAP, eIMAPOperations.CREATE_DEFAULT_MAILBOXES, oAccount.sEmailAddress, Nothing, Nothing, Nothing, False), Me)
        End If
    End Sub

    ''' <summary>
    ''' The account is found through the folder's accountUID, and the folder name becomes the
    ''' mailbox argument.
    ''' </summary>
    Public Sub FetchFirstMessagesinfo(ByVal oCookie As Object)
        Dim oFolder As MailFolder = TryCast(oCookie, MailFolder)
        emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.IMAP, eIMAPOperations.FETCH_FIRST_MESSAGES_INFO, accounts.ReturnAccountBasedOnAccountUID(oFolder.accountUID).sEmailAddress, Nothing, Nothing, oFolder.name, False), Me)
    End Sub

    Public Sub FetchExistingMessagesinfo(ByVal oCookie As Object)
        Dim oFolder As MailFolder = TryCast(oCookie, MailFolder)
        emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.IMAP, eIMAPOperations.FETCH_EXISTING_MESSAGES_INFO, accounts.ReturnAccountBasedOnAccountUID(oFolder.accountUID).sEmailAddress, Nothing, Nothing, oFolder.name, False), Me)
    End Sub

    Public Sub FetchMoreMessagesinfo(ByVal oCookie As Object)
        Dim oFolder As MailFolder = TryCast(oCookie, MailFolder)
        emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.IMAP, eIMAPOperations.FETCH_MORE_MESSAGES_INFO, accounts.ReturnAccountBasedOnAccountUID(oFolder.accountUID).sEmailAddress, Nothing, Nothing, oFolder.name, False), Me)
    End Sub

    ''' <summary>
    ''' The message's own account address is used, and the folder name is the mailbox the body is
    ''' fetched from.
    ''' </summary>
    Public Sub FetchMessageBody(ByVal oMailMessage As MailMessage, ByVal oFolder As MailFolder)
        emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.IMAP, eIMAPOperations.FETCH_COMPLETE_ENCODED_MESSAGE, oMailMessage.sCurrentAccountMailAddress, oMailMessage, Nothing, oFolder.name, False), Me)
    End Sub

    Public Sub SetFlagsForIMAPMessage(ByVal oMailMessage As MailMessage)
        ' Flags are ORed into one byte: a message both replied to and forwarded carries
        ' FLAG_ANSWERED Or FLAG_FORWARDED. With neither flag set, nothing is queued.
        Dim nFlags As Byte = 0

        If oMailMessage.replied = True Then nFlags = nFlags Or eMessageFlags.FLAG_ANSWERED
        If oMailMessage.forwarded = True Then nFlags = nFlags Or eMessageFlags.FLAG_FORWARDED

        If nFlags > 0 Then
            ' The flag byte travels in the part-ID slot, so it reaches the agent as the sixth
            ' argument.
            emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.IMAP, eIMAPOperations.SET_MESSAGE_FLAGS, oMailMessage.sCurrentAccountMailAddress, oMailMessage, nFlags, oMailMessage.parentFolder.name, False), Me)
        End If

    End Sub
#End Region

#Region "POP Events"
    Event POPServerConnected(ByVal AccountName As String, ByVal MessageCount As Integer, ByVal MessagesSize As Integer)
    Event POPServerEmailsSize(ByVal MessagesSize As Integer, ByVal MessageCount As Integer)
    Event POPErrorReceiving(ByVal AccountName As String, ByVal eError As eMailClientErrors, ByVal bCacheThisError As Boolean)
    Event POPReceiveProgress(ByVal AccountName As String, ByVal MessageNo As Integer, ByVal MessageCount As Integer)
    Event POPReceiveComplete(ByVal iNrOfReceivedMessages As Integer, ByVal isSilentOperation As Boolean)

    ''' <summary>
    ''' Name and ordinal of the account whose POP receive is under way; the POP events and the
    ''' completion check read them.
    ''' </summary>
    Private crtReceiveAccountName As String
    Private crtReceiveAccountNr As Integer
    Private isManuallyCanceledReceive As Boolean = False
    Public totalNrOfReceivedMessages As Integer = 0

    ''' <summary>
    ''' Receive is done when the number of POP operations started equals the number of active POP
    ''' accounts. With two active accounts, the first exit leaves the count at 1 (not done) and the
    ''' second makes it 2 (done).
    ''' </summary>
    Private Function CheckIfReceiveIsComplete() As Boolean
        Return accounts.ActivePOPAccountsForReceiving.Count = crtReceiveAccountNr
    End Function

    ''' <summary>
    ''' If any account is set as Active; Connect to the account's POP Server and start downloading emails
    ''' </summary>
    Public Sub ReceiveMessages()
        ' The counters are reset for the whole batch before any account is queued.
        totalNrOfReceivedMessages = 0
        crtReceiveAccountNr = 0

        For Each oAccount In oAccountsSettingsAndData.Accounts.ActivePOPAccountsForReceiving()
            ' One POP operation per active account, with no sub-operation;
            ' ReceiveMessagesFromAccount supplies "0" for the unused arguments.
            emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.POP, Nothing, oAccount.sEmailAddress, Nothing, Nothing, Nothing, False), Me)
        Next
    End Sub

    ''' <summary>
    ''' The chosen Drafts, Inbox, Sent and Trash folders are valid only if all four are set, are
    ''' pairwise different and exist for the account.
    ''' </summary>
    Public Function AreDefaultFoldersValid(ByVal oAccount As Account) As Boolean
        Dim oUserFoldersSettings = oAccount.oIMAPSettings
        If String.IsNullOrEmpty(oUserFoldersSettings.sUserSelectedDraftsFolder) OrElse _
           String.IsNullOrEmpty(oUserFoldersSettings.sUserSelectedInboxFolder) OrElse _
           String.IsNullOrEmpty(oUserFoldersSettings.sUserSelectedSentFolder) OrElse _
           String.IsNullOrEmpty(oUserFoldersSettings.sUserSelectedTrashFolder) Then
            Return False
        End If

        ' Each name is compared with the ones before it. With Drafts "Drafts", Inbox "INBOX" and
        ' Sent "Drafts", the check fails at Sent.
        Dim oPersonalFoldersList As New List(Of String)
        oPersonalFoldersList.Add(oUserFoldersSettings.sUserSelectedDraftsFolder)

        If oPersonalFoldersList.Contains(oUserFoldersSettings.sUserSelectedInboxFolder) Then
            Return False
        Else
            oPersonalFoldersList.Add(oUserFoldersSettings.sUserSelectedInboxFolder)
        End If

        If oPersonalFoldersList.Contains(oUserFoldersSettings.sUserSelectedSentFolder) Then
            Return False
        Else
            oPersonalFoldersList.Add(oUserFoldersSettings.sUserSelectedSentFolder)
        End If

        If oPersonalFoldersList.Contains(oUserFoldersSettings.sUserSelectedTrashFolder) Then
            Return False
        End If

        ' Distinct names must also exist in the account's folders.
        If Me.folders.FolderExists(oUserFoldersSettings.sUserSelectedDraftsFolder, oAccount) = False OrElse _
           Me.folders.FolderExists(oUserFoldersSettings.sUserSelectedInboxFolder, oAccount) = False OrElse _
           Me.folders.FolderExists(oUserFoldersSettings.sUserSelectedSentFolder, oAccount) = False OrElse _
           Me.folders.FolderExists(oAccount.oIMAPSettings.sUserSelectedTrashFolder, oAccount) = False Then
            Return False
        End If

        oUserFoldersSettings = Nothing

        Return True
    End Function

    Private Sub POPHandleReceiveError(ByVal AccountName As String, ByVal eError As eMailClientErrors, ByVal iReceivedMessages As Integer, ByVal bCacheThisError As Boolean)
        ' The event uses crtReceiveAccountName rather than the AccountName argument.
        RaiseEvent POPErrorReceiving(crtReceiveAccountName, eError, bCacheThisError)
    End Sub

    ''' <summary>
    ''' Exited is raised off the UI thread, so the exit code is posted to the window and handled in
    ''' WndProc in order with the agent's other messages.
    ''' </summary>
    Private Sub oDirectMUA_Exited(ByVal sender As Object, ByVal e As System.EventArgs) Handles oDirectMUA.Exited
        MessageWindow.PostMessage(Microsoft.WindowsCE.Forms.Message.Create(Me.Hwnd, UWM_MA_EXITED, New IntPtr(oDirectMUA.ExitCode), IntPtr.Zero))
    End Sub

    Private Sub ReceiveMessagesFromAccount(ByVal sAccountEmailAddress As String)
        ' The account counter rises before the start attempt, so a failed start still counts
        ' toward CheckIfReceiveIsComplete.
        crtReceiveAccountNr += 1
        crtReceiveAccountName = accounts.ReturnAccountBasedOnEmailAddress(sAccountEmailAddress).sAccountName
        Try

            oDirectMUA = New System.Diagnostics.Process()
            oDirectMUA.StartInfo.FileName = DevicePath("\Flashdisk\Pronto\MailAgent.exe")
            ' POP needs only the account address; sub-operation, UID, part and mailbox are fixed
            ' "0".
            oDirectMUA.StartInfo.Arguments = String.Format("{0} {1} {2} {3} {4} {5} {6}", _
                        CType(Me.Hwnd, Integer).ToString, CInt(eMailOperationMode.POP), "0", _
                        sAccountEmailAddress, "0", "0", "0")

            oDirectMUA.EnableRaisingEvents = True
            If oDirectMUA.Start = False Then
                oDirectMUA = Nothing
                MAHandleOperationError(currentOperation, eMailClientErrors.CANNOT_START_POP_OPERATION, 1)
                Return
            End If
            MessageWindow.PostMessage(Microsoft.WindowsCE.Forms.Message.Create(Me.Hwnd, UWM_MA_STARTED, IntPtr.Zero, IntPtr.Zero))
        Catch ex As Exception
            oDirectMUA = Nothing
            MAHandleOperationError(currentOperation, eMailClientErrors.CANNOT_START_POP_OPERATION, 1)
        End Try
    End Sub
#End Region

#Region "SMTP Events"
    Event SMTPServerConnected(ByVal accountName As String, ByVal messageCount As Integer)
    Event SMTPSendingMessage(ByVal accountName As String, ByVal messageNo As Integer, ByVal messagecount As Integer)
    Event SMTPSendCompleted(ByVal oMailMessage As MailMessage, ByVal messagesSent As Integer, ByVal messagesCount As Integer)
    Event SMTPError(ByVal AccountName As String, ByVal eError As eMailClientErrors, ByVal iSentMessages As Integer, ByVal iTotalMessagesToSend As Integer)
    Enum SMTPErrors
        UNABLE_TO_CONNECT
        CONNECTION_LOST
        OPERATION_MANUALLY_CANCELED
        ERROR_SENDING_EMAILS
    End Enum

    Private sOriginalDeviceName As String = ""
    Private iSentMessages As Integer = 0
    Private iCurrentMessageToSend As Integer = 0
    Public iTotalMessagesToSend As Integer = 0

    ''' <summary>
    ''' The SMTP error is reported with the running sent and total counts, so the UI can show how
    ''' far the batch got.
    ''' </summary>
    Private Sub SMTPHandleErrors(ByVal operation As MailOperation, ByVal eError As eMailClientErrors)
        Dim oAccount = accounts.ReturnAccountBasedOnEmailAddress(operation.sAccountMailAddress)
        If oAccount Is Nothing Then
            Return
        End If

        RaiseEvent SMTPError(oAccount.sAccountName, eError, iSentMessages, iTotalMessagesToSend)
    End Sub

    Private Function PostSendMessageOperation(ByVal oMailMessage As MailMessage) As Boolean
        Dim oAccount = accounts.ReturnAccountBasedOnEmailAddress(oMailMessage.sCurrentAccountMailAddress)
        ' A message is sent as SEND_IMAP_MESSAGE only if it is an IMAP message and its account's
        ' default folders pass AreDefaultFoldersValid; otherwise SEND_LOCAL_MESSAGE is used.
        ' AndAlso skips the folder check for local messages.
        emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.SMTP, IIf(oMailMessage.imapMessage AndAlso AreDefaultFoldersValid(oAccount), eSMTPOperations.SEND_IMAP_MESSAGE, eSMTPOperations.SEND_LOCAL_MESSAGE), oAccount.sEmailAddress, oMailMessage, Nothing, Nothing, False), Me)
    End Function

    ''' <summary>
    ''' Send a given message to outbox; connect to SMTP Server and send it; save message as sent
    ''' </summary>
    ''' <param name="oMailMessage">Mail message to be sent</param>
    Public Function SendEmailMessage(ByVal oMailMessage As MailMessage) As Boolean

        ' A single send is a batch of one, so the completion check in WndProc fires after its
        ' first send-complete.
        iTotalMessagesToSend = 1
        iCurrentMessageToSend = 0
        iSentMessages = 0

        PostSendMessageOperation(oMailMessage)

    End Function

    ''' <summary>
    ''' Takes all emails from outbox; Connect to SMTP Server and send them; As each email is sent to the Server it is saved as sent
    ''' </summary>
    Public Function SendAllEmailMessages() As Boolean

        Dim oOutboxMessages As New List(Of MailMessage)
        iTotalMessagesToSend = 0
        iCurrentMessageToSend = 0
        iSentMessages = 0

        ' The outbox is copied, so later removals from Outbox on send completion do not change the
        ' list being walked.
        If folders.Outbox IsNot Nothing AndAlso folders.Outbox.messages.Count > 0 Then oOutboxMessages.AddRange(folders.Outbox.messages)

        For Each oMailMessage In oOutboxMessages
            For Each oAccount In accounts.Items
                ' Only messages whose account has SMTP active are counted and queued; a message
                ' matching no active account stays in Outbox and is not part of the total.
                If oMailMessage.sCurrentAccountMailAddress = oAccount.sEmailAddress AndAlso oAccount.oSMTPSettings.bActive = True Then
                    iTotalMessagesToSend += 1
                    PostSendMessageOperation(oMailMessage)
                End If
            Next
        Next
    End Function
#End Region

    ''' <summary>
    ''' Local sub-operations run in the agent without a network check; message conversion runs
    ''' in-process instead.
    ''' </summary>
    Public Sub PerformLOCALOperation(ByVal operation As MailOperation)
        Dim localOperation As eLOCALOperations = [Enum].Parse(GetType(eLOCALOperations), operation.subEmailOperation, True)
        Select Case localOperation
            Case eLOCALOperations.CONVERT_MESSAGES
                ' Conversion runs on a background thread here and reports through the conversion
                ' window messages, so no agent is started.
                Me.ConvertAllLocalMessagesFormXPMLToEML()
                Exit Sub
            Case eLOCALOperations.DECODE_MESSAGE, eLOCALOperations.ENCODE_MESSAGE, eLOCALOperations.SAVE_ATTACHMENT, eLOCALOperations.SAVE_ALL_ATTACHMENTS
                RaiseEvent LOCALOperationStarted(localOperation)
        End Select

        Try
            oDirectMUA = New System.Diagnostics.Process()
            oDirectMUA.StartInfo.FileName = DevicePath("\Flashdisk\Pronto\MailAgent.exe")

            Dim sUID = "0"
            If operation.oMailMessage IsNot Nothing Then sUID = operation.oMailMessage.messageID

            ' Local work has no account, so the account argument is fixed "0".
            oDirectMUA.StartInfo.Arguments = String.Format("{0} {1} {2} {3} {4} {5} {6}", _
                    CType(Me.Hwnd, Integer).ToString, CInt(eMailOperationMode.LOCAL), CInt(localOperation), _
                    "0", sUID, operation.sMessagePartID_or_sMailBoxName2, operation.sMailBoxName)

            oDirectMUA.EnableRaisingEvents = True
            If oDirectMUA.Start = False Then
                oDirectMUA = Nothing
                ' Because the mode is LOCAL, this failure is reported as LOCALError carrying this
                ' code.
                MAHandleOperationError(currentOperation, eMailClientErrors.CANNOT_START_IMAP_OPERATION, 1)
                Return
            End If
            ' SendMessage is synchronous, so bProcessingInMA is already set when this method
            ' returns.
            MessageWindow.SendMessage(Microsoft.WindowsCE.Forms.Message.Create(Me.Hwnd, UWM_MA_STARTED, IntPtr.Zero, IntPtr.Zero))
        Catch ex As Exception
            oDirectMUA = Nothing
            MAHandleOperationError(currentOperation, eMailClientErrors.CANNOT_START_IMAP_OPERATION, 1)
        End Try

    End Sub

    ''' <summary>
    ''' Starts the agent to send one message; the sub-operation selects between local and IMAP
    ''' handling of the sent copy.
    ''' </summary>
    Public Sub SendEmailMessage(ByVal accountEmailAddress As String, ByVal mail As MailMessage, ByVal SMTPOperation As eSMTPOperations)
        Dim oAccount = accounts.ReturnAccountBasedOnEmailAddress(accountEmailAddress)
        Try
            oDirectMUA = New System.Diagnostics.Process()
            oDirectMUA.StartInfo.FileName = DevicePath("\Flashdisk\Pronto\MailAgent.exe")

            Dim sUID = "0"
            If mail IsNot Nothing Then sUID = mail.messageID

            oDirectMUA.StartInfo.Arguments = String.Format("{0} {1} {2} {3} {4} {5} {6}", _
                    CType(Me.Hwnd, Integer).ToString, CInt(eMailOperationMode.SMTP), CInt(SMTPOperation), _
                     accountEmailAddress, sUID, "0", "0")

            oDirectMUA.EnableRaisingEvents = True
            If oDirectMUA.Start = False Then
                oDirectMUA = Nothing
                ' A failed start reaches SMTPHandleErrors as UNKNOWN_ERROR.
                MAHandleOperationError(currentOperation, eMailClientErrors.UNKNOWN_ERROR, 1)
                Return
            End If
            MessageWindow.SendMessage(Microsoft.WindowsCE.Forms.Message.Create(Me.Hwnd, UWM_MA_STARTED, IntPtr.Zero, IntPtr.Zero))
        Catch ex As Exception
            oDirectMUA = Nothing
            MAHandleOperationError(currentOperation, eMailClientErrors.UNKNOWN_ERROR, 1)
        End Try

    End Sub

    Public Sub HandleOutOfMemoryError()
        RaiseEvent OnOutOfMemoryException()
    End Sub

    Public Sub ShowPleaseWait()
        RaiseEvent ShowPleaseWaitMessage()
    End Sub

    ''' <summary>
    ''' Loads settings and the database, then creates the folders and the data queue; these steps
    ''' need the root directory to exist.
    ''' </summary>
    Public Sub New(ByVal sAccountsSettingsAndDataPath As String, ByVal sEmailNameCounterFile As String, ByVal PopFoldersAliasNames() As String, _
                   ByVal sLocalizedDefaultWord As String, ByVal sLocalizedPOPWord As String, ByVal sLocalizedIMAPWord As String, _
                   ByVal iImapDataLife As Integer, Optional ByVal RootDir As String = "\Flashdisk\Mail\")

        iIMAPDataLifeInMinutes = iImapDataLife

        oAccountsSettingsAndData = Tools.Settings.FromFile(sAccountsSettingsAndDataPath)
        ' Registers the custom message IDs that WndProc compares against, before any agent can be
        ' started.
        Util.RegisterCustomWindowsMessages()

        If oAccountsSettingsAndData IsNot Nothing Then
            ' The path is kept on the settings so later saves go back to the same file.
            oAccountsSettingsAndData.SetXMLFile(sAccountsSettingsAndDataPath)

            If oAccountsSettingsAndData.Accounts IsNot Nothing AndAlso oAccountsSettingsAndData.Accounts.Items.Count > 0 Then
                For Each oAccount In oAccountsSettingsAndData.Accounts.Items
                    ' Localized labels are pushed into every loaded account, since they are not
                    ' read from the settings file.
                    oAccount.sDefaultWord = sLocalizedDefaultWord
                    oAccount.sIMAPWord = sLocalizedIMAPWord
                    oAccount.sPOPWord = sLocalizedPOPWord
                Next
            End If
        End If

        rootDirectory = RootDir
        If Not Directory.Exists(RootDir) Then
            Try
                Directory.CreateDirectory(RootDir)
            Catch ex As Exception
                ' If the root directory cannot be created, construction stops here, leaving
                ' folders and the data queue Nothing.
                Return
            End Try
        End If

        ' The database root is set before LoadDatabase, so the database is found or created under
        ' rootDirectory.
        PECDBHandler.Instance.RootDirectory = rootDirectory
        LoadDatabase()

        'load folders
        folders = New MailFolders(rootDirectory, iIMAPDataLifeInMinutes, PopFoldersAliasNames, Hwnd)
        ' Opened for reading under the name "maP2PDQ", with entries of up to 131072 bytes and one
        ' entry at a time.
        oMAP2PMessageQueue = New P2PMessageQueue(True, "maP2PDQ", 131072, 1)
    End Sub

    ''' <summary>
    ''' Makes sure a usable database exists, loads it into the data set and drops duplicate rows. It
    ''' returns False only when creation or loading fails.
    ''' </summary>
    Public Function LoadDatabase() As Boolean

        If PECDBHandler.Instance.DatabaseExists Then
            If PECDBHandler.Instance.VerifyDatabase() = False Then
                'DB seems to be corrupted, try repairing it
                Call PECDBHandler.Instance.RepairDatabase()
            End If
        Else
            If PECDBHandler.Instance.CreateDatabase() = False Then
                'Cannot create database
                Return False
            End If
        End If

        ' Loading into the data set must succeed before duplicates can be removed from it.
        If PECDBHandler.Instance.PopulateDataSetFromDatabase(False) = False Then Return False

        PECDBHandler.Instance.RemoveDuplicateEntriesFromTable()

        Return True
    End Function

    ''' <summary>
    ''' Nothing when the settings failed to load; callers here dereference the result directly.
    ''' </summary>
    Public ReadOnly Property accounts() As Tools.Accounts
        Get
            If oAccountsSettingsAndData IsNot Nothing Then
                Return oAccountsSettingsAndData.Accounts
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Settings() As Tools.Settings
        Get
            Return oAccountsSettingsAndData
        End Get
    End Property

    ''' <summary>
    ''' Save a new email to outbox; Email sending will not occur; Use for emails that must be sent manually or later
    ''' </summary>
    ''' <param name="oMailMessage">Mail message to be saved to outbox</param>
    Public Function SaveNewMail(ByVal oMailMessage As MailMessage) As Boolean
        ' Without an Outbox folder, the function returns its default False.
        Dim bSaveNewMailResult As Boolean = False

        If folders.Outbox Is Nothing Then Exit Function
        bSaveNewMailResult = folders.Outbox.AddMailMessage(oMailMessage, True, Me, True)

        Return bSaveNewMailResult
    End Function

    ''' <summary>
    ''' Always saves a local draft; for an IMAP message it also saves to the account's server Drafts
    ''' folder while online. An unknown account falls back to the default account.
    ''' </summary>
    Public Function NewDraftMail(ByVal oMailMessage As MailMessage) As Boolean
        Dim NewDraftMailResult As Boolean = False

        Dim oAccount = accounts.ReturnAccountBasedOnEmailAddress(oMailMessage.sCurrentAccountMailAddress)
        If oAccount Is Nothing Then
            oAccount = accounts.DefaultAccount
        End If

        'saving mail to local draft
        Dim bWasImapMessage As Boolean = oMailMessage.imapMessage
        ' The flag is cleared before the local save, so the local Drafts copy is stored as a local
        ' message.
        oMailMessage.imapMessage = False
        folders.Drafts.AddMailMessage(oMailMessage, True, Me, True)

        If bWasImapMessage Then
            ' Offline, only the local copy exists, and listeners are told so through
            ' LOCALMessageSavedToLocalDraft.
            If Util.HasInternetConnection Then
                If folders.Drafts(oAccount) IsNot Nothing Then folders.Drafts(oAccount).AddMailMessage(oMailMessage, True, Me, True)
            Else
                RaiseEvent LOCALMessageSavedToLocalDraft()
            End If
        End If

    End Function

    ''' <summary>
    ''' Forwards folder loading as the client's mailbox-list event.
    ''' </summary>
    Private Sub folders_IMAPFoldersLoaded(ByVal oAccount As Account) Handles folders.IMAPFoldersLoaded
        RaiseEvent IMAPMailboxesReceived(oAccount)
    End Sub

    ''' <summary>
    ''' Folders asks for a refresh; answered by queuing LIST_MAILBOXES for that account.
    ''' </summary>
    Private Sub Folders_RetrieveMailboxesList(ByVal oAccount As Account) Handles folders.RetrieveMailboxesList
        ListMailboxes(oAccount)
    End Sub

    Private Sub oMAP2PMessageQueue_DataOnQueueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles oMAP2PMessageQueue.DataOnQueueChanged

        ' Data that arrives after the operation was cleared by an error, exit or cancel is left on
        ' the queue rather than filed into a folder; the next operation drops it before it starts.
        If currentOperation Is Nothing Then Return 'if data was received in meantime and operation has been canceled

        Try

            Dim m As New OpenNETCF.WindowsCE.Messaging.Message()
            Dim mailMessage As MailMessage
            ' Receive takes the entry off the queue, which frees the single slot for the agent's
            ' next entry.
            Dim msgResult As OpenNETCF.WindowsCE.Messaging.ReadWriteResult = oMAP2PMessageQueue.Receive(m)
            ' Each queue entry is one UTF-8 XML document. It is a MailMessage for POP and a
            ' Evvelio.Net.Mail.Imap.MessageInfo for every other mode.

            Dim stringReader As New StringReader(System.Text.Encoding.UTF8.GetString(m.MessageBytes, 0, m.MessageBytes.Length))
            Dim readXmlFromQueue As XmlTextReader = New XmlTextReader(stringReader)

            If currentOperation.currentEmailOperationMode = eMailOperationMode.POP Then

                ' In POP mode, each entry is a whole message destined for the Inbox.
                mailMessage = TryCast(New XmlSerializer(GetType(MailMessage)).Deserialize(readXmlFromQueue), MailMessage)
                If mailMessage Is Nothing Then Return

                ' Messages already in Inbox with the same messageID are skipped, so a repeated
                ' download does not duplicate them.
                If folders.Inbox IsNot Nothing AndAlso folders.Inbox.MessageAlreadyAdded(mailMessage.messageID, 0) = False Then folders.Inbox.AddMailMessage(mailMessage, False, Me, False)

            Else

                Dim IMAPMessageInfo = TryCast(New XmlSerializer(GetType(Evvelio.Net.Mail.Imap.MessageInfo)).Deserialize(readXmlFromQueue), Evvelio.Net.Mail.Imap.MessageInfo)
                If IMAPMessageInfo Is Nothing Then Return

                Dim oAccount = accounts.ReturnAccountBasedOnEmailAddress(currentOperation.sAccountMailAddress)
                If oAccount Is Nothing Then Return

                ' The target folder is the one named in currentOperation, with the name unquoted.
                Dim oFolder = folders.ReturnFolderBasedOnAccountAndFolderName(oAccount, currentOperation.sMailBoxName)
                If oFolder Is Nothing Then Return

                ' A new header becomes a message in the folder's full list; a known one, matched
                ' by message ID and sequence number, is updated in place.
                If oFolder.MessageAlreadyAdded(IMAPMessageInfo.Envelope.MessageID, IMAPMessageInfo.SequenceNumber) = False Then
                    mailMessage = MessageInfoToMessage(IMAPMessageInfo)
                    If mailMessage Is Nothing Then Return

                    mailMessage.parentFolder = oFolder
                    oFolder.allMessages.Add(mailMessage)
                Else
                    oFolder.UpdateMessage(IMAPMessageInfo)
                End If

                ' For FETCH_LAST_MESSAGES_INFO, each received message is also added to the
                ' filtered view.
                If CType([Enum].Parse(GetType(eIMAPOperations), currentOperation.subEmailOperation, True), eIMAPOperations) = eIMAPOperations.FETCH_LAST_MESSAGES_INFO Then
                    Dim oMessage = oFolder.ReturnMessageByUID(IMAPMessageInfo.Envelope.MessageID, IMAPMessageInfo.SequenceNumber)
                    If oMessage IsNot Nothing Then oFolder.filteredMessages.Add(oMessage)
                End If

            End If

            ' On an early return or an exception, the readers are left unclosed; any exception
            ' drops the entry without further action.
            readXmlFromQueue.Close()
            stringReader.Close()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Builds a header-only MailMessage from agent data, taking account and folder from
    ''' currentOperation. It returns Nothing when either cannot be found.
    ''' </summary>
    Public Function MessageInfoToMessage(ByVal oMessageInfo As Evvelio.Net.Mail.Imap.MessageInfo) As MailMessage
        If oMessageInfo Is Nothing Then Return Nothing

        With oMessageInfo
            ' The account and folder come from currentOperation, so mapping works only while an
            ' operation is in progress.
            Dim oAccount = accounts.ReturnAccountBasedOnEmailAddress(currentOperation.sAccountMailAddress)
            If oAccount Is Nothing Then Return Nothing

            Dim oFolder = folders.ReturnFolderBasedOnAccountAndFolderName(oAccount, currentOperation.sMailBoxName)
            If oFolder Is Nothing Then Return Nothing

            Dim oMailMessage As New MailMessage()

            ' The XML from the agent gives an empty attachment collection where the message has
            ' none, so only a collection with attachments marks the message.
            If .Attachements IsNot Nothing AndAlso .Attachements.Count > 0 Then oMailMessage.hasAttachments = True
            If .Envelope.ReplyTo IsNot Nothing Then oMailMessage.replyTo = .Envelope.ReplyTo.ToString
            If .Envelope.Sender IsNot Nothing Then oMailMessage.sender = .Envelope.Sender.ToString
            If .Envelope.From IsNot Nothing Then oMailMessage.from = .Envelope.From.ToString
            If .Envelope.BCC IsNot Nothing Then oMailMessage.bcc = .Envelope.BCC.ToString
            If .Envelope.CC IsNot Nothing Then oMailMessage.cc = .Envelope.CC.ToString
            If .Envelope.To IsNot Nothing Then oMailMessage.toField = .Envelope.To.ToString

            ' Dates go through ParseEmailDateString, since the envelope date is a mail header
            ' string.
            oMailMessage.dateMsg = ParseEmailDateString(.Envelope.Date)
            oMailMessage.folderID = oFolder.folderID
            oMailMessage.sCurrentAccountMailAddress = currentOperation.sAccountMailAddress
            ' Server flags are mapped onto the message's replied and forwarded state.
            ProcessMessageFlags(.Flags, oMailMessage)
            oMailMessage.imapMessage = True
            oMailMessage.sequenceNumber = .SequenceNumber
            oMailMessage.messageID = .Envelope.MessageID
            oMailMessage.sizeInBytes = .Size
            oMailMessage.subject = .Envelope.Subject

            Return oMailMessage

        End With
    End Function

    ''' <summary>
    ''' Runs the folder conversion on a background thread, so it neither blocks the window nor keeps
    ''' the process alive.
    ''' </summary>
    Public Sub ConvertAllLocalMessagesFormXPMLToEML()
        If currentOperation IsNot Nothing Then currentOperation.bProcessingInMA = True
        ' Progress and completion arrive as the UWM_MC_CONVERSION messages handled in WndProc.
        convertThread = New Threading.Thread(AddressOf folders.ConvertLocalMessages)
        convertThread.IsBackground = True
        convertThread.Start()
    End Sub

    ''' <summary>
    ''' Starts the next queued operation: prepares agent arguments on a copy, checks connectivity,
    ''' records currentOperation and dispatches by mode.
    ''' </summary>
    Private Sub emailOperationsQueue_PerformOperation(ByVal emailOperation As MailOperation) Handles emailOperationsQueue.PerformOperation

        Dim operation As MailOperation

        With emailOperation
            ' A copy is made, so the quoting below reaches only the command line while the queued
            ' operation keeps its raw names.
            operation = New MailOperation(.currentEmailOperationMode, .subEmailOperation, .sAccountMailAddress, .oMailMessage, _
                                          .sMessagePartID_or_sMailBoxName2, .sMailBoxName, .bSilentOperation)
        End With

        'Format folder, account and uid
        With operation
            ' Empty values become "0", so the agent always receives seven arguments.
            If String.IsNullOrEmpty(.sAccountMailAddress) Then .sAccountMailAddress = "0"
            If String.IsNullOrEmpty(.sMailBoxName) Then
                .sMailBoxName = "0"
            Else
                ' Names are wrapped in double quotes so a mailbox name with spaces stays one
                ' command-line argument. Empty values become "0", so the agent always receives
                ' seven arguments. A trailing backslash is doubled, so it does not escape the
                ' closing quote.
                .sMailBoxName = """" + .sMailBoxName + IIf(.sMailBoxName.EndsWith("\"), "\", "") + """"
            End If
            If String.IsNullOrEmpty(.sMessagePartID_or_sMailBoxName2) Then
                .sMessagePartID_or_sMailBoxName2 = "0"
            Else
                .sMessagePartID_or_sMailBoxName2 = """" + .sMessagePartID_or_sMailBoxName2 + IIf(.sMessagePartID_or_sMailBoxName2.EndsWith("\"), "\", "") + """"
            End If
        End With

        ' Network operations need a connection; LOCAL operations skip this check.
        If emailOperation.currentEmailOperationMode <> eMailOperationMode.LOCAL Then
            If Not emailOperation.bSilentOperation Then
                RaiseEvent StartBeep()
            End If
            If Util.HasInternetConnection = False Then
                If Not emailOperation.bSilentOperation Then
                    RaiseEvent StopBeep()
                    RaiseEvent NoInternetConnection()
                End If
                ' An offline operation is dropped before currentOperation is set, so no agent
                ' starts and no end event follows.
                Return
            Else
                RaiseEvent StopBeep()
            End If
        End If

        ' currentOperation must be set before dispatch, because the start-failure paths and every
        ' agent message handler read it. An entry an earlier operation left on the
        ' one-entry queue is dropped first, so it is not filed into this one.
        If oMAP2PMessageQueue.MessagesInQueueNow > 0 Then oMAP2PMessageQueue.Receive(New OpenNETCF.WindowsCE.Messaging.Message())
        ' The unquoted original becomes current, so result handlers and folder lookups see the
        ' plain mailbox names.
        currentOperation = emailOperation

        With emailOperation
            Select Case .currentEmailOperationMode
                Case eMailOperationMode.IMAP
                    ' IMAP and LOCAL get the quoted copy; POP needs only the address, and SMTP
                    ' parses its sub-operation from the original.
                    PerformIMAPOperation(operation)
                Case eMailOperationMode.POP
                    ReceiveMessagesFromAccount(.sAccountMailAddress)
                Case eMailOperationMode.SMTP
                    Dim oSMTPOperation As eSMTPOperations = [Enum].Parse(GetType(eSMTPOperations), .subEmailOperation, True)
                    SendEmailMessage(.sAccountMailAddress, .oMailMessage, oSMTPOperation)
                Case eMailOperationMode.LOCAL
                    PerformLOCALOperation(operation)
            End Select
        End With

    End Sub

    ''' <summary>
    ''' The attachment index travels in the part-ID slot and the destination folder in the mailbox
    ''' slot. True means only that the operation was queued.
    ''' </summary>
    Public Function SaveAttachment(ByVal message As MailMessage, ByVal attachmentNumber As Integer, ByVal folderName As String) As Boolean
        emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.LOCAL, eLOCALOperations.SAVE_ATTACHMENT, Nothing, message, attachmentNumber.ToString, folderName, False), Me)
        Return True
    End Function

    Public Function SaveAllAttachments(ByVal message As MailMessage, ByVal folderName As String) As Boolean
        emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.LOCAL, eLOCALOperations.SAVE_ALL_ATTACHMENTS, Nothing, message, Nothing, folderName, False), Me)
        Return True
    End Function

    Public Function EncodeMessage(ByVal oMailMessage As MailMessage, ByVal folderName As String) As Boolean
        ' The message is first written as XML under the Temporary folder; if that fails, nothing
        ' is queued and False is returned.
        If Not oMailMessage.SaveToTempXML(rootDirectory & "Temporary\") Then Return False

        emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.LOCAL, eLOCALOperations.ENCODE_MESSAGE, oMailMessage.sCurrentAccountMailAddress, oMailMessage, Nothing, folderName, False), Me)
        Return True
    End Function

    Public Function DecodeMessage(ByVal oMailMessage As MailMessage, ByVal folder As MailFolder) As Boolean
        If Not oMailMessage.SaveToTempXML(rootDirectory & "Temporary\") Then Return False
        Dim currentMailAddress = oMailMessage.sCurrentAccountMailAddress
        ' Messages in local folders are queued without an account address, which becomes "0" in
        ' the dispatcher and in LOCALOperationEnded.
        If folder.type = FolderType.LOCAL Then
            currentMailAddress = Nothing
        End If

        emailOperationsQueue.EnqueueOperation(New MailOperation(eMailOperationMode.LOCAL, eLOCALOperations.DECODE_MESSAGE, currentMailAddress, oMailMessage, Nothing, folder.name, False), Me)
        Return True
    End Function

End Class
