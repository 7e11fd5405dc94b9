' Provides a shared entry point that simply forwards to ProntoInterface.Load.
Imports Pronto

Public Class Loader
    Public Shared Sub load()
        ProntoInterface.Load()
    End Sub
End Class
