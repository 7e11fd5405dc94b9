' Declares the native Bluetooth event structures and enums, plus two classes for serial-port
' (RFCOMM) sockets. RfcommChannel opens a non-blocking socket to a BluetoothEndPoint. Its socket
' and timer callbacks run off the window thread and only post private messages, so WndProc raises
' OnDeviceConnected, OnData and OnConnectionLost on the thread that owns the window. Once
' connected, a timer sends a one-byte ping every two seconds, and any send or receive failure is
' reported as a lost connection. BluetoothEndPoint packs the device address, service GUID and
' channel into a 40-byte socket address, and Create reads the same layout back.
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.WindowsCE.Forms

Partial Public Class BluetoothEx

	''' <summary>
	''' Flag values, so classes can be combined; for example CONNECTIONS Or PAIRING is &amp;H3.
	''' </summary>
	<Flags()> _
	Private Enum BTE_CLASSES As Integer
		BTE_CLASS_CONNECTIONS = &H1
		BTE_CLASS_PAIRING = &H2
		BTE_CLASS_DEVICE = &H4
		BTE_CLASS_STACK = &H8
		BTE_CLASS_AVDTP = &H10
		BTE_CLASS_PAN = &H20
	End Enum

	Public Enum BT_LINK_TYPE As Byte
		SCO = &H0
		ACL = &H1
	End Enum

	Public Enum BT_MODE As Byte
		BTM_ACTIVE = &H0
		BTM_HOLD = &H1
		BTM_SNIFF = &H2
		BTM_PARK = &H3
		BTM_UNKNOWN = &HFF
		''' <summary>
		''' The short names alias the BTM_ values, so ACTIVE and BTM_ACTIVE compare equal.
		''' </summary>
		ACTIVE = BTM_ACTIVE
		HOLD = BTM_HOLD
		SNIFF = BTM_SNIFF
		PARK = BTM_PARK
		UNKNOWN = BTM_UNKNOWN
	End Enum

	Structure BT_DISCONNECT_EVENT
		Dim dwSize As Integer
		Dim hConnection As Short
		Dim ucReason As Byte
		''' <summary>
		''' The private Dummy fields are never read; they only reserve space in the layout.
		''' </summary>
		Private Dummy1 As Byte
	End Structure
	Structure BT_CONNECT_EVENT
		Dim dwSize As Integer
		Dim hConnection As Short
		Dim bta As BT_ADDR
		Dim ucLinkType As BT_LINK_TYPE
		Dim ucEncryptMode As Byte
		Private Dummy1 As Long
	End Structure
	Structure BT_LINK_KEY_EVENT
		Dim dwSize As Integer
		Private Dummy1 As Integer
		Dim bta As BT_ADDR
		Dim link_key As BT_LINK_KEY
		Dim key_type As Byte
		Private Dummy2 As Byte
		Private Dummy3 As Short
		Private Dummy4 As Integer
	End Structure
	Structure BT_AVDTP_STATE_CHANGE
		Dim dwSize As Integer
		Private Dummy1 As Integer
		Dim bta As BT_ADDR
		Dim dwState As AVDTP_STATE
		Private Dummy As Integer
	End Structure

	''' <summary>
	''' The hundreds digit groups events in the same order as the BTE_CLASSES flags: 100s
	''' connections, 200s pairing, 300s device, 400s stack, 500s AVDTP and 600s PAN.
	''' </summary>
	Enum BT_EVENT_ID
		BTE_CONNECTION = 100
		BTE_DISCONNECTION = 101
		BTE_ROLE_SWITCH = 102
		BTE_MODE_CHANGE = 103
		' Connection related notifications
		BTE_PAGE_TIMEOUT = 104
		' Pairing related notifications
		BTE_KEY_NOTIFY = 200
		BTE_KEY_REVOKED = 201
		BTE_LOCAL_NAME = 300
		BTE_COD = 301
		' Stack related notifications
		BTE_STACK_UP = 400
		BTE_STACK_DOWN = 401
		BTE_AVDTP_STATE = 500
		BTE_PAN_CONNECTIONS = 600
	End Enum

	''' <summary>
	''' Holds the raw event payload as eight Longs, 64 bytes in all.
	''' </summary>
	Public Structure BTEVENT_DATA
		Dim baEventData_0 As Long
		Dim baEventData_1 As Long
		Dim baEventData_2 As Long
		Dim baEventData_3 As Long
		Dim baEventData_4 As Long
		Dim baEventData_5 As Long
		Dim baEventData_6 As Long
		Dim baEventData_7 As Long
	End Structure

	Structure BTEVENT
		Dim dwEventId As BT_EVENT_ID
		Dim dwReserved As Integer
		Dim EventData As BTEVENT_DATA
	End Structure

	''' <summary>
	''' Implicit numbering gives DISCONNECTED 0, SUSPENDED 1 and STREAMING 2; the short names are
	''' aliases.
	''' </summary>
	Enum AVDTP_STATE
		BT_AVDTP_STATE_DISCONNECTED = 0
		BT_AVDTP_STATE_SUSPENDED
		BT_AVDTP_STATE_STREAMING
		DISCONNECTED = BT_AVDTP_STATE_DISCONNECTED
		SUSPENDED = BT_AVDTP_STATE_SUSPENDED
		STREAMING = BT_AVDTP_STATE_STREAMING
	End Enum

	Private Enum BTENUM_DEVICE_CLASS
		BTENUM_DEVICE_MODEM = 0
		BTENUM_DEVICE_PRINTER
		BTENUM_DEVICE_LAP
		BTENUM_DEVICE_OBEX_FTP
		BTENUM_DEVICE_OBEX_OPP
		BTENUM_DEVICE_HEADSET
		BTENUM_DEVICE_ASYNC 'Raw serial data stream with no framing
		BTENUM_DEVICE_HID
		BTENUM_DEVICE_PAN
		BTENUM_DEVICE_HANDSFREE 'Hands-free Profile
		''' <summary>
		''' Implicit numbering puts HID at 7, so this alias also equals 7.
		''' </summary>
		STR_DC_PERIPHERAL = BTENUM_DEVICE_HID
	End Enum


	Friend Structure BTHINQUIRYRESULT
		Dim ba As BT_ADDR
		Dim cod As Integer
		Dim clock_offset As Short
		Dim page_scan_mode As Byte
		Dim page_scan_period_mode As Byte
		Dim page_scan_repetition_mode As Byte
		Dim dummy1 As Byte
		Dim dummy2 As Short
		Dim dummy3 As Integer
	End Structure


#Region "RFCOMM Channel"

	''' <summary>
	''' Class used to wrap and simplify communication using Bluetooth Serial Port profile.
	''' </summary>
	Public Class RfcommChannel
		Inherits MessageWindow

		Dim ep As System.Net.EndPoint
		Dim sock As Sockets.Socket

		''' <summary>
		''' This buffer holds 256 bytes, the count passed to every BeginReceive. DataReceived fills
		''' it, and the next receive starts only after WndProc has copied the bytes out, so data is
		''' not overwritten before it is read.
		''' </summary>
		Dim in_buff(255) As Byte

		Dim tmConPing As System.Threading.Timer

		''' <summary>
		''' Private message numbers at &amp;H8000 and above, the range set aside for application
		''' messages.
		''' </summary>
		Const UM_DEVICE_CONNECTED As Integer = &H8001
		Const UM_CONNECTION_LOST As Integer = &H8002
		Const UM_DATA_AVAIL As Integer = &H8010

		Public Event OnDeviceConnected()
		Public Event OnConnectionLost()
		Public Event OnData(ByVal Data() As Byte)

		''' <summary>
		''' Callbacks from socket and timer threads only post these messages, so every event here is
		''' raised on the window's own thread.
		''' </summary>
		Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)

			Select Case m.Msg
				' A due time of 0 sends the first ping at once, then one every 2000 ms.
				Case UM_DEVICE_CONNECTED

					'start connection ping
					tmConPing.Change(0, 2000)

					'fire an event
					RaiseEvent OnDeviceConnected()

				Case UM_CONNECTION_LOST

					'stop connection ping
					tmConPing.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

					'fire an event
					RaiseEvent OnConnectionLost()

				Case UM_DATA_AVAIL
					' DataReceived puts the byte count in WParam; with 10, buff is sized 0 to 9
					' and the first 10 bytes of in_buff are copied.
					Dim length As Integer = m.WParam.ToInt32
					If length > 0 Then

						Dim buff(length - 1) As Byte
						Array.Copy(in_buff, 0, buff, 0, length)

						'fire an event
						RaiseEvent OnData(buff)
					End If

					'start receiving more async data
					Try
						' The next receive starts only here, after the copy; if starting it fails,
						' the failure is ignored.
						sock.BeginReceive(in_buff, 0, 256, SocketFlags.None, AddressOf DataReceived, Me)
					Catch ex As Exception
					End Try

			End Select
		End Sub

		''' <summary>
		''' Each tick sends a single zero byte; if the send fails, SendBytes reports the link as
		''' lost.
		''' </summary>
		Private Sub tmConPing_Tick(ByVal state As Object)
			SendBytes(New Byte() {0})
		End Sub

		Public Sub New(ByVal Device As BluetoothDevice, ByVal Service As ServiceTypes)
			ep = New BluetoothEndPoint(Device, Service)
			' A due time of Infinite creates the timer stopped; it starts only when the connected
			' message arrives.
			tmConPing = New System.Threading.Timer(AddressOf tmConPing_Tick, Nothing, System.Threading.Timeout.Infinite, 2000)
		End Sub

		Public Sub Open()
			'protocol 3 is RFCOMM
			sock = New Sockets.Socket(ep.AddressFamily, SocketType.Stream, ProtocolType.Ggp)
			sock.Blocking = False
			' The endpoint's AddressFamily is 32, and the connect completes later in
			' SocketConnected.
			sock.BeginConnect(ep, AddressOf SocketConnected, Me)
		End Sub

		Private Sub SocketConnected(ByVal result As System.IAsyncResult)
			Try
				' EndConnect throws if the connection failed, which sends control to the retry
				' below.
				sock.EndConnect(result)
				sock.BeginReceive(in_buff, 0, 256, SocketFlags.None, AddressOf DataReceived, Me)
				'notify the GUI thread
				Dim msg As New Message
				msg.HWnd = Me.Hwnd
				msg.Msg = UM_DEVICE_CONNECTED
				MessageWindow.PostMessage(msg)
			Catch ex As Exception
				'connection failed, attempt to reconnect after a second
				System.Threading.Thread.Sleep(1000)
				' Each retry re-enters this method through its callback, so retries repeat every
				' second until a connect succeeds or BeginConnect itself throws.
				Try
					sock.BeginConnect(ep, AddressOf SocketConnected, Me)
				Catch
				End Try
			End Try
		End Sub

		Public Sub SendBytes(ByVal Data() As Byte)
			Try
				' When not connected, the data is dropped without any notice.
				If (sock.Connected) Then
					sock.BeginSend(Data, 0, Data.Length, SocketFlags.None, AddressOf DataSent, Me)
				End If
			Catch ex As Exception
				'notify the GUI thread
				Dim msg As New Message
				msg.HWnd = Me.Hwnd
				msg.Msg = UM_CONNECTION_LOST
				MessageWindow.PostMessage(msg)
			End Try
		End Sub

		Private Sub DataSent(ByVal result As System.IAsyncResult)
			Try
				' EndSend throws when the send failed, and that is treated as a lost link.
				sock.EndSend(result)
			Catch ex As Exception
				'notify the GUI thread
				Dim msg As New Message
				msg.HWnd = Me.Hwnd
				msg.Msg = UM_CONNECTION_LOST
				MessageWindow.PostMessage(msg)
			End Try
		End Sub

		Private Sub DataReceived(ByVal result As System.IAsyncResult)
			Try
				Dim len As Integer = sock.EndReceive(result)

				'notify the GUI thread
				Dim msg As New Message
				msg.HWnd = Me.Hwnd
				' A count of zero means the peer closed the connection.
				msg.Msg = If(len > 0, UM_DATA_AVAIL, UM_CONNECTION_LOST)
				' For a lost connection the count is 0, and WndProc does not read it.
				msg.WParam = New System.IntPtr(len)
				MessageWindow.PostMessage(msg)

			Catch ex As ObjectDisposedException
				' Close ended the pending receive; no link was lost.
			Catch ex As Exception
				'the link dropped: notify the GUI thread
				Dim msg As New Message
				msg.HWnd = Me.Hwnd
				msg.Msg = UM_CONNECTION_LOST
				MessageWindow.PostMessage(msg)
			End Try
		End Sub

		Public Sub Close()
			Try
				' The ping is stopped first, so the timer does not send on the closed socket; if
				' Open was never called, sock is Nothing and the exception is caught.
				tmConPing.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
				sock.Close()
			Catch ex As Exception
			End Try
			' Yields the rest of the time slice to other threads.
			System.Threading.Thread.Sleep(0)
		End Sub

		Public Overloads Sub Dispose()
			Try
				' The timer is disposed before the window; any exception is swallowed.
				tmConPing.Dispose()
				MyBase.Dispose()
			Catch ex As Exception
			End Try
		End Sub

	End Class

#End Region


#Region "BLuetooth End Point"
	''' <summary>
	''' An Endpoint class for Bluetooth, used in a socket constructor.
	''' </summary>
	Public Class BluetoothEndPoint
		Inherits EndPoint

		Private iPort As Integer
		Private iServiceGuid As Guid
		''' <summary>
		''' Serialize copies indexes 0 to 7, so the address must hold at least eight bytes.
		''' </summary>
		Private deviceAddress() As Byte

		''' <summary>
		''' Socket address layout: byte 0 is the family, bytes 8 to 15 the address, 16 to 31 the
		''' service GUID and 32 to 35 the channel, 40 bytes in all.
		''' </summary>
		Private Const guidOffset As Integer = 16
		Private Const addressOffset As Integer = 8
		Private Const channelOffset As Integer = 32
		Private Const saLength As Integer = 40

		Public Sub New()
			' ReDim with upper bound 7 gives eight zero bytes.
			ReDim deviceAddress(7)
			iServiceGuid = Guid.Empty
			iPort = 0
		End Sub

		Public Sub New(ByVal device As BluetoothDevice, ByVal service As Guid)
			deviceAddress = device.Address.ToBytes()
			iServiceGuid = service
			' Port 0 is written when no channel is given.
			iPort = 0
		End Sub

		Public Sub New(ByVal device As BluetoothDevice, ByVal service As ServiceTypes)
			Me.New(device, ServiceGuid(service))
		End Sub

		Public Sub New(ByVal deviceAddress() As Byte, ByVal service As Guid)
			' Cloning means later changes to the caller's array do not alter this endpoint.
			Me.deviceAddress = CType(deviceAddress.Clone(), Byte())
			iServiceGuid = service
			iPort = 0
		End Sub

		Public Sub New(ByVal deviceAddress() As Byte, ByVal service As Guid, ByVal port As Integer)
			Me.deviceAddress = CType(deviceAddress.Clone(), Byte())
			iServiceGuid = service
			iPort = port
		End Sub

		''' <summary>
		''' Reverses Serialize by reading the same offsets back; the channel is decoded with
		''' BitConverter, so a port of 5 written as 05 00 00 00 on a little-endian system reads back
		''' as 5.
		''' </summary>
		Public Overrides Function Create(ByVal socketAddress As System.Net.SocketAddress) As EndPoint
			Dim j As Integer
			Dim rfAddr(7) As Byte
			For j = 0 To 7
				rfAddr(j) = socketAddress.Item(addressOffset + j)
			Next
			Dim guidAddr(15) As Byte
			For j = 0 To 15
				guidAddr(j) = socketAddress.Item(guidOffset + j)
			Next
			Dim deviceaddr As Byte() = rfAddr
			Dim serviceGuid As Guid = New Guid(guidAddr)
			Dim portaddr(3) As Byte
			For j = 0 To 3
				portaddr(j) = socketAddress.Item(channelOffset + j)
			Next
			Dim portNumber As Integer = BitConverter.ToInt32(portaddr, 0)
			Return New BluetoothEndPoint(deviceaddr, serviceGuid, portNumber)
		End Function

		Public Overrides Function Serialize() As System.Net.SocketAddress
			Dim sa As SocketAddress = New SocketAddress(System.Net.Sockets.AddressFamily.Unspecified, saLength)
			' The SocketAddress is created as Unspecified, and byte 0 is then set to 32, the same
			' family AddressFamily returns.
			sa.Item(0) = 32
			Dim j As Integer
			For j = 0 To 7
				sa.Item(addressOffset + j) = Me.deviceAddress(j)
			Next
			Dim guidBytes() As Byte = iServiceGuid.ToByteArray()
			' ToByteArray gives 16 bytes, filling offsets 16 to 31 up to the channel.
			For j = 0 To guidBytes.Length - 1
				sa.Item(guidOffset + j) = guidBytes(j)
			Next
			' The channel in the same byte order that Create reads it.
			Dim portBytes() As Byte = BitConverter.GetBytes(iPort)
			For j = 0 To 3
				sa.Item(channelOffset + j) = portBytes(j)
			Next
			Return sa
		End Function

		Public Overrides ReadOnly Property AddressFamily() As System.Net.Sockets.AddressFamily
			Get
				Return CType(32, System.Net.Sockets.AddressFamily)
			End Get
		End Property

		Public ReadOnly Property Port() As Integer
			Get
				Return iPort
			End Get
		End Property

	End Class
#End Region


End Class
