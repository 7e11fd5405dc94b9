' Keeps the client's folders in memory. Local folders are built from the PECDBHandler database,
' with one directory each under the root. Each account's IMAP folders are rebuilt from the
' folder-list file the agent leaves in Temporary. The constructor loads the local folders at once,
' and LoadImapFoldersForAccount fills ImapFoldersDictionary, then raises IMAPFoldersLoaded, or
' RetrieveMailboxesList when no list can be read. Inbox, Drafts, Sent and Trash resolve either to
' a local system folder by index or to the account's chosen IMAP folder. Local create, rename and
' delete act on disk and database directly, IMAP ones only enqueue an operation on the client's
' queue.
Imports DirectMailClient.Email.Tools
Imports Microsoft.WindowsCE.Forms

''' <summary>
''' The client's folders: the local ones (the five system folders and the user's, each a directory
''' under the root) and, per account, the IMAP folders that the agent last listed.
''' </summary>
<CLSCompliant(False)> Public Class MailFolders
    ''' <summary>The directories of the system folders, in the order of their aliases.</summary>
    Public Shared ReadOnly SystemFolderNames As String() = {"Inbox", "Drafts", "Outbox", "Sent Items", "Deleted Items"}

    ''' <summary>
    ''' Rebuilt by LoadLocalFolders in folderID order, grown by CreateNewFolder and shrunk by
    ''' DeleteFolder; every lookup in it by name ignores case.
    ''' </summary>
    Public localFoldersList As New List(Of MailFolder)
    ''' <summary>
    ''' Keyed by sAccountUID; each account's list is replaced whole on every successful load, and
    ''' names in it are matched case-sensitively, unlike the local folders.
    ''' </summary>
    Public ImapFoldersDictionary As New Dictionary(Of String, List(Of MailFolder))

    Public Event IMAPFoldersLoaded(ByVal oAccount As Account)
    ''' <summary>
    ''' Raised instead of IMAPFoldersLoaded when the account's folder-list file gives no entries;
    ''' the dictionary is left as it was.
    ''' </summary>
    Public Event RetrieveMailboxesList(ByVal oAccount As Account)

    Private ReadOnly rootDirectory As String
    Private ReadOnly iIMAPDataLifeInMinutes As Integer
    Private ReadOnly aliasNames As String()
    ''' <summary>
    ''' The window that the UWM_MC_CONVERSION_* messages of ConvertLocalMessages are posted to.
    ''' </summary>
    Private ReadOnly hWnd As IntPtr

    ''' <summary>
    ''' Fields are set before LoadLocalFolders runs because it reads rootDirectory and aliasNames;
    ''' rootDirectory is joined by plain concatenation, so it must end with a separator.
    ''' PECDBHandler's dataset must already be loaded, otherwise its calls throw inside
    ''' LoadLocalFolders, which logs and returns False, and this constructor ignores that result.
    ''' </summary>
    Public Sub New(ByVal sRootDirectory As String, ByVal iImapDataLife As Integer, ByVal sAliasNames() As String, ByVal hClientWnd As IntPtr)
        rootDirectory = sRootDirectory
        iIMAPDataLifeInMinutes = iImapDataLife
        aliasNames = sAliasNames
        hWnd = hClientWnd
        LoadLocalFolders()
    End Sub

#Region "Local folders"
    ''' <summary>The system folders, then every other folder of the database, with their messages.</summary>
    Public Function LoadLocalFolders() As Boolean
        Try
            IO.Directory.CreateDirectory(rootDirectory & "Temporary")
            For i As Integer = 0 To SystemFolderNames.Length - 1
                Dim sAlias As String = SystemFolderNames(i)
                ' An alias is used only where the array has a non-empty entry at that index: with
                ' aliasNames {"In", ""}, Inbox gets "In" while Drafts and the rest keep their
                ' directory names; a Nothing array keeps all five.
                If aliasNames IsNot Nothing AndAlso i < aliasNames.Length AndAlso Not String.IsNullOrEmpty(aliasNames(i)) Then sAlias = aliasNames(i)
                ' GetFolderID adds the row with the alias the first time; RenameFolderData then
                ' rewrites name and alias on every load, so a changed alias setting takes effect
                ' while the name stays the directory name.
                PECDBHandler.Instance.RenameFolderData(PECDBHandler.Instance.GetFolderID(SystemFolderNames(i), sAlias), SystemFolderNames(i), sAlias)
            Next
            ' Cleared before refilling so a second call does not duplicate folders; the previous
            ' MailFolder objects are dropped and messages are read again from the database.
            localFoldersList.Clear()
            For Each oFolder As MailFolder In PECDBHandler.Instance.GetLocalFoldersList()
                IO.Directory.CreateDirectory(rootDirectory & oFolder.name)
                For Each m As MailMessage In PECDBHandler.Instance.GetMessagesOfFolder(oFolder.folderID)
                    ' Links each message back to its folder in memory; MailMessage marks this
                    ' field XmlIgnore, so the link is not serialized.
                    m.parentFolder = oFolder
                    oFolder.allMessages.Add(m)
                Next
                oFolder.SortAllEmailsByDate()
                localFoldersList.Add(oFolder)
            Next
            Return True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return False
        End Try
    End Function

    Private Function LocalFolder(ByVal sName As String) As MailFolder
        ' Case-insensitive, so "inbox" finds "Inbox"; Nothing when no folder has the name.
        Return localFoldersList.Find(Function(f) String.Compare(f.name, sName, True) = 0)
    End Function

    ''' <summary>Neither a system folder nor an account's INBOX.</summary>
    Public Function IsFolderValidForDeleteRename(ByVal sName As String) As Boolean
        ' Only the name is checked, not the type, so an IMAP folder called "inbox" or "Sent Items"
        ' is refused just like the local ones.
        If String.Compare(sName, "INBOX", True) = 0 OrElse String.Compare(sName, "Temporary", True) = 0 Then Return False
        Return Array.FindIndex(SystemFolderNames, Function(s) String.Compare(s, sName, True) = 0) < 0
    End Function
#End Region

#Region "Folders by role"
    ''' <summary>The account's IMAP folder chosen for a role, or the local one (no account, or local folders).</summary>
    Private Function RoleFolder(ByVal oAccount As Account, ByVal sImapName As String, ByVal iLocal As Integer) As MailFolder
        ' iLocal indexes SystemFolderNames (0 Inbox, 1 Drafts, 3 Sent Items, 4 Deleted Items), and
        ' the folder is found by directory name, not alias.
        If oAccount Is Nothing OrElse oAccount.oIMAPSettings.bUseLocalFolders Then Return LocalFolder(SystemFolderNames(iLocal))
        ' An empty user-selected name gives Nothing, since ReturnFolderBasedOnAccountAndFolderName
        ' rejects it first.
        Return ReturnFolderBasedOnAccountAndFolderName(oAccount, sImapName)
    End Function

    Public ReadOnly Property Inbox(Optional ByVal oAccount As Account = Nothing) As MailFolder
        Get
            Return RoleFolder(oAccount, If(oAccount Is Nothing, "", oAccount.oIMAPSettings.sUserSelectedInboxFolder), 0)
        End Get
    End Property

    Public ReadOnly Property Drafts(Optional ByVal oAccount As Account = Nothing) As MailFolder
        Get
            Return RoleFolder(oAccount, If(oAccount Is Nothing, "", oAccount.oIMAPSettings.sUserSelectedDraftsFolder), 1)
        End Get
    End Property

    ''' <summary>
    ''' Takes no account: there is only the local Outbox.
    ''' </summary>
    Public ReadOnly Property Outbox() As MailFolder
        Get
            Return LocalFolder(SystemFolderNames(2))
        End Get
    End Property

    Public ReadOnly Property Sent(Optional ByVal oAccount As Account = Nothing) As MailFolder
        Get
            Return RoleFolder(oAccount, If(oAccount Is Nothing, "", oAccount.oIMAPSettings.sUserSelectedSentFolder), 3)
        End Get
    End Property

    Public ReadOnly Property Trash(Optional ByVal oAccount As Account = Nothing) As MailFolder
        Get
            Return RoleFolder(oAccount, If(oAccount Is Nothing, "", oAccount.oIMAPSettings.sUserSelectedTrashFolder), 4)
        End Get
    End Property
#End Region

#Region "Finding folders"
    ''' <summary>Without an account the local folder of that name, else the account's IMAP folder.</summary>
    Public Function ReturnFolderBasedOnAccountAndFolderName(ByVal oAccount As Account, ByVal sName As String) As MailFolder
        ' Checked before the account, so an empty name gives Nothing even for local lookups.
        If String.IsNullOrEmpty(sName) Then Return Nothing
        If oAccount Is Nothing Then Return LocalFolder(sName)
        Dim list As List(Of MailFolder) = Nothing
        If Not ImapFoldersDictionary.TryGetValue(oAccount.sAccountUID, list) Then Return Nothing
        ' Exact, case-sensitive match on the raw IMAP name, not the decoded friendly name; Nothing
        ' when the account's list was never loaded.
        Return list.Find(Function(f) f.name = sName)
    End Function

    Public Function ReturnFolderBasedOnFolderNameInfo(ByVal fni As FolderNameInfo, ByVal oAccounts As Accounts) As MailFolder
        If fni Is Nothing Then Return Nothing
        ' A local entry is found by name alone; its AccountUID is not consulted.
        If fni.Type = util.FolderType.LOCAL Then Return LocalFolder(fni.Name)
        ' An IMAP entry needs its account to still exist in oAccounts.
        Dim oAccount As Account = oAccounts.ReturnAccountBasedOnAccountUID(fni.AccountUID)
        If oAccount Is Nothing Then Return Nothing
        Return ReturnFolderBasedOnAccountAndFolderName(oAccount, fni.Name)
    End Function

    Public Function FolderExists(ByVal sName As String, ByVal oAccount As Account) As Boolean
        ' With oAccount Nothing this checks the local folders.
        Return ReturnFolderBasedOnAccountAndFolderName(oAccount, sName) IsNot Nothing
    End Function
#End Region

#Region "IMAP folders"
    ''' <summary>
    ''' Reads the folder list the agent wrote for the account; folders already known keep their
    ''' messages. Without a list, the list is asked for (RetrieveMailboxesList).
    ''' </summary>
    Public Sub LoadImapFoldersForAccount(ByVal oAccount As Account)
        ' The file has no extension: rootDirectory & "Temporary\IMAPFOLDERSFOR_" & the account
        ' UID.
        Dim oEntries As ImapFoldersXML = ImapFoldersXML.FromFile(rootDirectory & "Temporary\IMAPFOLDERSFOR_" & oAccount.sAccountUID)
        If oEntries Is Nothing Then
            RaiseEvent RetrieveMailboxesList(oAccount)
            Return
        End If
        Dim oldList As List(Of MailFolder) = Nothing
        ImapFoldersDictionary.TryGetValue(oAccount.sAccountUID, oldList)
        Dim list As New List(Of MailFolder)
        For Each oEntry As IMAPFolderXMLEntry In oEntries
            Dim oFolder As MailFolder = Nothing
            ' An already known folder object is reused (matched by raw name, case-sensitive) so
            ' its messages and state survive a reload.
            If oldList IsNot Nothing Then oFolder = oldList.Find(Function(f) f.name = oEntry.FolderName)
            ' The display name is the list's friendly name decoded from IMAP's modified UTF-7.
            If oFolder Is Nothing Then oFolder = New ImapMailFolder(oEntry.FolderName, util.ConvertModifiedUTF7ToUnicode(oEntry.FriendlyFolderName), oEntry.HierarchySeparator, oAccount)
            ' Server counts are overwritten on reused folders as well as new ones.
            oFolder.numberOfMessagesOnServer = oEntry.iNumberOfMessagesOnServer
            oFolder.numberOfRecentMessagesOnServer = oEntry.iNumberOfRecentMessagesOnServer
            list.Add(oFolder)
        Next
        ' Folders no longer in the file drop out, since the old list is replaced rather than
        ' merged.
        ImapFoldersDictionary(oAccount.sAccountUID) = list
        ' Raised after the dictionary is updated, so handlers see the new list.
        RaiseEvent IMAPFoldersLoaded(oAccount)
    End Sub

    Public Sub LoadAllImapFolders(ByVal oAccounts As Accounts)
        ' Only the accounts ActiveIMAPAccounts gives; each one raises one of the two events.
        For Each oAccount As Account In oAccounts.ActiveIMAPAccounts()
            LoadImapFoldersForAccount(oAccount)
        Next
    End Sub

    ''' <summary>The counts the agent sent for a folder (WM_COPYDATA).</summary>
    Public Sub UpdateIMAPFolderCount(ByVal oInfo As util.IMAPFolderInfoStruct, ByVal oMailClient As MailClient)
        Dim list As List(Of MailFolder) = Nothing
        ' Counts for an account or folder not loaded are dropped without notice.
        If Not ImapFoldersDictionary.TryGetValue(oInfo.sAccountUID, list) Then Return
        Dim oFolder As MailFolder = list.Find(Function(f) f.name = oInfo.sFolderName)
        If oFolder Is Nothing Then Return
        oFolder.numberOfMessagesOnServer = oInfo.iMessagesCount
        oFolder.numberOfRecentMessagesOnServer = oInfo.iRecentMessages
    End Sub
#End Region

#Region "Creating, renaming, deleting"
    ''' <summary>A local folder is made at once; an IMAP one is created on the server by the agent.</summary>
    Public Function CreateNewFolder(ByVal sName As String, ByVal sAccountUID As String, ByVal eType As util.FolderType, ByVal sHierarchySeparator As String, ByVal oMailClient As MailClient) As Boolean
        ' The hierarchy separator is removed only for validation: "Work/Plans" with "/" is checked
        ' as "WorkPlans", since "/" can never be in a valid file name, yet the server name keeps
        ' it.
        If Not util.IsValidFolderName(If(String.IsNullOrEmpty(sHierarchySeparator), sName, sName.Replace(sHierarchySeparator, ""))) Then Return False
        If eType = util.FolderType.IMAP_FOLDER Then
            Dim oAccount As Account = oMailClient.accounts.ReturnAccountBasedOnAccountUID(sAccountUID)
            If oAccount Is Nothing Then Return False
            ' True means queued, not created; the folder appears after the agent creates it and
            ' the folder list is reloaded.
            oMailClient.emailOperationsQueue.EnqueueOperation(New MailOperation(util.eMailOperationMode.IMAP, util.eIMAPOperations.CREATE_FOLDER, oAccount.sEmailAddress, Nothing, Nothing, sName), oMailClient)
            Return True
        End If
        ' Duplicate check ignores case, so "work" is refused when "Work" exists.
        If LocalFolder(sName) IsNot Nothing Then Return False
        IO.Directory.CreateDirectory(rootDirectory & sName)
        ' GetFolderID gives the next free ID for a new name, or the ID of a row that already has
        ' that name; the name is also the alias.
        localFoldersList.Add(New MailFolder(sName, sName, util.FolderType.LOCAL, PECDBHandler.Instance.GetFolderID(sName, sName)))
        Return True
    End Function

    Public Function RenameFolder(ByVal oFolder As MailFolder, ByVal sNewName As String, ByVal oMailClient As MailClient) As Boolean
        If Not IsFolderValidForDeleteRename(oFolder.name) Then Return False
        If oFolder.type = util.FolderType.IMAP_FOLDER Then
            ' The new name is not validated here, and nothing in memory changes; the agent does
            ' the rename later.
            oMailClient.emailOperationsQueue.EnqueueOperation(New MailOperation(util.eMailOperationMode.IMAP, util.eIMAPOperations.RENAME_FOLDER, oMailClient.accounts.ReturnAccountBasedOnAccountUID(oFolder.accountUID).sEmailAddress, Nothing, sNewName, oFolder.name), oMailClient)
            Return True
        End If
        ' A case-only change such as "Work" to "work" finds the folder itself and is refused.
        If Not util.IsValidFolderName(sNewName) OrElse LocalFolder(sNewName) IsNot Nothing Then Return False
        ' The directory moves first; if Move throws, the exception leaves name, alias and database
        ' unchanged.
        IO.Directory.Move(rootDirectory & oFolder.name, rootDirectory & sNewName)
        oFolder.name = sNewName
        oFolder.aliasName = sNewName
        ' The folderID stays the same, so the folder's message rows keep pointing at it.
        PECDBHandler.Instance.RenameFolderData(oFolder.folderID, sNewName, sNewName)
        Return True
    End Function

    Public Function DeleteFolder(ByVal oFolder As MailFolder, ByVal oMailClient As MailClient) As Boolean
        If Not IsFolderValidForDeleteRename(oFolder.name) Then Return False
        If oFolder.type = util.FolderType.IMAP_FOLDER Then
            oMailClient.emailOperationsQueue.EnqueueOperation(New MailOperation(util.eMailOperationMode.IMAP, util.eIMAPOperations.DELETE_FOLDER, oMailClient.accounts.ReturnAccountBasedOnAccountUID(oFolder.accountUID).sEmailAddress, Nothing, Nothing, oFolder.name), oMailClient)
            Return True
        End If
        ' The recursive delete takes the folder's .eml files; the Exists check keeps a missing
        ' directory from throwing.
        If IO.Directory.Exists(rootDirectory & oFolder.name) Then IO.Directory.Delete(rootDirectory & oFolder.name, True)
        ' Drops the folder row and every message row with its ID.
        PECDBHandler.Instance.DeleteFolderData(oFolder.folderID)
        localFoldersList.Remove(oFolder)
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Turns the messages of the old format (a MailMessage as XML, *.xpml) in the local folders into
    ''' .eml files of the folder, telling the client window how far it got. An .xpml that does not
    ''' read is counted as invalid and deleted.
    ''' </summary>
    Public Sub ConvertLocalMessages()
        ' All files are gathered first so the total for the progress messages is known before any
        ' conversion.
        Dim files As New List(Of KeyValuePair(Of MailFolder, String))
        For Each oFolder As MailFolder In localFoldersList.ToArray()
            For Each sFile As String In IO.Directory.GetFiles(rootDirectory & oFolder.name, "*.xpml")
                files.Add(New KeyValuePair(Of MailFolder, String)(oFolder, sFile))
            Next
        Next
        MessageWindow.PostMessage(Message.Create(hWnd, util.UWM_MC_CONVERSION_STARTED, IntPtr.Zero, IntPtr.Zero))
        Dim iConverted As Integer = 0
        Dim iInvalid As Integer = 0
        Try
            For i As Integer = 0 To files.Count - 1
                Dim oFolder As MailFolder = files(i).Key
                Dim oMessage As MailMessage = Nothing
                Try
                    Using fs As IO.Stream = IO.File.OpenRead(files(i).Value)
                        ' Any read or XML error is logged and leaves oMessage Nothing, which
                        ' counts the file as invalid.
                        oMessage = TryCast(New Xml.Serialization.XmlSerializer(GetType(MailMessage)).Deserialize(fs), MailMessage)
                    End Using
                Catch ex As Exception
                    LogEC.LogIt(ex.ToString)
                End Try
                If oMessage IsNot Nothing Then
                    ' A missing ID gets "<" plus 32 hex digits plus ">", so the .eml file name is
                    ' never empty.
                    If String.IsNullOrEmpty(oMessage.messageID) Then oMessage.messageID = "<" & Guid.NewGuid.ToString("N") & ">"
                    oMessage.emlFileName = util.ConvertStringToValidFileName(oMessage.messageID) & ".eml"
                    Dim bOutOfMemory As Boolean = False
                    If DecodingAndEncodingHelper.EncodeMailMessageToFile(oMessage, rootDirectory & "Temporary\", rootDirectory & oFolder.name & "\" & oMessage.emlFileName, bOutOfMemory) Then
                        ' Added to the folder only after the .eml was written.
                        oFolder.AddMailMessage(oMessage, False, Nothing, False)
                        iConverted += 1
                    Else
                        ' A failed encoding is counted as invalid, like an unreadable file.
                        oMessage = Nothing
                    End If
                End If
                If oMessage Is Nothing Then iInvalid += 1
                ' The .xpml goes whether or not it converted, so the next run does not meet it
                ' again.
                IO.File.Delete(files(i).Value)
                ' wParam is the number of files handled and lParam the total: three files post
                ' 1/3, 2/3, 3/3.
                MessageWindow.PostMessage(Message.Create(hWnd, util.UWM_MC_CONVERSION_PROGRESS, New IntPtr(i + 1), New IntPtr(files.Count)))
            Next
            ' Converted plus invalid equals the number of files found.
            MessageWindow.PostMessage(Message.Create(hWnd, util.UWM_MC_CONVERSION_COMPLETED, New IntPtr(iConverted), New IntPtr(iInvalid)))
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            MessageWindow.PostMessage(Message.Create(hWnd, util.UWM_MC_CONVERSION_ERROR, IntPtr.Zero, IntPtr.Zero))
        End Try
    End Sub
End Class
