' Stand-in for the notetaker shell's date and time helpers (module Pronto.DateTime): the device's local
' time and its texts (date dd.MM.yyyy, time HH:mm:ss).
Namespace Pronto

    Public Module DateTime

        Public Function GetLocalTime() As System.DateTime
            Return System.DateTime.Now
        End Function

        Public Function Date2Str(ByVal d As System.DateTime) As String
            Return d.ToString("dd.MM.yyyy", Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Function Time2HMSStr(ByVal d As System.DateTime) As String
            Return d.ToString("HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
        End Function

    End Module

End Namespace
