' Members of the notetaker shell's API (stand-in) that the braille display app (006) calls beyond the core
' files: the shell's configured braille table, and the local time as the module Pronto.DateTime gives it.
Namespace Pronto

    Public Class Config
        ''' <summary>The braille table (Unicode to dots) the shell is set to: ProntoLib's table in the program folder.</summary>
        Public Shared ReadOnly Property BrailleTableFileU2B() As String
            Get
                Return Strings.Pathes.ProgramFolder() & "\german.u2b"
            End Get
        End Property
    End Class

    Partial Public Module DateTime
        Public ReadOnly Property Now() As Date
            Get
                Return Date.Now
            End Get
        End Property
    End Module

End Namespace
