' Wraps a POSIX serial device, reached through libc, for a COM-style port number. Open maps the
' port to a device path and puts raw mode, speed, data bits, stop bits and parity into the termios
' block. It then starts a background thread that polls the descriptor and appends incoming bytes
' to a shared buffer. The caller drains that buffer with ReceiveBytes or ReceiveText, usually when
' OnCommEvent arrives; the thread posts that event at most once until a handler runs. Close stops
' and joins the thread before the descriptor is released, and sending writes straight to the
' descriptor.
Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' A serial port of the device, opened by prefix and number ("COM1", "BSP2"). The setting
''' PRONTO_&lt;prefix&gt;&lt;n&gt; (environment, e.g. PRONTO_COM1=/dev/pts/4) names the device of this
''' machine that stands for the port; without it COMn is /dev/ttyS(n-1). OnCommEvent and
''' OnPortClosed are raised on the thread that opened the port when it runs a message loop.
''' </summary>
Public Class SerialPort
    ''' <summary>
    ''' Of these values, the receive thread raises only EV_RXCHAR.
    ''' </summary>
    Public Enum CommEvents As Integer
        EV_RXCHAR = &H1
        EV_RXFLAG = &H2
        EV_TXEMPTY = &H4
        EV_CTS = &H8
        EV_DSR = &H10
        EV_RLSD = &H20
        EV_BREAK = &H40
        EV_ERR = &H80
        EV_RING = &H100
    End Enum

    Public Enum BaudRates As Integer
        CBR_110 = 110
        CBR_300 = 300
        CBR_600 = 600
        CBR_1200 = 1200
        CBR_2400 = 2400
        CBR_4800 = 4800
        CBR_9600 = 9600
        CBR_14400 = 14400
        CBR_19200 = 19200
        CBR_38400 = 38400
        CBR_56000 = 56000
        CBR_57600 = 57600
        CBR_115200 = 115200
        CBR_128000 = 128000
        CBR_256000 = 256000
    End Enum

    ''' <summary>
    ''' Open maps ONESTOPBIT to one stop bit and both other values to two, since termios has no
    ''' setting for one and a half.
    ''' </summary>
    Public Enum StopBits As Integer
        ONESTOPBIT = 0
        ONE5STOPBIT = 1
        TWOSTOPBIT = 2
    End Enum

    ''' <summary>
    ''' Open builds mark and space parity from PARENB and CMSPAR, with PARODD choosing mark.
    ''' </summary>
    Public Enum Parities As Integer
        NOPARITY = 0
        ODDPARITY = 1
        EVENPARITY = 2
        MARKPARITY = 3
        SPACEPARITY = 4
    End Enum

    Public Event OnCommEvent(ByVal CommEvent As CommEvents)
    Public Event OnPortClosed()

    ''' <summary>
    ''' Holds the open descriptor, or -1 while closed; Open, Close, Handle, SendBytes and the line
    ''' properties all test it.
    ''' </summary>
    Private fd As Integer = -1
    Private RxThread As Thread
    ''' <summary>
    ''' Holds bytes the receive thread has read that ReceiveBytes has not yet taken; every access
    ''' holds its lock, as the two run on different threads.
    ''' </summary>
    Private RxData As New List(Of Byte)
    ''' <summary>
    ''' Captured in Open from the opening thread; when it is Nothing, events run on the receive
    ''' thread itself.
    ''' </summary>
    Private Context As SynchronizationContext
    ''' <summary>
    ''' Set by Close to end the receive loop, and to keep a close made by the program from raising
    ''' OnPortClosed.
    ''' </summary>
    Private Closing As Boolean
    ''' <summary>
    ''' Is 1 while an EV_RXCHAR event is posted and not yet handled, so a burst of reads queues one
    ''' event, not one per read.
    ''' </summary>
    Private EventPending As Integer

    ''' <summary>
    ''' Latin-1 maps each byte from 0 to 255 to the character with the same code, so ReceiveText
    ''' keeps every byte as one character.
    ''' </summary>
    Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)

#Region "libc"
    ''' <summary>
    ''' Mirrors the libc pollfd record passed to poll.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure PollFd
        Public fd As Integer
        Public events As Short
        Public revents As Short
    End Structure
    Private Declare Function open Lib "libc" (ByVal path As String, ByVal flags As Integer) As Integer
    Private Declare Function close Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buf As Byte(), ByVal count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buf As Byte(), ByVal count As IntPtr) As IntPtr
    Private Declare Function poll Lib "libc" (ByRef fds As PollFd, ByVal nfds As UInteger, ByVal timeout As Integer) As Integer
    Private Declare Function tcgetattr Lib "libc" (ByVal fd As Integer, ByVal termios As Byte()) As Integer
    Private Declare Function tcsetattr Lib "libc" (ByVal fd As Integer, ByVal action As Integer, ByVal termios As Byte()) As Integer
    Private Declare Sub cfmakeraw Lib "libc" (ByVal termios As Byte())
    Private Declare Function cfsetspeed Lib "libc" (ByVal termios As Byte(), ByVal speed As UInteger) As Integer
    Private Declare Function ioctl Lib "libc" (ByVal fd As Integer, ByVal request As UInteger, ByRef arg As Integer) As Integer
    Private Const O_RDWR As Integer = 2, O_NOCTTY As Integer = &H100
    Private Const POLLIN As Short = 1
    Private Const TIOCMGET As UInteger = &H5415, TIOCMBIS As UInteger = &H5416, TIOCMBIC As UInteger = &H5417
    Private Const TIOCM_DTR As Integer = 2, TIOCM_RTS As Integer = 4, TIOCM_CD As Integer = &H40
    Private Const CSIZE As Integer = &H30, CSTOPB As Integer = &H40, CREAD As Integer = &H80, PARENB As Integer = &H100
    Private Const PARODD As Integer = &H200, CLOCAL As Integer = &H800, CMSPAR As Integer = &H40000000
#End Region

    ''' <summary>
    ''' Maps a port to the device path of this machine (see the class summary).
    ''' </summary>
    Public Shared Function DevicePath(ByVal Port As Integer, Optional ByVal Prefix As String = "COM") As String
        ' Example: Port 2 with Prefix "bsp" looks up PRONTO_BSP2; when that is unset or empty the
        ' result is /dev/ttyS1, whatever the prefix.
        Dim p As String = Environment.GetEnvironmentVariable("PRONTO_" & UCase(Prefix) & Port)
        If String.IsNullOrEmpty(p) Then p = "/dev/ttyS" & (Port - 1)
        Return p
    End Function

    Private Shared Function SpeedCode(ByVal Baud As Integer) As UInteger
        ' rates and codes pair by index; codes holds the termios speed values that cfsetspeed
        ' takes for those rates.
        Dim rates() As Integer = {110, 300, 600, 1200, 2400, 4800, 9600, 19200, 38400, 57600, 115200, 230400}
        Dim codes() As UInteger = {3, 7, 8, 9, 11, 12, 13, 14, 15, &H1001, &H1002, &H1003}
        ' A rate between two standard ones takes the next higher.
        For i As Integer = 0 To rates.Length - 1
            ' Example: 14400 is not in the list, so it passes 9600 and returns the code for 19200;
            ' 56000 likewise gets the code for 57600.
            If Baud <= rates(i) Then Return codes(i)
        Next
        ' A rate above 230400, such as CBR_256000, falls through and gets the highest code.
        Return codes(codes.Length - 1)
    End Function

    ''' <summary>
    ''' Throws "Cannot open COM port" when the device can't be opened or set up.
    ''' </summary>
    Public Sub Open(ByVal Port As Short, ByVal BaudRate As BaudRates, ByVal DataBits As Byte, ByVal StopBit As StopBits, ByVal Parity As Parities, ByVal FlowControl As Integer, ByVal RxBufferSize As Integer, ByVal TxBufferSize As Integer, Optional ByVal Prefix As String = "COM")
        ' Reopening an open port first closes it, which stops its receive thread.
        If fd >= 0 Then Close()
        ' O_NOCTTY keeps the device from becoming the process's controlling terminal.
        Dim f As Integer = open(DevicePath(Port, Prefix), O_RDWR Or O_NOCTTY)
        If f < 0 Then Throw New Exception("Cannot open COM port")
        ' Raw bytes large enough for struct termios; only its control-flag word is edited, by
        ' offset.
        Dim t(63) As Byte
        If tcgetattr(f, t) <> 0 Then
            close(f)
            Throw New Exception("Cannot open COM port")
        End If
        ' cfmakeraw turns off echo, line editing and character translation, so bytes pass
        ' unchanged.
        cfmakeraw(t)
        cfsetspeed(t, SpeedCode(BaudRate))
        ' c_cflag is the third 32-bit word of the Linux termios record, at byte 8. The size,
        ' stop-bit and parity bits are cleared first, so each setting below starts from nothing.
        Dim c As Integer = BitConverter.ToInt32(t, 8) And Not (CSIZE Or CSTOPB Or PARENB Or PARODD Or CMSPAR)
        ' CREAD enables reception, and CLOCAL ignores the modem lines when opening. DataBits is
        ' clamped to 5..8 and placed in the CSIZE field: 8 gives 3 * &H10 = &H30 (CS8), 7 gives
        ' &H20, and 0 ends up as 5 bits.
        c = c Or CREAD Or CLOCAL Or (Math.Min(Math.Max(CInt(DataBits), 5), 8) - 5) * &H10
        If StopBit <> StopBits.ONESTOPBIT Then c = c Or CSTOPB
        Select Case Parity
            Case Parities.ODDPARITY : c = c Or PARENB Or PARODD
            Case Parities.EVENPARITY : c = c Or PARENB
            Case Parities.MARKPARITY : c = c Or PARENB Or PARODD Or CMSPAR
            Case Parities.SPACEPARITY : c = c Or PARENB Or CMSPAR
        End Select
        ' Writes the edited flags back to byte 8 before the block is applied.
        BitConverter.GetBytes(c).CopyTo(t, 8)
        ' Action 0 is TCSANOW, so the settings apply at once.
        If tcsetattr(f, 0, t) <> 0 Then
            close(f)
            Throw New Exception("Cannot open COM port")
        End If
        ' fd is stored only after setup succeeds, so a failed Open leaves the port closed.
        fd = f
        Closing = False
        SyncLock RxData
            RxData.Clear()
        End SyncLock
        ' Must be read on the calling thread, since the receive thread has no context of its own.
        Context = SynchronizationContext.Current
        RxThread = New Thread(AddressOf RxProc)
        ' A background thread does not keep the process alive if Close is never called.
        RxThread.IsBackground = True
        RxThread.Start()
    End Sub

    ''' <summary>
    ''' Closing from the program raises no OnPortClosed; only a lost device does.
    ''' </summary>
    Public Sub Close()
        ' Closing a closed port does nothing.
        If fd < 0 Then Exit Sub
        Closing = True
        ' The join waits about one poll timeout (100 ms) plus a read at most. It is skipped on the
        ' receive thread itself, so a handler that closes the port does not wait on its own
        ' thread. The descriptor is closed only after the thread stops, so no read runs on a
        ' released descriptor.
        If RxThread IsNot Nothing AndAlso RxThread IsNot Thread.CurrentThread Then RxThread.Join()
        close(fd)
        fd = -1
    End Sub

    Public ReadOnly Property Handle() As IntPtr
        Get
            ' IntPtr.Zero means closed; otherwise the handle carries the libc file descriptor
            ' number.
            If fd < 0 Then Return IntPtr.Zero
            Return New IntPtr(fd)
        End Get
    End Property

    ''' <summary>
    ''' Runs until Closing is set, or until the device reports an error or end of file.
    ''' </summary>
    Private Sub RxProc()
        Dim buf(4095) As Byte
        Dim p As PollFd
        p.fd = fd
        p.events = POLLIN
        While Not Closing
            p.revents = 0
            ' The 100 ms timeout lets the loop see Closing even when no data arrives; a result of
            ' 0 means the timeout passed.
            Dim r As Integer = poll(p, 1, 100)
            If r = 0 Then Continue While
            ' A poll error skips the read and is treated like a failed read, with n = -1.
            Dim n As Integer = If(r > 0, read(fd, buf, New IntPtr(buf.Length)).ToInt32, -1)
            If n <= 0 Then
                ' errno 4 (EINTR) means a signal interrupted poll, so the loop simply polls again.
                ' Any other failure, or a read of 0 bytes at end of file, counts as the device
                ' being lost.
                If r < 0 AndAlso Marshal.GetLastWin32Error() = 4 Then Continue While
                ' Only a loss seen while not closing raises OnPortClosed.
                If Not Closing Then Raise(Sub() RaiseEvent OnPortClosed())
                Exit While
            End If
            SyncLock RxData
                ' Take copies only the n bytes actually read from the reused buffer.
                RxData.AddRange(buf.Take(n))
            End SyncLock
            ' Exchange sets the flag and returns its old value, so only the first read since the
            ' last handled event posts one.
            If Interlocked.Exchange(EventPending, 1) = 0 Then
                Raise(Sub()
                          ' Cleared before the handler runs, so bytes that arrive while the
                          ' handler is busy post a fresh event rather than being left without one.
                          EventPending = 0
                          RaiseEvent OnCommEvent(CommEvents.EV_RXCHAR)
                      End Sub)
            End If
        End While
    End Sub

    Private Sub Raise(ByVal a As Action)
        If Context IsNot Nothing Then
            ' Post queues the call and returns, so the receive thread never waits for a handler.
            Context.Post(Sub(o) a(), Nothing)
        Else
            a()
        End If
    End Sub

    Public Sub SendBytes(ByVal Data() As Byte)
        If fd < 0 Then Throw New InvalidOperationException("Port not open")
        Dim done As Integer = 0
        While done < Data.Length
            ' write may accept fewer bytes than asked, so each pass resends from the first
            ' unwritten byte. Example: 10 bytes with 6 accepted leads to a second write of the
            ' last 4.
            Dim rest() As Byte = Data.Skip(done).ToArray
            Dim n As Integer = write(fd, rest, New IntPtr(rest.Length)).ToInt32
            ' Any negative result ends sending with an IOException; bytes already written stay
            ' sent.
            If n < 0 Then Throw New IO.IOException("Write error")
            done += n
        End While
    End Sub

    ''' <summary>
    ''' Returns what has arrived since the last call; an empty array when nothing has.
    ''' </summary>
    Public Function ReceiveBytes() As Byte()
        SyncLock RxData
            ' Copies and clears under one lock, so bytes added by the receive thread are neither
            ' lost nor returned twice.
            Dim b() As Byte = RxData.ToArray
            RxData.Clear()
            Return b
        End SyncLock
    End Function

    Public Sub SendText(ByVal Text As String)
        ' Characters above code 255 cannot be represented in Latin-1 and are sent as '?'.
        SendBytes(Latin1.GetBytes(Text))
    End Sub

    Public Function ReceiveText() As String
        Return Latin1.GetString(ReceiveBytes())
    End Function

    ''' <summary>
    ''' TIOCMBIS sets and TIOCMBIC clears only the given line bit; a call on a closed port is
    ''' ignored.
    ''' </summary>
    Private Sub SetLine(ByVal Bit As Integer, ByVal Value As Boolean)
        ' A pseudo-terminal has no modem lines; the request is then left unanswered.
        If fd >= 0 Then ioctl(fd, If(Value, TIOCMBIS, TIOCMBIC), Bit)
    End Sub

    Public WriteOnly Property RTS() As Boolean
        Set(ByVal value As Boolean)
            SetLine(TIOCM_RTS, value)
        End Set
    End Property

    Public WriteOnly Property DTR() As Boolean
        Set(ByVal value As Boolean)
            SetLine(TIOCM_DTR, value)
        End Set
    End Property

    ''' <summary>
    ''' Carrier detect. A device without modem lines (a pseudo-terminal) counts as connected while
    ''' it is open; a closed port throws.
    ''' </summary>
    Public ReadOnly Property RLSD() As Boolean
        Get
            If fd < 0 Then Throw New InvalidOperationException("Port not open")
            Dim bits As Integer
            ' TIOCMGET reads all modem-line bits at once; TIOCM_CD is the carrier bit tested
            ' below.
            If ioctl(fd, TIOCMGET, bits) <> 0 Then Return True
            Return (bits And TIOCM_CD) <> 0
        End Get
    End Property
End Class
