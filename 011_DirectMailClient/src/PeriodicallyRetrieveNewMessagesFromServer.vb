' Records which messages have already been fetched from a server that keeps them, as a list of
' subject, date and UID entries stored in an XML file. A caller loads the list, calls
' EmailIsAlreadyReceived for each message on the server, adds new entries and saves the list back.
' Loading returns Nothing on a bad path, an open error or a parse error, so callers must handle
' Nothing.
Option Strict On

Public Class clsListOfMessagesLeftOnServer


    ''' <summary>
    ''' Public so that XmlSerializer writes and reads it; callers add entries directly.
    ''' </summary>
    Public CurrentMessagesList As New List(Of clsDataForAMessageLeftOnServer)

    Public Sub New()
        Me.CurrentMessagesList = New List(Of clsDataForAMessageLeftOnServer)
    End Sub

    ''' <summary>
    ''' A message counts as received only when subject, date and UID all match exactly. The same UID
    ''' with a different date gives False. Stored subjects must be non-Nothing, since ToString is
    ''' called on them.
    ''' </summary>
    Public Function EmailIsAlreadyReceived(ByVal sSubject As String, ByVal sDate As String, ByVal sID As String) As Boolean
        If Me.CurrentMessagesList.Count = 0 Then
            Return False
        End If
        For Each oMessage As clsDataForAMessageLeftOnServer In Me.CurrentMessagesList
            If oMessage.sMessageSubject.ToString = sSubject _
             And oMessage.sMessageDate = sDate _
             And oMessage.sMessageUID = sID Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing for a Nothing or empty path, for an IOException while opening (a missing
    ''' file raises FileNotFoundException, a subclass) and for any deserialization error.
    ''' </summary>
    Public Shared Function ReturnMessagesListFromFile(ByVal fileNameWithPath As String) As clsListOfMessagesLeftOnServer
        If String.IsNullOrEmpty(fileNameWithPath) Then Return Nothing
        Dim oMessagesList As clsListOfMessagesLeftOnServer
        Dim fs As IO.Stream = Nothing
        Try
            fs = IO.File.Open(fileNameWithPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
        Catch ex As IO.IOException
            If Not fs Is Nothing Then fs.Close()
            Return Nothing
        End Try
        Try
            oMessagesList = TryCast(New System.Xml.Serialization.XmlSerializer(GetType(clsListOfMessagesLeftOnServer)).Deserialize(fs), clsListOfMessagesLeftOnServer)
        Catch ex As Exception
            fs.Close()
            Return Nothing
        End Try
        fs.Close()
        Return oMessagesList
    End Function

    Public Function SaveMessagesList(ByVal fileNameWithPath As String) As Boolean
        If String.IsNullOrEmpty(fileNameWithPath) Then Return False
        Dim fs As IO.Stream = Nothing
        Try
            ' FileMode.Create replaces an existing file. False comes back only for an empty path
            ' or a failure to open the file.
            fs = IO.File.Open(fileNameWithPath, IO.FileMode.Create, IO.FileAccess.ReadWrite)
        Catch ex As Exception
            If Not fs Is Nothing Then fs.Close()
            Return False
        End Try
        Call New System.Xml.Serialization.XmlSerializer(GetType(clsListOfMessagesLeftOnServer)).Serialize(fs, Me)

        fs.Close()
        Return True
    End Function

End Class


Public Class clsDataForAMessageLeftOnServer
    ''' <summary>
    ''' Empty-string defaults mean entries built with New hold no Nothing fields for
    ''' EmailIsAlreadyReceived to meet.
    ''' </summary>
    Public sMessageSubject As String = ""
    Public sMessageUID As String = ""
    Public sMessageDate As String = ""

    Public Sub New()

    End Sub
End Class
