Imports Pronto

Public Class Loader
    ''' <summary>
    ''' Shared, so callers can invoke it without creating a Loader instance.
    ''' </summary>
    Public Shared Sub load()
        Pronto.ProntoInterface.Load()
    End Sub
End Class
