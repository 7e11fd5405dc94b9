Imports System.Threading
Imports ProntoLib

''' <summary>
''' The link to the PC's screen reader. Each kind carries the frames of clsTransportProtocol: SendData
''' frames a command, and the frames read back are raised as OnCommandReceived with their payload as
''' it came (still with doubled ESC chars). The events are raised on the thread that made the
''' connection, never from its constructor.
''' </summary>
Public MustInherit Class clsConnection

    Public Event OnCommandReceived(ByVal CommandID As eCommandType, ByRef DataBuff() As Byte)
    Public Event OnConnected()
    Public Event OnConnectionError(ByVal ErrorCode As eConnectionErrorCodes)
    Public Event OnConnectionLost()

    Protected WithEvents oTransport As New clsTransportProtocol

    Public MustOverride ReadOnly Property IsConnected() As Boolean
    Public MustOverride Sub Dispose()
    Protected MustOverride Sub SendFrame(ByVal Frame() As Byte)

    Public Sub SendData(ByVal cmd As eCommandType, ByRef buff() As Byte)
        If IsConnected Then SendFrame(oTransport.EncodeDataForTransmition(cmd, buff))
    End Sub

    Private Sub oTransport_OnCommandReceived(ByVal cmdID As eCommandType, ByVal cmdData() As Byte) Handles oTransport.OnCommandReceived
        RaiseEvent OnCommandReceived(cmdID, cmdData)
    End Sub

    Protected Sub RaiseConnected()
        RaiseEvent OnConnected()
    End Sub

    Protected Sub RaiseConnectionError(ByVal ErrorCode As eConnectionErrorCodes)
        RaiseEvent OnConnectionError(ErrorCode)
    End Sub

    Protected Sub RaiseConnectionLost()
        RaiseEvent OnConnectionLost()
    End Sub

End Class

''' <summary>
''' The PC is the server and the notetaker connects to it with STCPClient.
''' </summary>
Public Class clsConnectionTCP
    Inherits clsConnection

    Private WithEvents oClient As New STCPClient

    Public Sub New(ByVal ip As String, ByVal port As Integer)
        oClient.Start(ip, port)
    End Sub

    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            Return oClient.GetStatus() = STCPClient.eConnectionStatus.CONNECTED
        End Get
    End Property

    ''' <summary>
    ''' Closing a live connection raises OnConnectionLost.
    ''' </summary>
    Public Overrides Sub Dispose()
        oClient.Stopp()
        oClient.Dispose()
    End Sub

    Protected Overrides Sub SendFrame(ByVal Frame() As Byte)
        oClient.SendData(Frame)
    End Sub

    Private Sub oClient_OnStatusChange(ByVal connectionStatus As STCPClient.eConnectionStatus) Handles oClient.OnStatusChange
        If connectionStatus = STCPClient.eConnectionStatus.CONNECTED Then
            RaiseConnected()
        Else
            RaiseConnectionLost()
        End If
    End Sub

    Private Sub oClient_OnError(ByVal ErorCode As eConnectionErrorCodes) Handles oClient.OnError
        RaiseConnectionError(ErorCode)
    End Sub

    Private Sub oClient_OnDataReceived(ByRef DataBuff() As Byte, ByVal iBuffLen As Integer) Handles oClient.OnDataReceived
        oTransport.ProcessReceivedData(DataBuff)
    End Sub

End Class

''' <summary>
''' ActiveSync gives the PC an address (192.168.55.100 by default) and the link is TCP to it. The
''' machine's setting PRONTO_ACTIVESYNC ("host:port", environment, as for ProntoLib's RemoteBraille)
''' names the PC's host instead, e.g. this machine; the port stays the user's.
''' </summary>
Public Class clsConnectionActiveSync
    Inherits clsConnectionTCP

    Public Sub New(ByVal ip As String, ByVal port As Integer)
        MyBase.New(Host(ip), port)
    End Sub

    Private Shared Function Host(ByVal ip As String) As String
        Dim s As String = Environment.GetEnvironmentVariable("PRONTO_ACTIVESYNC")
        If String.IsNullOrEmpty(s) Then Return ip
        Return s.Split(":"c)(0)
    End Function

End Class

''' <summary>
''' A serial port COMn (8 data bits, one stop bit, no parity). The port is opened once the
''' constructor has returned, so that the owner hears OnConnected or OnConnectionError.
''' </summary>
Public Class clsConnectionSerial
    Inherits clsConnection

    Private WithEvents oPort As SerialPort
    Private iPort As Integer
    Private strBaud As String

    Public Sub New(ByVal port As Integer, ByVal baud As String)
        iPort = port
        strBaud = baud
        SynchronizationContext.Current.Post(AddressOf Open, Nothing)
    End Sub

    Private Sub Open(ByVal state As Object)
        Try
            oPort = New SerialPort
            oPort.Open(CShort(iPort), CType(CInt(strBaud), SerialPort.BaudRates), 8, SerialPort.StopBits.ONESTOPBIT, SerialPort.Parities.NOPARITY, 0, 1024, 1024, "COM")
        Catch ex As InvalidCastException
            oPort = Nothing
            RaiseConnectionError(eConnectionErrorCodes.ERR_INVALID_CONNECTION_DATA)
            Return
        Catch ex As Exception
            oPort = Nothing
            RaiseConnectionError(eConnectionErrorCodes.ERR_CANNOT_CONNECT)
            Return
        End Try
        RaiseConnected()
    End Sub

    Public Overrides ReadOnly Property IsConnected() As Boolean
        Get
            Return oPort IsNot Nothing
        End Get
    End Property

    Public Overrides Sub Dispose()
        If oPort Is Nothing Then Return
        oPort.Close()
        oPort = Nothing
        RaiseConnectionLost()
    End Sub

    Protected Overrides Sub SendFrame(ByVal Frame() As Byte)
        oPort.SendBytes(Frame)
    End Sub

    Private Sub oPort_OnCommEvent(ByVal CommEvent As SerialPort.CommEvents) Handles oPort.OnCommEvent
        If (CommEvent And SerialPort.CommEvents.EV_RXCHAR) <> 0 Then
            oTransport.ProcessReceivedData(oPort.ReceiveBytes())
        End If
    End Sub

    Private Sub oPort_OnPortClosed() Handles oPort.OnPortClosed
        oPort = Nothing
        RaiseConnectionLost()
    End Sub

End Class

''' <summary>
''' The Bluetooth serial port of the PC (COM5 by default), used as a serial port.
''' </summary>
Public Class clsConnectionBluetooth
    Inherits clsConnectionSerial

    Public Sub New(ByVal port As Integer, ByVal baud As String)
        MyBase.New(port, baud)
    End Sub

End Class
