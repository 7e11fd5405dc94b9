' Links a local Braille display to a remote host over one chosen transport: a Bluetooth serial
' service, a numbered COM port, a TCP connection over the ActiveSync network, or a USB HID device.
' Bytes arriving on any transport go to the inbound protocol object. That object raises
' OnDotsAvailable to put dots on the display and OnPacketAvailable to send replies back out over
' the same transport, chosen again from conn_port. Key, joystick and sensor events from the
' display reach the protocol only while RUNNING. The stat field gates everything: Start works only
' from IDLE, Stopp returns to IDLE, and Pause and Resumee switch between RUNNING and PAUSED.
Imports System.Runtime.InteropServices
Imports OpenNETCF.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms

Public Class RemoteBraille

    ''' <summary>
    ''' Codes passed to OnError; the public methods catch transport exceptions and raise this event
    ''' instead of letting them escape.
    ''' </summary>
    Public Enum ErrorCodes
        ERR_NO_ERROR = 0
        ERR_CANNOT_OPEN = 1
        ERR_CANNOT_CLOSE = 2
        ERR_READ_ERROR = 3
        ERR_WRITE_ERROR = 4
        ERR_BT_NOT_STARTED = 5
    End Enum
    Public Delegate Sub OnErrorEventHandler(ByVal ErorCode As ErrorCodes)
    Public Event OnError As OnErrorEventHandler

    Public Enum REMOTE_BRAILLE_STATUS
        IDLE = 0
        RUNNING = 1
        PAUSED = 2
        ''' <summary>
        ''' Alias with the same value as RUNNING, so Status never reports it as a distinct state.
        ''' </summary>
        Working = RUNNING
    End Enum
    Public Delegate Sub OnStatusChangeEventHandler(ByVal Status As REMOTE_BRAILLE_STATUS)
    Public Event OnStatusChange As OnStatusChangeEventHandler

    Private WithEvents br As Braille
    Private WithEvents ser As SerialPort
    Private WithEvents hid As HIDBrailleDevice
    ''' <summary>
    ''' Set by br_OnDeviceReady and never cleared; until then every outgoing packet from the
    ''' protocol is dropped.
    ''' </summary>
    Public DeviceReady As Boolean = False

    Private tcp As TcpClient
    Private net As NetworkStream
    ''' <summary>
    ''' A VB bound of 40 means 41 bytes; this one buffer is reused by every BeginRead, so OnNetData
    ''' copies each chunk out before queuing the next read.
    ''' </summary>
    Private net_data(40) As Byte
    Private WithEvents prot As BrailleProtocolInbound
    Private Enum NET_STATES
        IDLE = 0
        RUNNING = 1
        STOPPED = 2
    End Enum
    ''' <summary>
    ''' STOPPED before an ActiveSync start and after Stopp, IDLE while disconnected and waiting for
    ''' NetTimer to reconnect, RUNNING while a read chain is active.
    ''' </summary>
    Private net_state As NET_STATES = NET_STATES.STOPPED
    ''' <summary>
    ''' Created only for ActiveSync; as a Windows Forms timer, its Tick runs once a second on the
    ''' thread pumping messages.
    ''' </summary>
    Private WithEvents NetTimer As System.Windows.Forms.Timer

    Private conn_port As String
    Private stat As REMOTE_BRAILLE_STATUS = REMOTE_BRAILLE_STATUS.IDLE
    Private disposed As Boolean = False

    Public ReadOnly Property Status() As REMOTE_BRAILLE_STATUS
        Get
            Return stat
        End Get
    End Property

    Public ReadOnly Property BrailleObject() As Braille
        Get
            Return br
        End Get
    End Property

    Public Sub Start(ByVal Port As String, Optional ByVal Protocol As String = "EVVELIO")
        If stat <> REMOTE_BRAILLE_STATUS.IDLE Then Exit Sub
        ' Stopp and prot_OnPacketAvailable switch on this saved uppercase name, so "serial" and
        ' "SERIAL" behave alike.
        conn_port = UCase(Port)
        Select Case conn_port
            Case "BLUETOOTH"
                If ser Is Nothing Then ser = New SerialPort
                If BluetoothEx.IsBluetoothRunning Then
                    ' The serial service on port 6 is destroyed and recreated before each open; if
                    ' Bluetooth is not running, only ERR_BT_NOT_STARTED is raised and stat stays
                    ' IDLE.
                    BluetoothEx.DestroySerialPortService(6, "COM")
                    BluetoothEx.CreateSerialPortService(6, 11, "Braille Display", "COM")
                    Try
                        ser.Open(6, SerialPort.BaudRates.CBR_19200, 8, SerialPort.StopBits.ONESTOPBIT, SerialPort.Parities.NOPARITY, 0, 512, 1024, "COM")
                        stat = REMOTE_BRAILLE_STATUS.RUNNING
                    Catch ex As Exception
                        RaiseEvent OnError(ErrorCodes.ERR_CANNOT_OPEN)
                    End Try
                    ' Raised whether or not Open succeeded, so it reports IDLE after a failure.
                    RaiseEvent OnStatusChange(stat)
                Else
                    RaiseEvent OnError(ErrorCodes.ERR_BT_NOT_STARTED)
                End If
            Case "SERIAL"
                If ser Is Nothing Then ser = New SerialPort
                Try
                    ser.Open(1, SerialPort.BaudRates.CBR_19200, 8, SerialPort.StopBits.ONESTOPBIT, SerialPort.Parities.NOPARITY, 0, 512, 1024, "COM")
                    stat = REMOTE_BRAILLE_STATUS.RUNNING
                    RaiseEvent OnStatusChange(stat)
                Catch ex As Exception
                    RaiseEvent OnError(ErrorCodes.ERR_CANNOT_OPEN)
                End Try
            ' A failed connect is not reported: ResetNet leaves net_state IDLE and NetTimer
            ' retries each second, while stat still becomes RUNNING.
            Case "ACTIVESYNC"
                USB.ChangeFunction("Serial_Class", False)
                Try
                    tcp = New TcpClient
                    ' NetAddress is read twice, once for the host and once for the port text; a
                    ' value without a colon throws here and lands in ResetNet.
                    tcp.Connect(NetAddress()(0), CInt(NetAddress()(1)))
                    net = tcp.GetStream()
                    net.BeginRead(net_data, 0, net_data.Length, AddressOf OnNetData, Nothing)
                    net_state = NET_STATES.RUNNING
                Catch ex As Exception
                    ResetNet()
                End Try
                NetTimer = New System.Windows.Forms.Timer()
                NetTimer.Interval = 1000
                NetTimer.Enabled = True
                stat = REMOTE_BRAILLE_STATUS.RUNNING
                RaiseEvent OnStatusChange(stat)
            Case "USB"
                ' No exception is caught on this path; once the constructor returns, stat becomes
                ' RUNNING.
                USB.ChangeFunction("HID_Braille_Device", False)
                hid = New HIDBrailleDevice
                stat = REMOTE_BRAILLE_STATUS.RUNNING
                RaiseEvent OnStatusChange(stat)
            Case Else 'Do we have a standard COM port?
                ' Only the one character after COM is read as the number, so COM3 opens port 3;
                ' any other unmatched name opens nothing and leaves stat IDLE.
                If Left(conn_port, 3) = "COM" Then
                    If ser Is Nothing Then ser = New SerialPort
                    Try
                        ser.Open(CShort(Mid(conn_port, 4, 1)), SerialPort.BaudRates.CBR_19200, 8, SerialPort.StopBits.ONESTOPBIT, SerialPort.Parities.NOPARITY, 0, 512, 1024, "COM")
                        stat = REMOTE_BRAILLE_STATUS.RUNNING
                        RaiseEvent OnStatusChange(stat)
                    Catch ex As Exception
                        RaiseEvent OnError(ErrorCodes.ERR_CANNOT_OPEN)
                    End Try
                End If
        End Select
        ' Reached on every call past the IDLE check, whatever the transport outcome; an unknown
        ' protocol name falls back to Evvelio, and both kinds wrap the same Braille object.
        Select Case Protocol
            Case "EVVELIO"
                prot = New BrailleProtocolEvvelioInbound(br)
            Case "HID"
                prot = New BrailleProtocolHIDInbound(br)
            Case Else
                prot = New BrailleProtocolEvvelioInbound(br)
        End Select
        prot.Start()
    End Sub

    ''' <summary>
    ''' Closes whatever Start opened for the saved conn_port; a close failure raises
    ''' ERR_CANNOT_CLOSE, but stat still returns to IDLE, so Start can run again.
    ''' </summary>
    Public Sub Stopp()
        If stat = REMOTE_BRAILLE_STATUS.IDLE Then Exit Sub
        Select Case conn_port
            Case "SERIAL"
                Try
                    ser.Close()
                Catch ex As Exception
                    RaiseEvent OnError(ErrorCodes.ERR_CANNOT_CLOSE)
                End Try
            Case "BLUETOOTH"
                Try
                    ser.Close()
                    BluetoothEx.DestroySerialPortService(6, "COM")
                Catch ex As Exception
                    RaiseEvent OnError(ErrorCodes.ERR_CANNOT_CLOSE)
                End Try
            Case "ACTIVESYNC"
                Try
                    ' The timer stops first so no Tick reconnects while the stream and client
                    ' close; STOPPED is a state NetTimer_Tick ignores.
                    NetTimer.Enabled = False
                    NetTimer.Dispose()
                    If Not net Is Nothing Then net.Close()
                    If Not tcp Is Nothing Then tcp.Close()
                    net_state = NET_STATES.STOPPED
                Catch ex As Exception
                    RaiseEvent OnError(ErrorCodes.ERR_CANNOT_CLOSE)
                End Try
            Case "USB"
                Try
                    hid.Dispose()
                Catch ex As Exception
                    RaiseEvent OnError(ErrorCodes.ERR_CANNOT_CLOSE)
                End Try
            Case Else
                If Left(conn_port, 3) = "COM" Then
                    Try
                        ser.Close()
                    Catch ex As Exception
                        RaiseEvent OnError(ErrorCodes.ERR_CANNOT_CLOSE)
                    End Try
                End If
        End Select
        stat = REMOTE_BRAILLE_STATUS.IDLE
        RaiseEvent OnStatusChange(stat)
    End Sub

    ''' <summary>
    ''' Blanks the display but keeps the link; incoming dots still reach br while paused (with the
    ''' last SetDots argument False), and Resumee calls UpdateDots.
    ''' </summary>
    Public Sub Pause()
        If stat = REMOTE_BRAILLE_STATUS.RUNNING Then
            br.ClearDisplay()
            stat = REMOTE_BRAILLE_STATUS.PAUSED
            RaiseEvent OnStatusChange(stat)
        End If
    End Sub

    Public Sub Resumee()
        If stat = REMOTE_BRAILLE_STATUS.PAUSED Then
            br.UpdateDots()
            stat = REMOTE_BRAILLE_STATUS.RUNNING
            RaiseEvent OnStatusChange(stat)
        End If
    End Sub

    Private Sub prot_OnDotsAvailable(ByVal Dots() As Byte) Handles prot.OnDotsAvailable
        Select Case stat
            Case REMOTE_BRAILLE_STATUS.PAUSED
                br.SetDots(Dots, 0, False)
            Case REMOTE_BRAILLE_STATUS.RUNNING
                br.SetDots(Dots, 0, True)
        End Select
    End Sub

    ''' <summary>
    ''' Forwards only once the device is ready and stat is RUNNING or PAUSED, routing by conn_port
    ''' as Start did.
    ''' </summary>
    Private Sub prot_OnPacketAvailable(ByVal Packet() As Byte) Handles prot.OnPacketAvailable
        If Not DeviceReady Then Exit Sub
        Dim running As Boolean = False
        Select Case stat
            Case REMOTE_BRAILLE_STATUS.RUNNING, REMOTE_BRAILLE_STATUS.PAUSED
                running = True
        End Select
        If running Then

            Select Case conn_port
                Case "SERIAL"
                    Try
                        ser.SendBytes(Packet)
                    Catch ex As Exception
                        RaiseEvent OnError(ErrorCodes.ERR_WRITE_ERROR)
                    End Try
                Case "BLUETOOTH"
                    Try
                        ser.SendBytes(Packet)
                        ' A zero handle after sending makes it reopen port 6 with the same
                        ' settings as Start.
                        If ser.Handle.ToInt32 = 0 Then
                            ser.Open(6, SerialPort.BaudRates.CBR_19200, 8, SerialPort.StopBits.ONESTOPBIT, SerialPort.Parities.NOPARITY, 0, 512, 1024, "COM")
                        End If
                    Catch ex As Exception
                        RaiseEvent OnError(ErrorCodes.ERR_WRITE_ERROR)
                    End Try
                Case "ACTIVESYNC"
                    Try
                        ' When the link is down, the packet is dropped rather than queued; a write
                        ' failure resets the link so NetTimer reconnects.
                        If net_state = NET_STATES.RUNNING Then
                            net.Write(Packet, 0, Packet.Length)
                            Exit Sub
                        End If
                    Catch ex As Exception
                        RaiseEvent OnError(ErrorCodes.ERR_WRITE_ERROR)
                        ResetNet()
                    End Try
                Case "USB"
                    Try
                        hid.SendPacket(Packet)
                    Catch ex As Exception
                        RaiseEvent OnError(ErrorCodes.ERR_WRITE_ERROR)
                    End Try
                Case Else
                    If Left(conn_port, 3) = "COM" Then
                        Try
                            ser.SendBytes(Packet)
                        Catch ex As Exception
                            RaiseEvent OnError(ErrorCodes.ERR_WRITE_ERROR)
                        End Try
                    End If
            End Select
        End If
    End Sub

    Private Sub ser_OnCommEvent(ByVal CommEvent As SerialPort.CommEvents) Handles ser.OnCommEvent
        Dim tmp() As Byte = Nothing

        ' Only receive events are handled; if ReceiveBytes fails, the error is raised and tmp
        ' stays Nothing.
        If (CommEvent And SerialPort.CommEvents.EV_RXCHAR) = SerialPort.CommEvents.EV_RXCHAR Then
            Try
                tmp = ser.ReceiveBytes()
            Catch ex As Exception
                RaiseEvent OnError(ErrorCodes.ERR_READ_ERROR)
            End Try
            If stat = REMOTE_BRAILLE_STATUS.RUNNING Or stat = REMOTE_BRAILLE_STATUS.PAUSED Then
                prot.AddInputStream(tmp)
            End If
        End If
    End Sub

    Private Sub hid_OnPacket(ByVal Data() As Byte) Handles hid.OnPacket
        If stat = REMOTE_BRAILLE_STATUS.RUNNING Or stat = REMOTE_BRAILLE_STATUS.PAUSED Then
            prot.AddInputStream(Data)
        End If
    End Sub

    Private Sub OnNetData(ByVal ar As IAsyncResult)
        ' BeginRead callbacks run on a pool thread and can arrive after Dispose; the flag makes
        ' them do nothing then.
        If Not disposed Then
            Dim bread As Integer

            Try
                bread = net.EndRead(ar)
                If bread > 0 Then
                    If stat = REMOTE_BRAILLE_STATUS.RUNNING Or stat = REMOTE_BRAILLE_STATUS.PAUSED Then
                        ' Copied out because net_data is overwritten by the next BeginRead; bread
                        ' 5 gives tmp(4), which holds five bytes.
                        Dim tmp(bread - 1) As Byte
                        Array.Copy(net_data, 0, tmp, 0, bread)
                        prot.AddInputStream(tmp)
                    End If
                    ' The next read is queued only after data arrived; zero bytes (the PC closed
                    ' the link) ends the read chain, and NetTimer_Tick reconnects.
                    net.BeginRead(net_data, 0, net_data.Length, AddressOf OnNetData, Nothing)
                Else
                    ResetNet()
                End If
            Catch ex As Exception
                ResetNet()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The PC on the ActiveSync link as host and port. The setting PRONTO_ACTIVESYNC ("host:port",
    ''' environment) points it elsewhere, e.g. at this machine.
    ''' </summary>
    Private Shared Function NetAddress() As String()
        Dim s As String = Environment.GetEnvironmentVariable("PRONTO_ACTIVESYNC")
        ' The & concatenation writes the hex literal as decimal digits, so the default splits into
        ' a host and a port string that CInt parses.
        If String.IsNullOrEmpty(s) Then s = "192.168.55.100:" & &HB100
        Return s.Split(":"c)
    End Function

    ''' <summary>
    ''' Closes the stream and client but keeps the references, then sets IDLE, the only state
    ''' NetTimer_Tick acts on.
    ''' </summary>
    Private Sub ResetNet()
        If Not net Is Nothing Then net.Close()
        If Not tcp Is Nothing Then tcp.Close()

        net_state = NET_STATES.IDLE
    End Sub

    Private Sub NetTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles NetTimer.Tick
        Select Case net_state
            Case NET_STATES.IDLE
                Try
                    tcp = New TcpClient
                    tcp.Connect(NetAddress()(0), CInt(NetAddress()(1)))
                    net = tcp.GetStream()
                    ' RUNNING is set before BeginRead, so packets can be written as soon as the
                    ' stream exists.
                    net_state = NET_STATES.RUNNING
                    net.BeginRead(net_data, 0, net_data.Length, AddressOf OnNetData, Nothing)
                Catch ex As Exception
                    ResetNet()
                End Try
        End Select
    End Sub

    ''' <summary>
    ''' Each input handler forwards only while RUNNING, so input during a pause is dropped.
    ''' </summary>
    Private Sub br_OnBrailleKeys(ByVal Keys As Integer, ByVal TimeStamp As Long) Handles br.OnBrailleKeys
        If Not prot Is Nothing And stat = REMOTE_BRAILLE_STATUS.RUNNING Then
            prot.OnBrailleKeys(Keys)
        End If
    End Sub

    ''' <summary>
    ''' Cell count and device ID are ignored; only readiness is recorded.
    ''' </summary>
    Private Sub br_OnDeviceReady(ByVal CellCnt As Integer, ByVal DeviceID As String) Handles br.OnDeviceReady
        DeviceReady = True
    End Sub
    Private Sub br_OnDisplayKeys(ByVal Keys As Integer, ByVal TimeStamp As Long) Handles br.OnDisplayKeys
        If Not prot Is Nothing And stat = REMOTE_BRAILLE_STATUS.RUNNING Then
            prot.OnDisplayKeys(Keys)
        End If
    End Sub

    Private Sub br_OnJoystick(ByVal Direction As Integer, ByVal TimeStamp As Long) Handles br.OnJoystick
        If Not prot Is Nothing And stat = REMOTE_BRAILLE_STATUS.RUNNING Then
            prot.OnJoystick(Direction)
        End If
    End Sub

    Private Sub br_OnKey(ByVal Keys As Integer, ByVal TimeStamp As Long) Handles br.OnKey
        If Not prot Is Nothing And stat = REMOTE_BRAILLE_STATUS.RUNNING Then
            prot.OnKey(Keys)
        End If
    End Sub

    Private Sub br_OnSensor(ByVal Sensor As Short, ByVal TimeStamp As Long) Handles br.OnSensor
        If Not prot Is Nothing And stat = REMOTE_BRAILLE_STATUS.RUNNING Then
            prot.OnSensor(Sensor)
        End If
    End Sub

    Public Sub New()
        MyBase.New()
        br = New Braille
    End Sub

    ''' <summary>
    ''' Adopts a caller's display and clears its dots; the parameterless constructor creates a fresh
    ''' Braille instead.
    ''' </summary>
    Public Sub New(ByVal BrailleObject As Braille)
        br = BrailleObject
        br.ClearDots(True)
    End Sub

    ''' <summary>
    ''' Stopp runs only on the first call; disposed also makes late OnNetData callbacks return
    ''' without touching the stream.
    ''' </summary>
    Public Sub Dispose()
        If Not disposed Then
            Stopp()
            disposed = True
        End If
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overrides Sub Finalize()
        ' An instance that was never disposed still runs Stopp when finalized.
        Dispose()
    End Sub

End Class
