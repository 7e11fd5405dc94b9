Imports System.Xml.Serialization

''' <summary>
''' The IMAP folder list the agent writes to Temporary\IMAPFOLDERSFOR_&lt;account UID&gt; and the
''' client reads back: each folder with its counts on the server.
''' </summary>
Public Class ImapFoldersXML
    Inherits List(Of IMAPFolderXMLEntry)

    Public Function Save(ByVal sPath As String) As Boolean
        Return util.SaveXml(Me, sPath)
    End Function

    Public Shared Function FromFile(ByVal sPath As String) As ImapFoldersXML
        Return util.LoadXml(Of ImapFoldersXML)(sPath)
    End Function
End Class

Public Class IMAPFolderXMLEntry
    Public FolderName As String = ""
    Public FriendlyFolderName As String = ""
    Public HierarchySeparator As String = ""
    Public AccountUID As String = ""
    Public iNumberOfMessagesOnServer As Integer
    Public iNumberOfRecentMessagesOnServer As Integer
End Class

''' <summary>
''' The messages marked in an IMAP folder, which the client writes to
''' \MarkedMessagesForFolder_&lt;folder&gt; for the agent's delete, copy and move.
''' </summary>
Public Class MarkedMessagesInfo
    Inherits List(Of MarkedMessageInfo)

    Public Function Save(ByVal sPath As String) As Boolean
        Return util.SaveXml(Me, sPath)
    End Function

    Public Shared Function FromFile(ByVal sPath As String) As MarkedMessagesInfo
        Return util.LoadXml(Of MarkedMessagesInfo)(sPath)
    End Function
End Class

Public Class MarkedMessageInfo
    Public sMessageID As String = ""
    Public iSequenceNumber As Integer = -1
End Class

''' <summary>A folder as the UI's folder list shows it (ToString is the text).</summary>
Public Class FolderNameInfo
    Public Name As String
    Public AliasName As String
    Public HierarchySeparator As String
    Public Type As util.FolderType
    Public AccountUID As String
    Public AccountName As String

    Public Sub New(ByVal sName As String, ByVal sAliasName As String, ByVal sHierarchySeparator As String, ByVal eType As util.FolderType, ByVal sAccountUID As String, ByVal sAccountName As String)
        Name = sName
        AliasName = sAliasName
        HierarchySeparator = sHierarchySeparator
        Type = eType
        AccountUID = sAccountUID
        AccountName = sAccountName
    End Sub

    Public Overrides Function ToString() As String
        If Type = util.FolderType.IMAP_FOLDER Then Return AliasName & " - " & AccountName
        Return AliasName
    End Function
End Class

''' <summary>The search of a folder: criteria that must all hold (013's search form).</summary>
Public Class SearchCriteriaList
    Inherits List(Of SearchCriterion)
End Class

''' <summary>A tag (FROM, TO, CC, SUBJECT, ON, BEFORE, SINCE, ANSWERED, FORWARDED, UNSEEN) and its value.</summary>
Public Class SearchCriterion
    Public Tag As String
    Public Value As String

    Public Sub New(ByVal sTag As String, ByVal sValue As String)
        Tag = sTag
        Value = sValue
    End Sub
End Class
