''' <summary>
''' The error log: when EmailClientAppSettings.logErrors is set, each call appends one line (the time
''' and the given items) to logFileWithPath.
''' </summary>
Public Class LogEC
    Public Shared Sub LogIt(ByVal ParamArray items() As Object)
        Try
            Dim oSettings As EmailClientAppSettings = EmailClientAppSettings.Instance
            If Not oSettings.logErrors OrElse String.IsNullOrEmpty(oSettings.logFileWithPath) Then Return
            Dim parts As New List(Of String)
            For Each o As Object In items
                parts.Add(Convert.ToString(o))
            Next
            IO.File.AppendAllText(oSettings.logFileWithPath, Now.ToString("s") & " " & String.Join(" ", parts.ToArray()) & vbCrLf)
        Catch ex As Exception
        End Try
    End Sub
End Class
