''' <summary>
''' Email client settings form with an empty check-state handler.
''' </summary>
Public Class frmEmailClientSettings

  Private Sub chkUseRTFformat_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs)

  End Sub
End Class
