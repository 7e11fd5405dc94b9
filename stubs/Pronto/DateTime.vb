' Stand-in for the notetaker shell's date and time helpers (module Pronto.DateTime): the device's local
' time, and dates, times and time spans as text in the shell's culture (Pronto.Strings.MyCultureInfo) and
' back. Other parts' members of this module are in files of their own.
Imports System.Globalization

Namespace Pronto

    Partial Public Module DateTime

        Public Function GetLocalTime() As Date
            Return Date.Now
        End Function

        ''' <summary>The date in the culture's short form, e.g. 05.03.2024 or 03/05/2024.</summary>
        Public Function Date2Str(ByVal d As Date) As String
            Return d.ToString(Strings.MyCultureInfo.DateTimeFormat.ShortDatePattern, Strings.MyCultureInfo)
        End Function

        ''' <summary>Day and month in the culture's short form without the year, e.g. 05.03.</summary>
        Public Function Date2DMStr(ByVal d As Date) As String
            Dim pattern As String = Text.RegularExpressions.Regex.Replace(Strings.MyCultureInfo.DateTimeFormat.ShortDatePattern, "[^dM]*y+[^dM]*", "")
            Return d.ToString(pattern, Strings.MyCultureInfo)
        End Function

        ''' <summary>The date written in the culture's form (time of day dropped); ok tells whether it could be read.</summary>
        Public Function Str2Date(ByVal s As String, Optional ByRef ok As Boolean = False) As Date
            Dim d As Date
            ok = Date.TryParse(s.Trim(), Strings.MyCultureInfo, DateTimeStyles.None, d)
            Return d.Date
        End Function

        ''' <summary>A time written as hours and minutes (e.g. 9:30 or 09:30:00); its TimeOfDay is the time.</summary>
        Public Function Str2Time(ByVal s As String, Optional ByRef ok As Boolean = False) As Date
            Dim d As Date
            ok = Date.TryParseExact(s.Trim(), New String() {"H:mm", "H:mm:ss", "H"}, CultureInfo.InvariantCulture, DateTimeStyles.NoCurrentDateDefault, d)
            Return d
        End Function

        Public Function Time2HMStr(ByVal d As Date) As String
            Return d.ToString("HH:mm", CultureInfo.InvariantCulture)
        End Function

        Public Sub TimeRoundToMinutes(ByRef d As Date)
            d = New Date(((d.Ticks + TimeSpan.TicksPerMinute \ 2) \ TimeSpan.TicksPerMinute) * TimeSpan.TicksPerMinute, d.Kind)
        End Sub

        ''' <summary>Time spans as the shell writes them: dd:hh:mm, e.g. 00:05 for five minutes.</summary>
        Public Class TimeSpanFn

            ''' <summary>Reads mm, hh:mm or dd:hh:mm; text that is no span gives a negative span.</summary>
            Public Shared Function DHMstr2ts(ByVal s As String) As TimeSpan
                Dim parts() As String = s.Trim().Split(":"c)
                Dim n(2) As Integer
                If parts.Length > 3 Then Return New TimeSpan(-1)
                For i As Integer = 0 To parts.Length - 1
                    If Not Integer.TryParse(parts(parts.Length - 1 - i), NumberStyles.None, CultureInfo.InvariantCulture, n(i)) Then Return New TimeSpan(-1)
                Next
                Return New TimeSpan(n(2), n(1), n(0), 0)
            End Function

            ''' <summary>hh:mm, with the days in front (dd:hh:mm) when there are any or omitZeroDays is False.</summary>
            Public Shared Function ts2DHMstr(ByVal ts As TimeSpan, ByVal omitZeroDays As Boolean, ByVal leadingZeros As Boolean) As String
                Dim f As String = If(leadingZeros, "00", "0")
                Dim s As String = ts.Hours.ToString(f) & ":" & ts.Minutes.ToString("00")
                If ts.Days > 0 OrElse Not omitZeroDays Then s = ts.Days.ToString(f) & ":" & s
                Return s
            End Function

            Public Shared Sub RoundToMinutes(ByRef ts As TimeSpan)
                ts = TimeSpan.FromMinutes(Math.Round(ts.TotalMinutes))
            End Sub

        End Class

    End Module

End Namespace
