' Stand-in for the notetaker shell's speech parser control handed to ON_SpeechOut.
Namespace Pronto
    Public Class ParserControl
    End Class
End Namespace
