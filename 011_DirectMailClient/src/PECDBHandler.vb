' A single shared store for the local folders and the header data of their messages, kept in one
' DataSet and written as XML with its schema to EmailClientDB.xml under RootDirectory. Callers set
' RootDirectory, then load with PopulateDataSetFromDatabase, CreateDatabase or RepairDatabase; the
' other methods use ds and throw if none is loaded. Message rows map to MailMessage's public
' fields by reflection over sMessageFields and are keyed by messageID plus folderID. Each change
' saves the whole file, and dataset access is locked on the instance.
Imports System.Data
Imports System.Reflection

''' <summary>
''' The client's database: the local folders (Folders) and the header data of every message kept in
''' a local folder (Messages), in one DataSet saved as XML under the root directory.
''' </summary>
<CLSCompliant(False)> Public Class PECDBHandler
    ''' <summary>
    ''' Created on the first use of Instance and then shared.
    ''' </summary>
    Private Shared inst As PECDBHandler
    Private Const DB_FILE_NAME As String = "EmailClientDB.xml"
    ''' <summary>
    ''' Each name must be a public field of MailMessage, since GetField finds it by name; the order
    ''' is the column order. Fields not listed, such as marked, MessageBody and the attachments, are
    ''' never stored.
    ''' </summary>
    Private Shared ReadOnly sMessageFields As String() = {"messageID", "folderID", "subject", "from", "toField", "cc", "bcc", "replyTo", "sender", _
        "dateMsg", "sizeInBytes", "hasAttachments", "headersOnly", "sCurrentAccountMailAddress", "imapMessage", "sequenceNumber", _
        "replied", "forwarded", "read", "messageFormat", "emlFileName"}

    ''' <summary>
    ''' Joined to DB_FILE_NAME by concatenation, so it must end with a separator.
    ''' </summary>
    Public RootDirectory As String = ""
    Private ds As DataSet

    Public Shared ReadOnly Property Instance() As PECDBHandler
        Get
            If inst Is Nothing Then inst = New PECDBHandler
            Return inst
        End Get
    End Property

    Private ReadOnly Property DatabaseFile() As String
        Get
            Return RootDirectory & DB_FILE_NAME
        End Get
    End Property

    Public ReadOnly Property DatabaseExists() As Boolean
        Get
            Return IO.File.Exists(DatabaseFile)
        End Get
    End Property

    Private Shared Function NewDataSet() As DataSet
        Dim oSet As New DataSet("PECDB")
        Dim folders As DataTable = oSet.Tables.Add("Folders")
        folders.Columns.Add("folderID", GetType(Integer))
        folders.Columns.Add("name", GetType(String))
        folders.Columns.Add("aliasName", GetType(String))
        Dim messages As DataTable = oSet.Tables.Add("Messages")
        For Each sField As String In sMessageFields
            Dim t As Type = GetType(MailMessage).GetField(sField).FieldType
            ' Enum fields such as messageFormat become Integer columns; the others take the
            ' field's own type.
            messages.Columns.Add(sField, If(t.IsEnum, GetType(Integer), t))
        Next
        Return oSet
    End Function

    ''' <summary>The file reads back with both tables.</summary>
    Public Function VerifyDatabase() As Boolean
        Try
            Dim oSet As DataSet = NewDataSet()
            ' IgnoreSchema reads into the columns NewDataSet defines; the check uses a throwaway
            ' set and never touches ds.
            oSet.ReadXml(DatabaseFile, XmlReadMode.IgnoreSchema)
            Return True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>Keeps the rows that still read, and sets the unreadable file aside (.bad).</summary>
    Public Function RepairDatabase() As Boolean
        Dim oSet As DataSet = NewDataSet()
        Try
            oSet.ReadXml(DatabaseFile, XmlReadMode.IgnoreSchema)
        Catch ex As Exception
            ' When the read throws, the set is replaced by an empty one, so the file saved next
            ' holds no folders or messages.
            oSet = NewDataSet()
        End Try
        Try
            ' Overwrites an earlier .bad; a failed copy is ignored so repair goes on, and it runs
            ' before Save overwrites the file.
            IO.File.Copy(DatabaseFile, DatabaseFile & ".bad", True)
        Catch ex As Exception
        End Try
        ds = oSet
        Return Save()
    End Function

    Public Function CreateDatabase() As Boolean
        ds = NewDataSet()
        Return Save()
    End Function

    Public Function PopulateDataSetFromDatabase(ByVal bReload As Boolean) As Boolean
        ' A loaded set with messages is kept unless bReload; one with folders but no messages is
        ' read again on every call.
        If ds IsNot Nothing AndAlso ds.Tables("Messages").Rows.Count > 0 AndAlso Not bReload Then Return True
        Try
            Dim oSet As DataSet = NewDataSet()
            ' ds is replaced only after a full read, so a failed read keeps the previous data.
            oSet.ReadXml(DatabaseFile, XmlReadMode.IgnoreSchema)
            ds = oSet
            Return True
        Catch ex As Exception
            LogEC.LogIt(ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>A message stands once per folder.</summary>
    Public Sub RemoveDuplicateEntriesFromTable()
        SyncLock Me
            Dim seen As New List(Of String)
            For Each row As DataRow In ds.Tables("Messages").Select()
                ' The key joins folder and ID: "3|<x@y>" twice keeps the first row in table order,
                ' while the same ID in folders 3 and 5 stays twice.
                Dim sKey As String = row("folderID").ToString() & "|" & row("messageID").ToString()
                If seen.Contains(sKey) Then row.Delete() Else seen.Add(sKey)
            Next
            ' AcceptChanges removes the deleted rows for good before the file is written.
            ds.AcceptChanges()
        End SyncLock
        ' Outside the lock; Save takes it itself.
        Save()
    End Sub

    Public Function Save() As Boolean
        SyncLock Me
            Try
                ds.WriteXml(DatabaseFile, XmlWriteMode.WriteSchema)
                Return True
            Catch ex As Exception
                LogEC.LogIt(ex.ToString)
                Return False
            End Try
        End SyncLock
    End Function

#Region "Messages"
    Private Function ToMessage(ByVal row As DataRow) As MailMessage
        Dim oMessage As New MailMessage
        For Each sField As String In sMessageFields
            ' A DBNull column leaves the field at its default ("", 0 or False).
            If row(sField) IsNot DBNull.Value Then GetType(MailMessage).GetField(sField).SetValue(oMessage, row(sField))
        Next
        Return oMessage
    End Function

    Private Sub FillRow(ByVal row As DataRow, ByVal oMessage As MailMessage)
        For Each sField As String In sMessageFields
            Dim value As Object = GetType(MailMessage).GetField(sField).GetValue(oMessage)
            ' Nothing becomes DBNull and an enum its number: HTML is stored as 1.
            row(sField) = If(value Is Nothing, CObj(DBNull.Value), If(TypeOf value Is [Enum], CInt(value), value))
        Next
    End Sub

    Private Function FindRows(ByVal sMessageID As String, ByVal iFolderID As Integer) As DataRow()
        Dim rows As New List(Of DataRow)
        For Each row As DataRow In ds.Tables("Messages").Rows
            ' Rows deleted but not yet accepted are skipped; a negative iFolderID matches every
            ' folder, and messageID compares case-sensitively.
            If row.RowState <> DataRowState.Deleted AndAlso CStr(row("messageID")) = sMessageID AndAlso (iFolderID < 0 OrElse CInt(row("folderID")) = iFolderID) Then rows.Add(row)
        Next
        Return rows.ToArray()
    End Function

    ''' <summary>The first local message with this ID, or Nothing.</summary>
    Public Function GetLocalEmailMessageFromUID(ByVal sMessageID As String) As MailMessage
        SyncLock Me
            ' -1 searches all folders; the first row in table order wins.
            Dim rows As DataRow() = FindRows(sMessageID, -1)
            If rows.Length = 0 Then Return Nothing
            Return ToMessage(rows(0))
        End SyncLock
    End Function

    Public Function GetMessagesOfFolder(ByVal iFolderID As Integer) As List(Of MailMessage)
        Dim list As New List(Of MailMessage)
        SyncLock Me
            For Each row As DataRow In ds.Tables("Messages").Select("folderID = " & iFolderID)
                list.Add(ToMessage(row))
            Next
        End SyncLock
        Return list
    End Function

    Public Function AddMessageData(ByVal oMessage As MailMessage) As Boolean
        SyncLock Me
            Dim rows As DataRow() = FindRows(oMessage.messageID, oMessage.folderID)
            ' An upsert on messageID and folderID: a message given a new folderID gets a second
            ' row, and the old one stays until deleted.
            Dim row As DataRow = If(rows.Length > 0, rows(0), ds.Tables("Messages").NewRow())
            FillRow(row, oMessage)
            If rows.Length = 0 Then ds.Tables("Messages").Rows.Add(row)
        End SyncLock
        Return Save()
    End Function

    Public Function UpdateMessageData(ByVal oMessage As MailMessage) As Boolean
        Return AddMessageData(oMessage)
    End Function

    Public Function DeleteMessageData(ByVal oMessage As MailMessage) As Boolean
        SyncLock Me
            ' Deletes every row of that message in that folder.
            For Each row As DataRow In FindRows(oMessage.messageID, oMessage.folderID)
                row.Delete()
            Next
            ds.AcceptChanges()
        End SyncLock
        Return Save()
    End Function
#End Region

#Region "Folders"
    ''' <summary>The folder's ID, added with the next free ID when it is new.</summary>
    Public Function GetFolderID(ByVal sName As String, ByVal sAliasName As String) As Integer
        SyncLock Me
            Dim iMax As Integer = 0
            For Each row As DataRow In ds.Tables("Folders").Rows
                ' Name compared ignoring case; an existing row keeps its alias.
                If String.Compare(CStr(row("name")), sName, True) = 0 Then Return CInt(row("folderID"))
                iMax = Math.Max(iMax, CInt(row("folderID")))
            Next
            ' The new ID is one above the highest: IDs 1, 2, 5 give 6, an empty table gives 1.
            ds.Tables("Folders").Rows.Add(iMax + 1, sName, sAliasName)
            ' Saved while still locked; Monitor locks are re-entrant, so Save's own SyncLock Me
            ' does not block.
            Save()
            Return iMax + 1
        End SyncLock
    End Function

    Public Function GetFolderNameFromID(ByVal iFolderID As Integer) As String
        SyncLock Me
            ' The first matching row's name; "" when no folder has the ID.
            For Each row As DataRow In ds.Tables("Folders").Select("folderID = " & iFolderID)
                Return CStr(row("name"))
            Next
        End SyncLock
        Return ""
    End Function

    Public Sub RenameFolderData(ByVal iFolderID As Integer, ByVal sName As String, ByVal sAliasName As String)
        SyncLock Me
            For Each row As DataRow In ds.Tables("Folders").Select("folderID = " & iFolderID)
                row("name") = sName
                row("aliasName") = sAliasName
            Next
        End SyncLock
        ' Saves even when no row had the ID.
        Save()
    End Sub

    ''' <summary>Removes the folder and the data of its messages.</summary>
    Public Sub DeleteFolderData(ByVal iFolderID As Integer)
        SyncLock Me
            For Each row As DataRow In ds.Tables("Folders").Select("folderID = " & iFolderID)
                row.Delete()
            Next
            ' The folder's message rows go with it, in the same AcceptChanges.
            For Each row As DataRow In ds.Tables("Messages").Select("folderID = " & iFolderID)
                row.Delete()
            Next
            ds.AcceptChanges()
        End SyncLock
        Save()
    End Sub

    ''' <summary>The local folders the database knows, as folders without their messages.</summary>
    Public Function GetLocalFoldersList() As List(Of MailFolder)
        Dim list As New List(Of MailFolder)
        SyncLock Me
            ' An empty filter takes every row, sorted by folderID, so system folders made first
            ' come first.
            For Each row As DataRow In ds.Tables("Folders").Select("", "folderID")
                list.Add(New MailFolder(CStr(row("name")), CStr(row("aliasName")), util.FolderType.LOCAL, CInt(row("folderID"))))
            Next
        End SyncLock
        Return list
    End Function
#End Region
End Class
