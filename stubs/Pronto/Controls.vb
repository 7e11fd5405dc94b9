' Stand-in for the notetaker shell's controls (namespace Pronto.Controls).
Namespace Pronto.Controls
    ''' <summary>The shell's braille-aware text box; here a plain text box.</summary>
    Public Class TextBox
        Inherits System.Windows.Forms.TextBox
    End Class
End Namespace
