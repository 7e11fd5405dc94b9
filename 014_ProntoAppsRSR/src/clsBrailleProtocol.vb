''' <summary>
''' clsRemoteBraille keeps one of these beside its ProntoLib braille protocol, which does the braille
''' work; no member of it is used.
''' </summary>
Public Class clsBrailleProtocol
End Class
