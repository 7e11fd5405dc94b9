Public Class Loader
    Public Shared Sub load()
        ' The braille display app is constructed only if its localization file exists.
        If IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) & "\" & clsAppTFBrailleDisp.C_XMLFILENAME) = True Then
            Dim oApps1 As New clsAppTFBrailleDisp
        End If
    End Sub
End Class
