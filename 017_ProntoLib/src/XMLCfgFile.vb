' Holds a sections-and-keys settings store as an in-memory XmlDocument and writes it to disk only
' when asked. OpenConfigInfo remembers the path and loads the file, falling back to a bare config
' root. Reads and writes both go through FindKey while holding a lock on the instance.
' SaveConfigInfo writes the whole document back to the remembered path, so it returns False until
' OpenConfigInfo has been called.
Imports System.Xml

''' <summary>
''' A settings file of sections and keys, kept as XML:
''' &lt;config&gt;&lt;section name="s"&gt;&lt;key name="k" value="v"/&gt;&lt;/section&gt;&lt;/config&gt;.
''' Writes change the file only on SaveConfigInfo.
''' </summary>
Public Class XMLCfgFile
    Private Doc As XmlDocument
    Private FileName As String

    Public Sub New()
        Doc = NewDocument()
    End Sub

    Private Shared Function NewDocument() As XmlDocument
        Dim d As New XmlDocument
        d.AppendChild(d.CreateElement("config"))
        Return d
    End Function

    ''' <summary>
    ''' A missing or unreadable file gives an empty configuration, which SaveConfigInfo creates.
    ''' </summary>
    Public Function OpenConfigInfo(ByVal Path As String) As Boolean
        ' The path is stored before loading, so a failed open still lets SaveConfigInfo create the
        ' file there.
        FileName = Path
        Doc = New XmlDocument
        Try
            Using s As IO.Stream = IO.File.OpenRead(Path)
                Doc.Load(s)
            End Using
            Return True
        Catch ex As Exception
            ' A failed Load may leave a partly filled document, so it is replaced with a fresh
            ' config root.
            Doc = NewDocument()
            Return False
        End Try
    End Function

    Private Function FindKey(ByVal Section As String, ByVal Key As String, ByVal Create As Boolean) As XmlElement
        Dim sec As XmlElement = Nothing
        ' Only direct children of the root are searched, and the first section with a matching
        ' name wins.
        For Each n As XmlElement In Doc.DocumentElement.SelectNodes("section")
            If n.GetAttribute("name") = Section Then sec = n : Exit For
        Next
        If sec Is Nothing Then
            ' With Create False nothing is added, so reading a missing key never grows the
            ' document.
            If Not Create Then Return Nothing
            sec = Doc.CreateElement("section")
            sec.SetAttribute("name", Section)
            Doc.DocumentElement.AppendChild(sec)
        End If
        For Each n As XmlElement In sec.SelectNodes("key")
            If n.GetAttribute("name") = Key Then Return n
        Next
        If Not Create Then Return Nothing
        Dim k As XmlElement = Doc.CreateElement("key")
        k.SetAttribute("name", Key)
        sec.AppendChild(k)
        Return k
    End Function

    Public Function GetConfigInfoStr(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        SyncLock Me
            Dim k As XmlElement = FindKey(Section, Key, False)
            If k Is Nothing Then Return DefaultValue
            ' A key without a value attribute returns GetAttribute's result, not DefaultValue.
            Return k.GetAttribute("value")
        End SyncLock
    End Function

    Public Sub WriteConfigInfo(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        SyncLock Me
            FindKey(Section, Key, True).SetAttribute("value", Value)
        End SyncLock
    End Sub

    Public Function SaveConfigInfo() As Boolean
        SyncLock Me
            If FileName Is Nothing Then Return False
            Try
                ' File.Create replaces any existing file. On failure the in-memory document is
                ' kept, so saving can be retried.
                Using s As IO.Stream = IO.File.Create(FileName)
                    Doc.Save(s)
                End Using
                Return True
            Catch ex As Exception
                Return False
            End Try
        End SyncLock
    End Function
End Class
