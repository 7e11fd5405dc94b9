''' <summary>
''' HTML entity decoding, handed on to the framework's System.Net.WebUtility.
''' </summary>
Public Class WebUtility
    Public Shared Function HtmlDecode(ByVal Text As String) As String
        Return System.Net.WebUtility.HtmlDecode(Text)
    End Function
End Class
