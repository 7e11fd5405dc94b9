''' <summary>
''' The control channel: the PC asks for the password, and the answer is the password of the
''' connection options of the current connection type. The PC's verdict is raised as success or
''' failure.
''' </summary>
Public Class clsControl

    Private WithEvents oControlProtocol As New clsControlProtocol

    Public Event OnControlCommandToSend(ByRef CommandBuff() As Byte)
    Public Event OnAuthenticationFailed()
    Public Event OnAuthenticationSuccessfull()

    Public IsAuthenticated As Boolean = False

    Public Sub CommandReceived(ByVal CommandBuff() As Byte)
        oControlProtocol.DecodeCommand(CommandBuff)
    End Sub

    Private Sub oControlProtocol_OnPasswordRequest() Handles oControlProtocol.OnPasswordRequest
        Dim Options As New clsRSROptions
        Dim Password As String = Options.TCPIPOptions.Password
        If Options.GeneralOptions.ConnectionType = eConnectionType.ACTIVESYNC Then Password = Options.ActiveSyncOptions.Password
        RaiseEvent OnControlCommandToSend(oControlProtocol.EncodePasswordCommand(Password))
    End Sub

    Private Sub oControlProtocol_OnAuthenticationSuccessfull() Handles oControlProtocol.OnAuthenticationSuccessfull
        IsAuthenticated = True
        RaiseEvent OnAuthenticationSuccessfull()
    End Sub

    Private Sub oControlProtocol_OnAuthenticationFailed() Handles oControlProtocol.OnAuthenticationFailed
        IsAuthenticated = False
        RaiseEvent OnAuthenticationFailed()
    End Sub

End Class
