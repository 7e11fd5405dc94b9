' RemoteSR Remote Speech and Braille 

Imports System
Imports System.threading
Imports System.Net.Sockets
Imports System.Net
Imports Pronto
Imports Pronto.StandardDialogs
Imports Pronto.StandardDialogs.MsgBox
Imports ProntoLib
Imports ProntoLib.SerialPort
Imports ProntoLib.ProntoInputEx


''' <summary>
''' Owns the connection and the control, speech, braille and keyboard components, and joins them
''' through events: each component raises an outgoing buffer that is sent on oConnection tagged with
''' that component's command type, and incoming commands are routed back by type. Connect only
''' creates the connection. Its OnConnected event arms scan-code forwarding and starts outputs, and
''' remote mode is entered only once oControl reports authentication.
''' </summary>
Public Class clsRemoteSR
    ''' <summary>
    ''' Read at every Connect and ManageOutputs call, so options replaced through RSRAllOptions take
    ''' effect on the next call rather than on a live connection.
    ''' </summary>
    Private RSROptions As New clsRSROptions

    ''' <summary>
    ''' Nothing before Connect and after Disconnect; every send handler below checks for Nothing and
    ''' silently drops the buffer in that case.
    ''' </summary>
    Private WithEvents oConnection As clsConnection

    Public WithEvents oKeyboard As Keyboard

    Public WithEvents oControl As clsControl

    Public WithEvents oRemoteSpeaker As clsRemoteSpeaker

    Public WithEvents oRemoteBraille As clsRemoteBraille

    Public WithEvents oRemoteKeyboard As clsRemoteKeyboard

    ''' <summary>
    ''' Stays False unless SetRemoteMode(True) runs while oControl.IsAuthenticated is True; while it
    ''' is True local key presses are eaten and scan codes go to the remote keyboard.
    ''' </summary>
    Public RemoteMode As Boolean = False
    ''' <summary>
    ''' Set by Disconnect so that oConnection_OnConnectionLost does not run Disconnect a second time
    ''' after a deliberate disconnect; cleared again by Connect.
    ''' </summary>
    Dim DisconnectCalled As Boolean = False
    Public oRSRMessages As clsRSRMessages
    Public Event OnConnectionSuccedeed()
    Public Event OnConnectionFailed()

    Sub New(ByVal oMessages As clsRSRMessages)
        oKeyboard = New Keyboard
        oControl = New clsControl
        oRemoteSpeaker = New clsRemoteSpeaker
        oRemoteBraille = New clsRemoteBraille("EVVELIO")
        oRemoteKeyboard = New clsRemoteKeyboard
        oRSRMessages = oMessages
    End Sub

    Public Sub SetBrailleText(ByVal strText As String)
        ' Returns silently when either the wrapper or its braille object is missing, so callers
        ' need no check of their own.
        If oRemoteBraille Is Nothing OrElse oRemoteBraille.BrailleObject Is Nothing Then Return
        oRemoteBraille.br.SetText(strText, -1, ProntoLib.Braille.enBrailleAttribute.NOATTRIB, 0, True, True)
    End Sub

    Public Sub SpeakText(ByVal strText As String)
        If oRemoteSpeaker Is Nothing Then Return
        oRemoteSpeaker.SpeakInternal(strText)
    End Sub

    Public Function Check_IsConnected() As Boolean
        If oConnection Is Nothing Then Return False
        If oConnection.IsConnected Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Aligns the speech and braille outputs with ControlType. Braille is started only from IDLE,
    ''' so a paused display is not restarted. Speech Start is called unconditionally, which always
    ''' resets it to RUNNING and re-sends a parameter request. The output not chosen is stopped: the
    ''' speaker's Stopp is a no-op when already idle, and braille is stopped only when not idle. A
    ''' ControlType outside the three cases changes nothing.
    ''' </summary>
    Public Sub ManageOutputs()
        Select Case RSROptions.GeneralOptions.ControlType
            Case eControlType.BRAILLE
                If oRemoteBraille IsNot Nothing Then
                    If oRemoteBraille.stat = clsRemoteBraille.REMOTE_BRAILLE_STATUS.IDLE Then
                        oRemoteBraille.Start()
                    End If
                End If
                If oRemoteSpeaker IsNot Nothing Then
                    oRemoteSpeaker.Stopp()
                End If

            Case eControlType.SPEECH
                If oRemoteSpeaker IsNot Nothing Then
                    oRemoteSpeaker.Start()
                End If
                If oRemoteBraille IsNot Nothing Then
                    If oRemoteBraille.stat <> clsRemoteBraille.REMOTE_BRAILLE_STATUS.IDLE Then
                        oRemoteBraille.Stopp()
                    End If
                End If

            Case eControlType.BRAILLEANDSPEECH
                If oRemoteBraille IsNot Nothing Then
                    If oRemoteBraille.stat = clsRemoteBraille.REMOTE_BRAILLE_STATUS.IDLE Then
                        oRemoteBraille.Start()
                    End If
                End If
                If oRemoteSpeaker IsNot Nothing Then
                    oRemoteSpeaker.Start()
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Any existing connection is disposed first, so repeated calls replace the connection instead
    ''' of keeping two. The concrete connection class comes from ConnectionType with its matching
    ''' options section; an unmatched type leaves oConnection Nothing. Connect reports nothing
    ''' itself: success and failure reach the oConnection event handlers below.
    ''' </summary>
    Public Sub Connect()
        DisconnectCalled = False
        If oConnection IsNot Nothing Then
            oConnection.Dispose()
            oConnection = Nothing
        End If
        If oConnection Is Nothing Then
            Select Case RSROptions.GeneralOptions.ConnectionType
                Case eConnectionType.ACTIVESYNC
                    oConnection = New clsConnectionActiveSync(RSROptions.ActiveSyncOptions.IPAddress, RSROptions.ActiveSyncOptions.Port)

                Case eConnectionType.BLUETOOTH
                    oConnection = New clsConnectionBluetooth(RSROptions.BluetoothPortOptions.PortNumber, RSROptions.BluetoothPortOptions.BaudRate)

                Case eConnectionType.SERIAL
                    oConnection = New clsConnectionSerial(RSROptions.SerialPortOptions.PortNumber, RSROptions.SerialPortOptions.BaudRate)

                Case eConnectionType.TCPIP
                    oConnection = New clsConnectionTCP(RSROptions.TCPIPOptions.IPAddress, RSROptions.TCPIPOptions.Port)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Leaves remote mode first, which restores the notetaker's own speech settings and pauses both
    ''' outputs, then stops them and only then disposes the connection.
    ''' </summary>
    Public Sub Disconnect()
        DisconnectCalled = True
        SetRemoteMode(False)
        If oRemoteBraille IsNot Nothing Then oRemoteBraille.Stopp()
        If oRemoteSpeaker IsNot Nothing Then oRemoteSpeaker.Stopp()
        If oConnection IsNot Nothing Then
            oConnection.Dispose()
            oConnection = Nothing
        End If
    End Sub

    Private Sub oConnection_OnCommandReceived(ByVal CommandID As eCommandType, ByRef DataBuff() As Byte) Handles oConnection.OnCommandReceived
        DistributeReceivedCommand(CommandID, DataBuff)
    End Sub

    ''' <summary>
    ''' Every handler receives PureBuff, the buffer after RemoveDoubleEscapeChar, not the raw one.
    ''' Command types without a case here are ignored.
    ''' </summary>
    Private Sub DistributeReceivedCommand(ByVal CommandID As eCommandType, ByRef Databuff() As Byte)
        Dim PureBuff() As Byte = RemoveDoubleEscapeChar(Databuff, False)
        Select Case CommandID
            Case eCommandType.CCONTROL
                oControl.CommandReceived(PureBuff)
            Case eCommandType.CSPEECH
                oRemoteSpeaker.SetSpeakerData(PureBuff)
            Case eCommandType.CBRAILLE
                oRemoteBraille.SetBrailleData(PureBuff)

        End Select
    End Sub

    ''' <summary>
    ''' Authentication is cleared for the new session before anything else. Because of that, the
    ''' SetRemoteMode(True) call at the end leaves RemoteMode False unless IsAuthenticated has
    ''' become True again by then; otherwise remote mode is entered later from
    ''' oControl_OnAuthenticationSuccessfull. The scan-code handler is attached here and detached in
    ''' oConnection_OnConnectionLost.
    ''' </summary>
    Public Sub oConnection_OnConnected() Handles oConnection.OnConnected
        oControl.IsAuthenticated = False
        AddHandler OnScanCode, AddressOf pi_OnScanCode
        ScanCodeNotification = True
        ManageOutputs()
        If Check_IsConnected() Then
            SpeakText(oRSRMessages.msg_Connected)
        End If
        SetRemoteMode(True)
        RaiseEvent OnConnectionSuccedeed()
    End Sub

    ''' <summary>
    ''' The same message text is passed as both text and caption of the box; error codes other than
    ''' these two show nothing.
    ''' </summary>
    Public Sub oConnection_OnConnectionError(ByVal ErrorCode As eConnectionErrorCodes) Handles oConnection.OnConnectionError
        Select Case ErrorCode
            Case eConnectionErrorCodes.ERR_INVALID_CONNECTION_DATA
                Show(oRSRMessages.msg_InvalidConnectionData, oRSRMessages.msg_InvalidConnectionData, enButtons.MB_OK, enDefaultBt.DEFBUTTON1, Nothing)
            Case eConnectionErrorCodes.ERR_CANNOT_CONNECT
                Show(oRSRMessages.msg_UnableToConnect, oRSRMessages.msg_UnableToConnect, enButtons.MB_OK, enDefaultBt.DEFBUTTON1, Nothing)
        End Select
    End Sub

    ''' <summary>
    ''' Runs Disconnect only when the loss was not already caused by a Disconnect call, then
    ''' detaches the scan-code handler, announces the loss on the local speaker and drops
    ''' authentication.
    ''' </summary>
    Public Sub oConnection_OnConnectionLost() Handles oConnection.OnConnectionLost
        If DisconnectCalled = False Then Disconnect()
        RemoveHandler OnScanCode, AddressOf pi_OnScanCode
        oRemoteSpeaker.SpeakInternal(oRSRMessages.msg_ConnectionLost)
        RaiseEvent OnConnectionFailed()
        oControl.IsAuthenticated = False
    End Sub

    ''' <summary>
    ''' Turning remote mode on saves the current local speech settings before applying the remote
    ''' ones, so leaving remote mode can put them back; only then are both outputs resumed. Turning
    ''' it off restores the saved values and pauses both outputs.
    ''' </summary>
    Public Sub SetRemoteMode(ByVal IsRemoteMode As Boolean)
        If IsRemoteMode Then
            RemoteMode = oControl.IsAuthenticated
        Else
            RemoteMode = False
        End If
        If RemoteMode = True Then
            oRemoteSpeaker.SaveOriginalSpeechValues()
            oRemoteSpeaker.RestoreRemoteSpeechValues()
            oRemoteSpeaker.Resumee()
            oRemoteBraille.Resumee()
        Else
            oRemoteSpeaker.RestoreOriginalSpeechValues()
            oRemoteSpeaker.Pause()
            oRemoteBraille.Pause()
        End If
    End Sub

    Public Property RSRAllOptions() As clsRSROptions
        Get
            Return RSROptions
        End Get
        Set(ByVal Value As clsRSROptions)
            RSROptions = Value
        End Set
    End Property

    ''' <summary>
    ''' Control, braille, speech and keyboard buffers all leave through the same pattern: dropped if
    ''' there is no connection, otherwise sent tagged with the matching command type.
    ''' </summary>
    Private Sub oControl_OnControlCommandToSend(ByRef CommandBuff() As Byte) Handles oControl.OnControlCommandToSend
        If oConnection Is Nothing Then Return
        oConnection.SendData(eCommandType.CCONTROL, CommandBuff)
    End Sub

    Private Sub oControl_OnAuthenticationFailed() Handles oControl.OnAuthenticationFailed
        ' The failure is spoken before Disconnect runs, because Disconnect leaves remote mode and
        ' pauses speech.
        oRemoteSpeaker.SpeakInternal(oRSRMessages.msg_AuthenticationFailed)
        Disconnect()
    End Sub

    Private Sub oControl_OnAuthenticationSuccessfull() Handles oControl.OnAuthenticationSuccessfull
        oRemoteSpeaker.SpeakInternal(oRSRMessages.msg_AuthenticationSuccessfull)
        SetRemoteMode(True)
    End Sub

    Private Sub oRemoteBraille_OnBrailleCommandToSend(ByRef CommandBuff() As Byte) Handles oRemoteBraille.OnBrailleCommandToSend
        If oConnection Is Nothing Then Return
        oConnection.SendData(eCommandType.CBRAILLE, CommandBuff)
    End Sub

    ''' <summary>
    ''' Pauses before clearing, so no braille data arriving in between redraws the cleared display.
    ''' </summary>
    Private Sub PauseBrailleDisp()
        oRemoteBraille.Pause()
        If oRemoteBraille.BrailleObject IsNot Nothing Then oRemoteBraille.br.ClearDisplay()
    End Sub

    ''' <summary>
    ''' The dots are refreshed before resuming, the mirror order of PauseBrailleDisp.
    ''' </summary>
    Private Sub ResumeBrailleDisp()
        If oRemoteBraille.BrailleObject IsNot Nothing Then oRemoteBraille.br.UpdateDots()
        oRemoteBraille.Resumee()
    End Sub

    Private Sub oRemoteSpeaker_OnSpeechCommandToSend(ByRef CommandBuff() As Byte) Handles oRemoteSpeaker.OnSpeechCommandToSend
        If oConnection Is Nothing Then Return
        oConnection.SendData(eCommandType.CSPEECH, CommandBuff)
    End Sub

    ''' <summary>
    ''' Scan codes reach the remote keyboard only while connected and in remote mode; in every other
    ''' case they are dropped.
    ''' </summary>
    Private Sub pi_OnScanCode(ByVal ScanCode As Byte, ByVal Timestamp As Long)
        If Check_IsConnected() Then
            If RemoteMode = True Then
                oRemoteKeyboard.HandlePS2ScanCode(ScanCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same condition as pi_OnScanCode, so a key is eaten locally exactly when its scan
    ''' code is being forwarded.
    ''' </summary>
    Private Sub oKeyboard_On_PS2Key_Preprocess(ByVal VirtualKey As Integer, ByVal KeyType As Integer, ByVal Character As Char, ByRef EatKey As Boolean) Handles oKeyboard.On_PS2Key_Preprocess
        If Check_IsConnected() AndAlso RemoteMode = True Then
            EatKey = True
        Else
            EatKey = False
        End If
    End Sub

    Private Sub oRemoteKeyboard_OnKeyboardCommandToSend(ByRef CommandBuff() As Byte) Handles oRemoteKeyboard.OnKeyboardCommandToSend
        If oConnection Is Nothing Then Return
        oConnection.SendData(eCommandType.CKEYBOARDKEYS, CommandBuff)
    End Sub

End Class

''' <summary>
''' Holds every user-facing text as a public field, so callers can replace any of them before
''' passing the object to clsRemoteSR. The msg_ fields feed speech and message boxes; the
''' list_entry_ fields feed the options form.
''' </summary>
Public Class clsRSRMessages

 Public msg_StartMessage As String = "Evvelio Pronto remote"
 Public msg_AuthenticationSuccessfull As String = "Authentication successfull"
 Public msg_AuthenticationFailed As String = "Error: Authentication failed!"
    Public msg_ConnectionLost As String = "Connection to the PC was lost. Please reconnect."
    Public msg_Connected As String = "Connected"
 Public msg_UnableToConnect As String = "Error: Unable to connect."
 Public msg_InvalidConnectionData As String = "Error: Invalid connection data." 

 'Options Form
 Public list_entry_Braille As String = "Braille"
 Public list_entry_Speech As String = "Speech"
 Public list_entry_BrailleAndSpeech As String = "Braille and Speech"
 Public list_entry_ActiveSync As String = "ActiveSync"
 Public list_entry_Bluetooth As String = "Bluetooth"
 Public list_entry_Serial As String = "Serial"
 Public list_entry_TCPIP As String = "TCP/IP"

End Class
