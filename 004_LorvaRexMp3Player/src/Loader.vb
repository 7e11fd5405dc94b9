Public Class Loader
    Public Shared Sub load()
        ' The player is constructed only if its localization file exists.
        If IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) & "\" & "Mp3Player.xml") = True Then
            Dim oApps1 As New Player
        End If
    End Sub
End Class
