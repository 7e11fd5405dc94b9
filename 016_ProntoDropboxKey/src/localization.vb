Imports System.Xml

''' <summary>
''' A language file (localize/*.xml): under the root one element per section, in it one element
''' per key whose text is the value, e.g. &lt;language&gt;&lt;Err&gt;&lt;invalidPath&gt;...&lt;/invalidPath&gt;&lt;/Err&gt;&lt;/language&gt;.
''' </summary>
Public Class localization
    Private doc As New XmlDocument

    Public Sub OpenConfigInfo(ByVal fname As String)
        doc.Load(fname)
    End Sub

    ''' <summary>
    ''' The key's text, or the default where the file has no such key.
    ''' </summary>
    Public Function GetOrInitString(ByVal section As String, ByVal key As String, ByVal def As String) As String
        Dim node As XmlNode = doc.DocumentElement.SelectSingleNode(section & "/" & key)
        If node Is Nothing Then Return def
        Return node.InnerText
    End Function
End Class
