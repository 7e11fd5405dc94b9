''' <summary>
''' A song of the playlist: the path of its file and the name the list shows. Without a name, the name
''' is the file name.
''' </summary>
Public Class MediaFile
    Public ReadOnly Path As String
    Public ReadOnly Name As String

    Public Sub New(ByVal sPath As String, ByVal sName As String)
        Path = sPath
        If String.IsNullOrEmpty(sName) Then
            Name = IO.Path.GetFileName(sPath)
        Else
            Name = sName
        End If
    End Sub
End Class
