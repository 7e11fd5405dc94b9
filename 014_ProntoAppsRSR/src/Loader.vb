Public Class Loader
    Public Shared Sub load()
        ' The app is constructed only if its localization file exists.
        If IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) & "\" & RSR_LOCALIZATION_FILE) = True Then
            Dim oApps1 As New frmRemoteSR
        End If
    End Sub
End Class
