' Keeps the client's view of a mail folder in two forms: a local folder that stores each message
' as an .eml file plus a database record, and an IMAP subclass that turns the same calls into
' queued agent operations. Walking, marking and the bulk operations run over the messages
' property, so filter mode limits them to the last LocalSearch result, while unread counts and
' lookups by ID use allMessages. Bulk delete, copy and move act on the marked messages, or on the
' current one when none is marked. For IMAP folders, a file naming those messages is written
' before each operation is queued.
Imports DirectMailClient.Email.Tools

''' <summary>
''' A local folder of the client: a directory under the root holding one .eml file per message, whose
''' header data is in the database. The UI walks its messages (the whole list, or the search result in
''' filter mode) and marks some of them for the next operation.
''' </summary>
<CLSCompliant(False)> Public Class MailFolder
    Public name As String
    Public aliasName As String
    Public hierarchySeparator As String = ""
    Public type As util.FolderType
    Public accountUID As String = ""
    Public accountName As String = ""
    Public folderID As Integer
    Public numberOfMessagesOnServer As Integer
    Public numberOfRecentMessagesOnServer As Integer
    ''' <summary>
    ''' allMessages holds every message of the folder, and LocalSearch replaces filteredMessages
    ''' wholesale; removals drop a message from both lists.
    ''' </summary>
    Public allMessages As New List(Of MailMessage)
    Public filteredMessages As New List(Of MailMessage)
    Public filterMode As Boolean
    ''' <summary>
    ''' MessageAt writes this on each successful step, but the walking methods find the current
    ''' message with IndexOf, not with this index.
    ''' </summary>
    Public lastCurrentMessageIndex As Integer = -1
    ''' <summary>
    ''' The message last reached by walking. It is cleared when that message is removed, and
    ''' MessagesToOperateOn falls back to it when nothing is marked.
    ''' </summary>
    Public CurrentMailMessage As MailMessage

    Public Sub New(ByVal sName As String, ByVal sAliasName As String, ByVal eType As util.FolderType, ByVal iFolderID As Integer)
        name = sName
        aliasName = sAliasName
        type = eType
        folderID = iFolderID
    End Sub

    ''' <summary>The list the UI walks: the search result in filter mode, else every message.</summary>
    Public ReadOnly Property messages() As List(Of MailMessage)
        Get
            If filterMode Then Return filteredMessages
            Return allMessages
        End Get
    End Property

    Public ReadOnly Property LocalMessagesCount() As Integer
        Get
            Return allMessages.Count
        End Get
    End Property

    ''' <summary>
    ''' Only marks in the walked list count, so in filter mode marked messages outside the search
    ''' result are not counted.
    ''' </summary>
    Public ReadOnly Property NumberOfSelectedMessages() As Integer
        Get
            Return MarkedMessages().Count
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return aliasName
    End Function

    ''' <summary>
    ''' Counts over allMessages whatever the filter mode.
    ''' </summary>
    Public Function ReturnNumberOfUnreadEmails() As Integer
        Return allMessages.FindAll(Function(m) Not m.read).Count
    End Function

    Protected Function MarkedMessages() As List(Of MailMessage)
        Return messages.FindAll(Function(m) m.marked)
    End Function

    ''' <summary>The marked messages, or the current one when none is marked.</summary>
    Protected Function MessagesToOperateOn() As List(Of MailMessage)
        ' In filter mode only marked messages of the search result are found; with nothing marked
        ' and no current message the list comes back empty.
        Dim list As List(Of MailMessage) = MarkedMessages()
        If list.Count = 0 AndAlso CurrentMailMessage IsNot Nothing Then list.Add(CurrentMailMessage)
        Return list
    End Function

#Region "Walking and marking"
    ''' <summary>
    ''' An out-of-range index returns Nothing and leaves the current message and index unchanged, so
    ''' stepping past either end keeps the position.
    ''' </summary>
    Private Function MessageAt(ByVal i As Integer) As MailMessage
        If i < 0 OrElse i >= messages.Count Then Return Nothing
        lastCurrentMessageIndex = i
        CurrentMailMessage = messages(i)
        Return CurrentMailMessage
    End Function

    Public Function GetFirstMessage() As MailMessage
        Return MessageAt(0)
    End Function

    Public Function GetLastMessage() As MailMessage
        Return MessageAt(messages.Count - 1)
    End Function

    Public Function GetNextMessage() As MailMessage
        ' With no current message, or one not in the walked list, IndexOf gives -1, so the index
        ' is 0 and the first message is returned; from the last message this returns Nothing.
        Return MessageAt(messages.IndexOf(CurrentMailMessage) + 1)
    End Function

    Public Function GetPreviousMessage() As MailMessage
        If CurrentMailMessage Is Nothing Then Return Nothing
        Return MessageAt(messages.IndexOf(CurrentMailMessage) - 1)
    End Function

    Public Sub MarkCurrentMessage()
        If CurrentMailMessage IsNot Nothing Then CurrentMailMessage.marked = True
    End Sub

    Public Sub UnMarkCurrentMessage()
        If CurrentMailMessage IsNot Nothing Then CurrentMailMessage.marked = False
    End Sub

    ''' <summary>
    ''' Marks every message of the walked list; in filter mode messages outside the search result
    ''' keep their marks.
    ''' </summary>
    Public Sub SelectAllMessages()
        For Each m As MailMessage In messages
            m.marked = True
        Next
    End Sub

    ''' <summary>
    ''' Flips each mark in the walked list: three messages with one marked end with two marked.
    ''' </summary>
    Public Sub SelectReverse()
        For Each m As MailMessage In messages
            m.marked = Not m.marked
        Next
    End Sub
#End Region

#Region "Messages of the folder"
    ''' <summary>A sequence number of 0 matches any.</summary>
    Public Function ReturnMessageByUID(ByVal sMessageID As String, ByVal iSequenceNumber As Integer) As MailMessage
        ' AddMailMessage and DeleteMailMessage pass 0 for an ID-only lookup; with a nonzero number
        ' both must agree, and the first match in list order is returned.
        Return allMessages.Find(Function(m) m.messageID = sMessageID AndAlso (iSequenceNumber = 0 OrElse m.sequenceNumber = iSequenceNumber))
    End Function

    Public Function MessageAlreadyAdded(ByVal sMessageID As String, ByVal iSequenceNumber As Integer) As Boolean
        Return ReturnMessageByUID(sMessageID, iSequenceNumber) IsNot Nothing
    End Function

    ''' <summary>The server's flags and size of a message already in the folder.</summary>
    Public Sub UpdateMessage(ByVal oMessageInfo As Evvelio.Net.Mail.Imap.MessageInfo)
        ' Matches on the envelope's Message-ID plus sequence number, so a message whose stored
        ' sequence number differs is not found and is left unchanged.
        Dim oMessage As MailMessage = ReturnMessageByUID(oMessageInfo.Envelope.MessageID, oMessageInfo.SequenceNumber)
        If oMessage Is Nothing Then Return
        util.ProcessMessageFlags(oMessageInfo.Flags, oMessage)
        oMessage.sizeInBytes = oMessageInfo.Size
    End Sub

    Private Sub RemoveFromLists(ByVal oMessage As MailMessage)
        allMessages.Remove(oMessage)
        filteredMessages.Remove(oMessage)
        ' Clearing the current message keeps walking and MessagesToOperateOn from acting on a
        ' removed message.
        If CurrentMailMessage Is oMessage Then CurrentMailMessage = Nothing
    End Sub

    Public Sub RemoveMarkedMessages()
        ' MarkedMessages returns a new list, so removing from allMessages and filteredMessages
        ' inside the loop does not alter the collection being iterated.
        For Each m As MailMessage In MarkedMessages()
            RemoveFromLists(m)
        Next
    End Sub

    Public Sub RemoveMessageWithUID(ByVal sMessageID As String, ByVal iSequenceNumber As Integer)
        Dim oMessage As MailMessage = ReturnMessageByUID(sMessageID, iSequenceNumber)
        If oMessage IsNot Nothing Then RemoveFromLists(oMessage)
    End Sub

    ''' <summary>Drops the messages that the agent's last listing no longer found on the server.</summary>
    Public Sub UpdateMessagesSequence(ByVal sRootDirectory As String)
        ' The agent's listing for this folder is read from Temporary\<folder name>_<account
        ' UID>.xml under the given root; if it cannot be read, the folder is left as it is.
        Dim oSequence As Evvelio.Net.Mail.Imap.MessageSequence = util.MessageSequenceFromFile(sRootDirectory & "Temporary\" & util.ConvertStringToValidFileName(name) & "_" & accountUID & ".xml")
        If oSequence Is Nothing Then Return
        ' FindAll builds a separate list before any removal; a message stays only if its sequence
        ' number appears in the listing.
        For Each m As MailMessage In allMessages.FindAll(Function(x) Not oSequence.Contains(x.sequenceNumber))
            RemoveFromLists(m)
        Next
    End Sub

    Private Shared Function NewestFirst(ByVal x As MailMessage, ByVal y As MailMessage) As Integer
        ' Comparing y to x reverses the order: for an older x and a newer y the result is
        ' positive, so the newer message sorts first.
        Return y.dateMsg.CompareTo(x.dateMsg)
    End Function

    Public Sub SortAllEmailsByDate()
        allMessages.Sort(AddressOf NewestFirst)
    End Sub

    Public Sub SortFilteredEmailsByDate()
        filteredMessages.Sort(AddressOf NewestFirst)
    End Sub

    ''' <summary>filteredMessages gets the messages that meet every criterion.</summary>
    Public Sub LocalSearch(ByVal scc As SearchCriteriaList, ByVal oMailClient As MailClient)
        ' TrueForAll is True for an empty list, so no criteria give every message. The result
        ' keeps the order of allMessages.
        filteredMessages = allMessages.FindAll(Function(m) scc.TrueForAll(Function(c) Meets(m, c)))
    End Sub

    Private Shared Function Meets(ByVal m As MailMessage, ByVal c As SearchCriterion) As Boolean
        ' Text tags match as case-insensitive substrings, and a Nothing value becomes empty, which
        ' every text field contains.
        Dim sValue As String = If(c.Value, "").ToLowerInvariant()
        Dim d As Date
        ' The value is parsed as day-abbreviated month-year in the invariant culture. If parsing
        ' fails, d is Date.MinValue, so BEFORE matches none, SINCE matches all, and ON matches
        ' only a message dated Date.MinValue.
        Date.TryParseExact(c.Value, "d-MMM-yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d)
        Select Case c.Tag.ToUpperInvariant()
            Case "FROM" : Return If(m.from, "").ToLowerInvariant().Contains(sValue)
            Case "TO" : Return If(m.toField, "").ToLowerInvariant().Contains(sValue)
            Case "CC" : Return If(m.cc, "").ToLowerInvariant().Contains(sValue)
            Case "SUBJECT" : Return If(m.subject, "").ToLowerInvariant().Contains(sValue)
            Case "ON" : Return m.dateMsg.Date = d
            Case "BEFORE" : Return m.dateMsg.Date < d
            ' SINCE includes the given day and BEFORE excludes it; all three date tags compare
            ' only the date part.
            Case "SINCE" : Return m.dateMsg.Date >= d
            Case "ANSWERED" : Return m.replied
            Case "FORWARDED" : Return m.forwarded
            Case "UNSEEN" : Return Not m.read
        End Select
        ' An unknown tag fails its criterion, and since LocalSearch needs every criterion to hold,
        ' the whole result is then empty.
        Return False
    End Function
#End Region

#Region "Operations"
    Protected ReadOnly Property FolderPath(ByVal oMailClient As MailClient) As String
        Get
            ' No separator is inserted after rootDirectory, so the path is inside it only if
            ' rootDirectory ends with one.
            Return oMailClient.rootDirectory & name & "\"
        End Get
    End Property

    ''' <summary>
    ''' Adds a message to the folder and the database. With bEncode the agent first writes the message
    ''' into the folder's .eml file (queued). With bSort the folder is sorted again.
    ''' </summary>
    Public Overridable Function AddMailMessage(ByVal oMailMessage As MailMessage, ByVal bEncode As Boolean, ByVal oMailClient As MailClient, ByVal bSort As Boolean) As Boolean
        ' A message without an ID gets a new one of the form <32 hex digits>, which the next line
        ' also uses to name its .eml file.
        If String.IsNullOrEmpty(oMailMessage.messageID) Then oMailMessage.messageID = "<" & Guid.NewGuid.ToString("N") & ">"
        If String.IsNullOrEmpty(oMailMessage.emlFileName) Then oMailMessage.emlFileName = util.ConvertStringToValidFileName(oMailMessage.messageID) & ".eml"
        oMailMessage.folderID = folderID
        ' Encoding runs before any list or database change, so a failed encode leaves the folder
        ' untouched.
        If bEncode AndAlso Not oMailClient.EncodeMessage(oMailMessage, name) Then Return False
        ' Removing any message with the same ID makes a re-added message replace its old entry
        ' instead of appearing twice.
        RemoveMessageWithUID(oMailMessage.messageID, 0)
        oMailMessage.parentFolder = Me
        allMessages.Add(oMailMessage)
        If bSort Then SortAllEmailsByDate()
        ' The lists are already updated, so the result reports only the database step.
        Return PECDBHandler.Instance.AddMessageData(oMailMessage)
    End Function

    ''' <summary>Removes the message (matched by ID), its .eml file and its data.</summary>
    Public Overridable Function DeleteMailMessage(ByVal oMailMessage As MailMessage, ByVal oMailClient As MailClient) As Boolean
        Dim oMessage As MailMessage = ReturnMessageByUID(oMailMessage.messageID, 0)
        ' The folder's own object with that ID is removed, which may differ from the object passed
        ' in; an unknown ID returns False before the file or database is touched.
        If oMessage Is Nothing Then Return False
        RemoveFromLists(oMessage)
        ' A file that cannot be deleted is only logged; the result reports the database deletion.
        Try
            If IO.File.Exists(FolderPath(oMailClient) & oMessage.emlFileName) Then IO.File.Delete(FolderPath(oMailClient) & oMessage.emlFileName)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
        End Try
        Return PECDBHandler.Instance.DeleteMessageData(oMessage)
    End Function

    Public Overridable Function DeleteMailMessages(ByVal oMailClient As MailClient) As Boolean
        Dim bResult As Boolean = True
        For Each m As MailMessage In MessagesToOperateOn()
            ' The call comes before AndAlso, so every message is tried even after a failure, and
            ' the result is False if any one failed.
            bResult = DeleteMailMessage(m, oMailClient) AndAlso bResult
        Next
        Return bResult
    End Function

    ''' <summary>Copies the message's .eml file and data into another local folder.</summary>
    Public Overridable Function CopyMailMessage(ByVal oMailMessage As MailMessage, ByVal oDestination As MailFolder, ByVal oMailClient As MailClient) As Boolean
        ' An IMAP destination or the folder itself returns False before anything is copied.
        If oDestination.type <> util.FolderType.LOCAL OrElse oDestination Is Me Then Return False
        Try
            ' Overwrite is True, so an .eml of the same name in the destination is replaced.
            IO.File.Copy(FolderPath(oMailClient) & oMailMessage.emlFileName, oDestination.FolderPath(oMailClient) & oMailMessage.emlFileName, True)
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return False
        End Try
        ' The database record is preferred; without one, the source object itself is added to the
        ' destination.
        Dim oCopy As MailMessage = PECDBHandler.Instance.GetLocalEmailMessageFromUID(oMailMessage.messageID)
        If oCopy Is Nothing Then oCopy = oMailMessage
        ' Unmarked, so the copy is not swept into bulk operations on the destination folder.
        oCopy.marked = False
        Return oDestination.AddMailMessage(oCopy, False, oMailClient, True)
    End Function

    Public Overridable Function MoveMailMessage(ByVal oMailMessage As MailMessage, ByVal oDestination As MailFolder, ByVal oMailClient As MailClient) As Boolean
        ' Deletion runs only after a successful copy, so a failed copy leaves the original in
        ' place.
        If Not CopyMailMessage(oMailMessage, oDestination, oMailClient) Then Return False
        Return DeleteMailMessage(oMailMessage, oMailClient)
    End Function

    Public Overridable Function CopyMailMessages(ByVal oDestination As MailFolder, ByVal oMailClient As MailClient) As Boolean
        Dim bResult As Boolean = True
        For Each m As MailMessage In MessagesToOperateOn()
            bResult = CopyMailMessage(m, oDestination, oMailClient) AndAlso bResult
        Next
        Return bResult
    End Function

    Public Overridable Function MoveMailMessages(ByVal oDestination As MailFolder, ByVal oMailClient As MailClient) As Boolean
        Dim bResult As Boolean = True
        ' Every message is attempted: those whose copy failed stay in this folder while the others
        ' are moved.
        For Each m As MailMessage In MessagesToOperateOn()
            bResult = MoveMailMessage(m, oDestination, oMailClient) AndAlso bResult
        Next
        Return bResult
    End Function
#End Region
End Class

''' <summary>
''' A folder on an account's IMAP server. Its messages are the headers the agent sent; deleting,
''' copying and moving go to the server through the agent, for the messages listed in
''' \MarkedMessagesForFolder_&lt;folder&gt;.
''' </summary>
<CLSCompliant(False)> Public Class ImapMailFolder
    Inherits MailFolder

    Public Sub New(ByVal sName As String, ByVal sAliasName As String, ByVal sHierarchySeparator As String, ByVal oAccount As Account)
        ' IMAP folders carry folder ID 0; the account UID kept here is how Account finds the
        ' account's settings on each call.
        MyBase.New(sName, sAliasName, util.FolderType.IMAP_FOLDER, 0)
        hierarchySeparator = sHierarchySeparator
        accountUID = oAccount.sAccountUID
        accountName = oAccount.sAccountName
    End Sub

    Private Function Account(ByVal oMailClient As MailClient) As Account
        Return oMailClient.accounts.ReturnAccountBasedOnAccountUID(accountUID)
    End Function

    ''' <summary>Writes the file that tells the agent which messages an operation is for.</summary>
    Private Sub WriteMarkedMessagesFile(ByVal list As List(Of MailMessage))
        Dim oMarked As New MarkedMessagesInfo
        For Each m As MailMessage In list
            Dim oInfo As New MarkedMessageInfo
            oInfo.sMessageID = m.messageID
            oInfo.iSequenceNumber = m.sequenceNumber
            oMarked.Add(oInfo)
        Next
        ' The file sits at the root of the file system, named after this folder through
        ' ConvertStringToValidFileName, and each entry keeps the ID and sequence number.
        oMarked.Save("\MarkedMessagesForFolder_" & util.ConvertStringToValidFileName(name))
    End Sub

    Private Function EnqueueForMessages(ByVal list As List(Of MailMessage), ByVal eOperation As util.eIMAPOperations, ByVal sTarget As String, ByVal oMailClient As MailClient) As Boolean
        ' An empty selection returns False without writing the file or queuing anything.
        If list.Count = 0 Then Return False
        ' The file is written before the operation is queued. The operation itself carries only
        ' the first message, the account address, the target name and this folder's name.
        WriteMarkedMessagesFile(list)
        oMailClient.emailOperationsQueue.EnqueueOperation(New MailOperation(util.eMailOperationMode.IMAP, eOperation, Account(oMailClient).sEmailAddress, list(0), sTarget, name), oMailClient)
        Return True
    End Function

    ''' <summary>
    ''' With bEncode the message is put on the server (IMAP APPEND): the Drafts folder takes the local
    ''' Drafts copy, other folders an .eml that the agent first writes to Temporary.
    ''' </summary>
    Public Overrides Function AddMailMessage(ByVal oMailMessage As MailMessage, ByVal bEncode As Boolean, ByVal oMailClient As MailClient, ByVal bSort As Boolean) As Boolean
        ' Without bEncode the message is only added to the list: no ID is generated, and nothing
        ' goes to the database or the agent.
        If Not bEncode Then
            oMailMessage.parentFolder = Me
            allMessages.Add(oMailMessage)
            If bSort Then SortAllEmailsByDate()
            Return True
        End If
        Dim oAccount As Account = Account(oMailClient)
        If String.IsNullOrEmpty(oMailMessage.messageID) Then oMailMessage.messageID = "<" & Guid.NewGuid.ToString("N") & ">"
        ' Messages for the account's chosen Drafts folder skip encoding; for any other folder a
        ' failed encode to Temporary returns False before anything is queued.
        If name <> oAccount.oIMAPSettings.sUserSelectedDraftsFolder AndAlso Not oMailClient.EncodeMessage(oMailMessage, "Temporary") Then Return False
        ' The message is not added to allMessages here; this path only queues the append.
        oMailClient.emailOperationsQueue.EnqueueOperation(New MailOperation(util.eMailOperationMode.IMAP, util.eIMAPOperations.IMAP_APPEND, oAccount.sEmailAddress, oMailMessage, Nothing, name), oMailClient)
        Return True
    End Function

    Public Overrides Function DeleteMailMessage(ByVal oMailMessage As MailMessage, ByVal oMailClient As MailClient) As Boolean
        ' A single message is wrapped in a one-element list so it goes through the same
        ' marked-messages file as the bulk delete.
        Return EnqueueForMessages(New List(Of MailMessage)(New MailMessage() {oMailMessage}), util.eIMAPOperations.DELETE_MESSAGE, Nothing, oMailClient)
    End Function

    Public Overrides Function DeleteMailMessages(ByVal oMailClient As MailClient) As Boolean
        Return EnqueueForMessages(MessagesToOperateOn(), util.eIMAPOperations.DELETE_MESSAGE, Nothing, oMailClient)
    End Function

    Public Overrides Function CopyMailMessage(ByVal oMailMessage As MailMessage, ByVal oDestination As MailFolder, ByVal oMailClient As MailClient) As Boolean
        ' Only folders of the same account are accepted; a local folder, whose accountUID defaults
        ' to empty, is rejected unless this folder's UID is also empty.
        If oDestination.accountUID <> accountUID Then Return False
        Return EnqueueForMessages(New List(Of MailMessage)(New MailMessage() {oMailMessage}), util.eIMAPOperations.COPY_MESSAGE, oDestination.name, oMailClient)
    End Function

    Public Overrides Function MoveMailMessage(ByVal oMailMessage As MailMessage, ByVal oDestination As MailFolder, ByVal oMailClient As MailClient) As Boolean
        If oDestination.accountUID <> accountUID Then Return False
        Return EnqueueForMessages(New List(Of MailMessage)(New MailMessage() {oMailMessage}), util.eIMAPOperations.MOVE_MESSAGE, oDestination.name, oMailClient)
    End Function

    Public Overrides Function CopyMailMessages(ByVal oDestination As MailFolder, ByVal oMailClient As MailClient) As Boolean
        If oDestination.accountUID <> accountUID Then Return False
        Return EnqueueForMessages(MessagesToOperateOn(), util.eIMAPOperations.COPY_MESSAGE, oDestination.name, oMailClient)
    End Function

    Public Overrides Function MoveMailMessages(ByVal oDestination As MailFolder, ByVal oMailClient As MailClient) As Boolean
        If oDestination.accountUID <> accountUID Then Return False
        Return EnqueueForMessages(MessagesToOperateOn(), util.eIMAPOperations.MOVE_MESSAGE, oDestination.name, oMailClient)
    End Function
End Class

''' <summary>Folders in the order of their names.</summary>
<CLSCompliant(False)> Public Class SortFolderByNameComparer
    Implements IComparer(Of MailFolder)

    Public Function Compare(ByVal x As MailFolder, ByVal y As MailFolder) As Integer Implements IComparer(Of MailFolder).Compare
        ' Names compare in the current culture ignoring case, so "inbox" and "Inbox" count as
        ' equal.
        Return String.Compare(x.name, y.name, StringComparison.CurrentCultureIgnoreCase)
    End Function
End Class
