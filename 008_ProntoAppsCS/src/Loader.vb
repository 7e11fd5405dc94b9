Public Class Loader
    Public Shared Sub load()
        ' The calendar is constructed only if its localization file exists.
        If IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) & "\" & "Calendar.xml") = True Then
            Dim oApps1 As New ProntoAppsCS.Calendar
        End If
    End Sub
End Class
