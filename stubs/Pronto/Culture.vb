' Stand-in for the notetaker shell's language setting (Pronto.Strings.MyCultureInfo): here the culture of
' this machine.
Namespace Pronto.Strings

    Public Module Culture
        Public ReadOnly MyCultureInfo As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
    End Module

End Namespace
