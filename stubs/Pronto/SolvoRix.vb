' Stand-in members of the notetaker shell's API that 015_SolvoRix (line calculator) calls and the core
' stand-in lacks: focus-message flag and menu jump of the FormReader, the speech parser's verbosity,
' the braille text box's non-literary mode and the shell's clipboard.
Namespace Pronto

    Partial Public Class FormReader

        ''' <summary>True while the shell reads a newly focused element rather than a change of its content.</summary>
        Public Shared IsFocusedElementMessage As Boolean

        ''' <summary>Opens the form's menu at this item: the item is read out.</summary>
        Public Sub JumpToMenuItem(ByVal mi As MenuItem)
            Output.Braille(mi.Text)
            Output.Speech(mi.Text)
        End Sub

    End Class

    Public Enum enVerbosity
        None
        Normal
    End Enum

    Partial Public Class ParserControl
        Public verbosity As enVerbosity = enVerbosity.Normal
    End Class

End Namespace

Namespace Pronto.Controls

    Partial Public Class TextBox
        ''' <summary>Braille shows the text as computer braille (numbers, operators) instead of literary braille.</summary>
        Public NonLiteraryContext As Boolean
    End Class

End Namespace

Namespace Pronto.Tools

    ''' <summary>The shell's clipboard, shared by all apps: here the desktop's clipboard.</summary>
    Public Class Clipboard

        Public Enum ClipboardFormats
            UnicodeText
        End Enum

        Public Shared Sub SetData(ByVal format As ClipboardFormats, ByVal value As Object)
            System.Windows.Forms.Clipboard.SetText(CStr(value), TextDataFormat.UnicodeText)
        End Sub

    End Class

End Namespace
