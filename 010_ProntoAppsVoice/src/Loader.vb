Public Class Loader
    Public Shared Sub load()
        ' The voice recorder is constructed only if its localization file exists.
        If IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) & "\" & "Voice.xml") = True Then
            Dim oApps1 As New VoiceRecorder.Voice
        End If
    End Sub
End Class
