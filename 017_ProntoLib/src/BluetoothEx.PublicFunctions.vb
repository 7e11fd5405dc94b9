Imports System.Threading
Imports OpenNETCF.Win32
Imports OpenNETCF.WindowsCE.Forms
Imports OpenNETCF.WindowsCE
Imports System.Runtime.InteropServices
Imports OpenNETCF.Net.NetworkInformation
Imports OpenNETCF.Net

Partial Public Class BluetoothEx

#Region "Public Functions"
	 ''' <summary>
	 ''' start the bluetooth hardware and management software.
	 ''' </summary>
	Public Overloads Shared Sub Start()
		' The UI thread exists only after an earlier Start. In that case, only re-announce the
		' status when the radio is up; otherwise do nothing.
		If Not (thUI Is Nothing) Then
			If IsBluetoothRunning() Then
				PostMsg(sw.Hwnd, UM_BLUETOOTH_STATUS, New IntPtr(1), New IntPtr(0))
				Exit Sub
			End If
		Else
			' create the authentication request event
			evAuthReq = CreateEvent(0, 0, 0, 0)

			' thUI being non-Nothing marks Start as done, so the event and thread are created only
			' once per process.
			thUI = New Thread(AddressOf UIThread)
			thUI.IsBackground = True
			' The flag is set before the thread starts, so its loop sees True on entry. Stop
			' clears it.
			UIThreadRunning = True

			' start UI monitoring thread
			thUI.Start()
		End If
	End Sub
	 ''' <summary>
	 ''' stop the bluetooth hardware and management software.
	 ''' </summary>
	''' <remarks>
	 ''' If all connections are not already closed, this method will close them before stopping the services.
	 ''' Therefore it is possible that closing a connection a second time will raise an exception in your code,
	 ''' because the connection has already been closed indirectly.
	 ''' </remarks>
	Public Overloads Shared Sub [Stop]()
		' PAN is turned off and the HID device released before connections are closed, so these
		' services do not see their links vanish underneath them.
		If Not (thUI Is Nothing) Then
			ActivatePAN(False)
			HIDDisconnect(curr_hid_device)
			Sleep(100)

			' close all open connections in case user or app hasn't already
			CloseAllConnections()

			' destroy all serial ports
			Dim i As Int32
			' Every slot from 0 to 31 is destroyed, whether or not a port was created there.
			For i = 0 To 31
				DestroyPort(i, "COM")
			Next
			' set flag to kill the thread and exit
			UIThreadRunning = False
			' The event is set only after the flag is cleared, so anything woken by it already
			' sees UIThreadRunning as False.
			If evAuthReq <> IntPtr.Zero Then
				EventModify(evAuthReq, EVENT_SET)
			End If
			Thread.Sleep(100)
		Else
			' Do that tapdance.
			' We still haven't figured out
			' why this is really necessary, but without it
			' certain things don't work.
			ActivatePAN(False)
			' This path runs when Start never created the thread. It still stops the hardware and
			' reports status 0.
			StopBluetoothHardware()
			PostMsg(sw.Hwnd, UM_BLUETOOTH_STATUS, 0, 0)
		End If
		' This runs on both paths, after the radio has been stopped.
		UserDevices.Off()
	End Sub

	Public Shared Function IsBluetoothRunning() As Boolean
		' Only the return code matters here. A successful address read is taken to mean the stack
		' is running.
		Return (BthReadLocalAddr(Nothing) = ERROR_SUCCESS)
	End Function

	 ''' <summary>
	 ''' get or set the local radio identity
	 ''' </summary>
	Public Shared Property Identity() As String
		Get
			Dim Key As Microsoft.Win32.RegistryKey
			Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Ident")
			Identity = CStr(Key.GetValue("Name", ""))
			Key.Close()
		End Get
		Set(ByVal value As String)
			Dim Key As Microsoft.Win32.RegistryKey
			Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Ident", True)
			Key.SetValue("Name", value, Microsoft.Win32.RegistryValueKind.String)
			Key.Close()
			' An empty name is still written to the registry but not saved to the user config.
			If value.Length > 0 Then
				UserConfig.WriteConfigInfo("general", "ident", value)
				UserConfig.SaveConfigInfo()
			End If
		End Set
	End Property

	 ''' <summary>
	 ''' get the local hardware address
	 ''' </summary>
	Public Shared ReadOnly Property LocalAddress() As BT_ADDR
		Get
			Dim addr As BT_ADDR
			' The return code is ignored, so a failed read returns a default BT_ADDR.
			BthReadLocalAddr(addr)
			Return addr
		End Get
	End Property

	 ''' <summary>
	 ''' get the local class of device (COD) code
	 ''' </summary>
	Public Shared ReadOnly Property LocalCOD() As Integer
		Get
			Dim COD As Integer
			BthReadCOD(COD)
			Return COD
		End Get
	End Property

	 ''' <summary>
	''' Start listing devices and maintaining the device list. If discovery is running this will stop it.
	 ''' </summary>
	Public Shared Sub DiscoverDevices()
		If Not IsBluetoothRunning() Then Exit Sub
		' At most one inquiry thread is ever created. Later calls do nothing while thInquiry is
		' set.
		If thInquiry Is Nothing Then
			thInquiry = New Thread(AddressOf InquiryThread)
			thInquiry.IsBackground = True
			thInquiry.Start()
		End If
	End Sub

	 ''' <summary>
	 ''' gets the collection of devices discovered
	 ''' </summary>
	Public Shared ReadOnly Property Devices() As BluetoothDeviceCollection
		Get
			Return UserDevices
		End Get
	End Property

	 ''' <summary>
	 ''' gets or sets whether outgoing connections require authentication handled in the local API bridge or on the remote device itself
	 ''' </summary>
	Public Shared Property Authentication() As Boolean
		Get
			Dim result As Byte = 0
			BthReadAuthenticationEnable(result)
			' Any nonzero byte counts as enabled.
			Return (result <> 0)
		End Get
		Set(ByVal value As Boolean)
			If value Then
				BthWriteAuthenticationEnable(1)
			Else
				BthWriteAuthenticationEnable(0)
			End If
		End Set
	End Property

	 ''' <summary>
	 ''' gets or sets what services should be available for incoming connections
	 ''' </summary>
	''' <remarks>
	 ''' Use this to toggle whether the radio will accept incoming serial port or other connections from a remote device.
	 ''' </remarks>
	Public Shared Property ScanMask() As Byte
		Get
			Dim result As Byte = 0
			BthReadScanEnableMask(result)
			Return result
		End Get
		Set(ByVal value As Byte)
			BthWriteScanEnableMask(value)
		End Set
	End Property

	 ''' <summary>
	 ''' create a COM or SPP port
	 ''' </summary>
	 ''' <param name="PortNumber">a number between 0 and 31 to represent the COM port to be created</param>
	 ''' <param name="ChannelNumber">a byte value indicating the RFCOMM channel number to use or create</param>
	 ''' <param name="Server">a boolean value indicating whether this is a client or server port.</param>
	 ''' <param name="RemoteDevice">Specify 'Nothing' if this is a server port, otherwise specify the BluetoothDevice object to connect to</param>
	 ''' <param name="RemoteDCB">
	 ''' This parameter is optional.
	 ''' </param>
	 ''' <param name="Prefix">
	 ''' This parameter is optional.
	 ''' </param>
	 ''' <returns>a boolean value indicating success or failure</returns>
	 ''' <remarks>
	 ''' In order to successfully create a server port, you must have already registered the Serial Port service.
	 ''' In order to successfully create a client port, you must have sufficient permissions and the remote device must also support the serial port service.
	 ''' </remarks>
	''' <seealso cref="BluetoothEx.CreateSerialPortService()" />
	''' <seealso cref="BluetoothEx.DestroySerialPortService()" />
	''' <seealso cref="BluetoothEx.IsPort()" />
	Public Shared Function CreatePort(ByVal PortNumber As Int32, ByVal ChannelNumber As Int32, ByVal Server As Boolean, ByVal RemoteDevice As Object, Optional ByVal RemoteDCB As Boolean = True, Optional ByVal Prefix As String = "COM") As Boolean
		Dim status As Boolean = False

		Dim h As IntPtr
		Dim params As New PORTEMUPortParams
		' Numbers above 9 are clamped, so 12 uses slot 9. IsPort applies the same clamp so lookups
		' hit the same slot.
		If PortNumber > 9 Then
			PortNumber = 9
		End If
		If Server Then
			params.flocal = 1
			' Only the low byte of the channel is kept. For example, &H105 becomes 5.
			params.channel = ChannelNumber And &HFF
		Else
			Dim RBA As BluetoothDevice
			' CType throws if RemoteDevice is not a BluetoothDevice. Nothing passes through and
			' leaves params.device at its default.
			RBA = CType(RemoteDevice, BluetoothDevice)
			If Not RBA Is Nothing Then
				params.device = RBA.Address
			End If
			params.flocal = 0
			If RemoteDCB Then
				params.uiportflags = 1
			Else
				params.uiportflags = 0
			End If
			params.channel = ChannelNumber And &HFF
		End If
		h = RegisterCOMPort(Prefix, PortNumber, "btd.dll", params)
		' A non-zero handle means success. The handle is stored so IsPort and DestroyPort can find
		' it.
		If h.ToInt32() <> 0 Then
			If Prefix = SPP_ALT_PREFIX Then
				' Alt-prefix ports are stored at an offset from the plain slots, so both kinds can
				' use the same port number.
				COMPortHandles(PortNumber + 10) = h
			Else
				COMPortHandles(PortNumber) = h
			End If
			status = True
		End If
		Return status
	End Function

	Public Shared Function GetRfcommChannel(ByVal PortNumber As Int32, Optional ByVal Prefix As String = "COM") As Int32
		Dim hControl As IntPtr
		Dim status As Int32

		Dim Channel As Int32
		Dim lpBytesReturned As Int32

		hControl = CreateFile(Prefix & PortNumber & ":", GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, 0, 0)
		' The status is not checked, so a failed call returns channel 0.
		status = DeviceIoControl3(hControl, IOCTL_BLUETOOTH_GET_RFCOMM_CHANNEL, 0, 0, Channel, 4, lpBytesReturned, 0)
		CloseHandle(hControl)
		Return Channel
	End Function

	Public Shared Function IsPort(ByVal PortNumber As Int32, Optional ByVal Prefix As String = "COM") As Boolean
		If PortNumber > 9 Then
			PortNumber = 9
		End If
		Dim h As IntPtr
		If Prefix = SPP_ALT_PREFIX Then
			h = COMPortHandles(PortNumber + 10)
		Else
			h = COMPortHandles(PortNumber)
		End If
		If h.ToInt32() <> 0 Then
			Return True
		Else
			Return False
		End If
	End Function

	 ''' <summary>
	 ''' create a server port for the Serial Port Profile (SSP)
	 ''' </summary>
	 ''' <param name="PortNumber">the COM port number to create for a 'hook'. Example: create 7 to create a COM7 port</param>
	 ''' <param name="ChannelNumber">a byte value indicating the RFCOMM channel number to use or create</param>
	 ''' <param name="Prefix">
	 ''' This parameter is optional.
	 ''' </param>
	 ''' <remarks>
	 ''' For a successful serial port service you need to register the service with the SDP server so that the port can be
	 ''' created on the remote device upon the remote user's request. If you create a server port and also establish the SDP
	 ''' service descriptor record but don't actively listen on the port, you will have trained the remote user to think you
	 ''' are a flaky paired BT serial port that is "always there when you look."
	 ''' </remarks>
	 ''' <seealso cref="BluetoothEx.CreateSerialPortService" />
	 ''' <seealso cref="BluetoothEx.DestroySerialPortService" />
	Public Shared Function CreateSerialPortService(ByVal PortNumber As Int32, ByVal ChannelNumber As Int32, ByVal PortName As String, Optional ByVal Prefix As String = "COM") As Boolean
		Dim status As Boolean = False
		' Server ports are created with RemoteDCB False. The SDP record is registered only if the
		' port exists, and the return value reflects the port alone.
		status = CreatePort(PortNumber, ChannelNumber, True, Nothing, False, Prefix)
		If status Then
			If Prefix = SPP_ALT_PREFIX Then
				' The SDP handle uses the same slot scheme as the port handle, so
				' DestroySerialPortService can find it.
				BTHRegisterSerialPortService(PortName, ChannelNumber, SDPServiceHandles(PortNumber + 10))
			Else
				BTHRegisterSerialPortService(PortName, ChannelNumber, SDPServiceHandles(PortNumber))
			End If
		End If
		Return status
	End Function

	Public Shared Sub DestroySerialPortService(ByVal PortNumber As Int32, Optional ByVal Prefix As String = "COM")
		If Prefix = SPP_ALT_PREFIX Then
			' The service is deregistered before its port is destroyed, so remote devices stop
			' seeing it first.
			BTHDeregisterService(SDPServiceHandles(PortNumber + 10))
		Else
			BTHDeregisterService(SDPServiceHandles(PortNumber))
		End If
		DestroyPort(PortNumber, Prefix)
	End Sub

	 ''' <summary>
	 ''' activate the PAN services
	 ''' </summary>
	''' <param name="Activate" />
	Public Shared Sub ActivatePAN(ByVal Activate As Boolean)
		If Activate Then
			' Errors are swallowed, so Stop can call this when PAN is unavailable.
			Try
				BthActivatePAN(1)
			Catch ex As Exception
			End Try
		Else
			Try
				BthActivatePAN(0)
			Catch ex As Exception
			End Try
		End If
	End Sub

	 ''' <summary>
	 ''' force a scan of all devices in PAN (BT networking) mode
	 ''' </summary>
	Public Shared Sub ForceScanPAN()
		Dim x As Int32
		x = BTHForceConnectPANNetworks()
	End Sub

	 ''' <summary>
	 ''' connect to a remote PAN device
	 ''' </summary>
	''' <param name="RemoteDevice" />
	''' <param name="RemoteAdapterType"></param>
	Public Overloads Shared Sub ConnectPAN(ByVal RemoteDevice As BluetoothDevice, ByVal RemoteAdapterType As String, Optional ByVal UseDHCP As Boolean = False)
		If RemoteDevice Is Nothing Then
			Exit Sub
		End If
		' The DHCP mode is written to the registry before the device is activated.
		If UseDHCP Then
			PANUseDHCP()
		Else
			PANImmediateAutoIP()
		End If
		' Matching ignores case. An unknown type falls back to the PANU code.
		Select Case UCase(RemoteAdapterType)
			Case "NAP"
				BTHActivatePANDevice(RemoteDevice.Address, 0)
			Case "PANU"
				BTHActivatePANDevice(RemoteDevice.Address, 1)
			Case "GN"
				BTHActivatePANDevice(RemoteDevice.Address, 2)
			Case Else
				BTHActivatePANDevice(RemoteDevice.Address, 1)
		End Select
	End Sub
	 ''' <summary>
	 ''' disconnect from a remote PAN device
	 ''' </summary>
	''' <param name="RemoteDevice" />
	Public Overloads Shared Sub DisconnectPAN(ByVal RemoteDevice As BluetoothDevice)
		If RemoteDevice Is Nothing Then
			Exit Sub
		End If
		BTHDeactivatePANDevice(RemoteDevice.Address)
	End Sub

	 ''' <summary>
	 ''' gets the PAN adapter
	 ''' </summary>
	Public Shared Function GetPANAdapter() As NetworkInterface
		Dim a As NetworkInterface = Nothing
		Dim i As INetworkInterface
		Dim x As NetworkInterface
		For Each i In NetworkInterface.GetAllNetworkInterfaces()
			x = CType(i, NetworkInterface)
			' Returns Nothing when no interface has this exact name.
			If x.Name = "BTPAN1" Then
				a = x
				Exit For
			End If
		Next
		Return a
	End Function

	 ''' <summary>
	 ''' binds the PAN adapter
	 ''' </summary>
	Public Overloads Shared Sub BindPANAdapter()
		Dim PanAdapter As NetworkInterface = GetPANAdapter()
		' The catch also covers a missing adapter, where PanAdapter is Nothing.
		Try
			PanAdapter.Bind()
		Catch ex As Exception
		End Try
	End Sub

	 ''' <summary>
	 ''' unbinds the PAN adapter
	 ''' </summary>
	Public Overloads Shared Sub UnbindPANAdapter()
		Dim PanAdapter As NetworkInterface = GetPANAdapter()
		Try
			PanAdapter.Unbind()
		Catch ex As Exception
		End Try
	End Sub
	 ''' <summary>
	 ''' unbinds and rebinds the PAN adapter
	 ''' </summary>
	Public Overloads Shared Sub RebindPANAdapter()
		Dim PanAdapter As NetworkInterface = GetPANAdapter()
		Try
			PanAdapter.Rebind()
		Catch ex As Exception
		End Try
	End Sub

	 ''' <summary>
	 ''' turn on AutoIP (PAN) instead of full DHCP (LAN and WLAN)
	 ''' </summary>
	Private Shared Sub PANImmediateAutoIP()
		Dim Key As Microsoft.Win32.RegistryKey
		Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\BTPAN1\Parms\TCPIP", True)
		Key.SetValue("DhcpEnableImmediateAutoIP", 1, Microsoft.Win32.RegistryValueKind.DWord)
		Key.Close()
	End Sub

	 ''' <summary>
	 ''' turn on DHCP instead of AutoIP (LAN and WLAN) instead of partial DHCP (PAN)
	 ''' </summary>
	Private Shared Sub PANUseDHCP()
		Dim Key As Microsoft.Win32.RegistryKey
		Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\BTPAN1\Parms\TCPIP", True)
		Key.SetValue("DhcpEnableImmediateAutoIP", 0, Microsoft.Win32.RegistryValueKind.DWord)
		Key.SetValue("EnableDHCP", 1, Microsoft.Win32.RegistryValueKind.DWord)
		Key.Close()
	End Sub

	 ''' <summary>
	 ''' gets or sets the PAN adapter the device radio is presenting (NAP, PANU, GN)
	 ''' </summary>
	 ''' <remarks>
	 ''' This should never be set in the service during normal operation unless it has been locked
	 ''' down prior to starting the Bluetooth services via ProfileLock() unless it is required to
	 ''' set the adapter type when no Bluetooth services are running.
	 ''' </remarks>
	Public Shared Property PANAdapterType() As String
		Get
			Dim Key As Microsoft.Win32.RegistryKey
			Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\BTPAN1\Parms")
			PANAdapterType = CStr(Key.GetValue("AdapterType", ""))
			Key.Close()
		End Get
		Set(ByVal value As String)
			' This comparison is case-sensitive, so "panu" still rewrites a stored "PANU".
			If value = PANAdapterType Then
				Exit Property
			End If
			Dim Key As Microsoft.Win32.RegistryKey
			Dim KeyL2Cap As Microsoft.Win32.RegistryKey
			Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\BTPAN1\Parms", True)
			KeyL2Cap = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Bluetooth\l2cap", True)

			Dim PanType As String = UCase(value)
			Dim authMode As Short = &HF

			' An unrecognised type writes nothing, but the change message is still posted.
			Select Case PanType
				Case "PANU"
					' everything else stays the same for PANU
					Key.SetValue("AdapterType", PanType, Microsoft.Win32.RegistryValueKind.String)
					Key.SetValue("ServiceId", "{00001115-0000-1000-8000-00805f9b34fb}", Microsoft.Win32.RegistryValueKind.String)
					Key.SetValue("FriendlyName", "Personal Ad-hoc Network", Microsoft.Win32.RegistryValueKind.String)
					Key.SetValue("Description", "Bluetooth PANU service", Microsoft.Win32.RegistryValueKind.String)
					' PANU differs from NAP and GN in both the NoRoleSwitch value and the link
					' policy value.
					KeyL2Cap.SetValue("NoRoleSwitch", 1, Microsoft.Win32.RegistryValueKind.DWord)
					authMode = &HE
					BthWriteLinkPolicySettings(LocalAddress, authMode)
				Case "NAP"
					' everything else stays the same for NAP
					Key.SetValue("AdapterType", PanType, Microsoft.Win32.RegistryValueKind.String)
					Key.SetValue("ServiceId", "{00001116-0000-1000-8000-00805f9b34fb}", Microsoft.Win32.RegistryValueKind.String)
					Key.SetValue("FriendlyName", "Network Access Point", Microsoft.Win32.RegistryValueKind.String)
					Key.SetValue("Description", "Bluetooth NAP service", Microsoft.Win32.RegistryValueKind.String)
					KeyL2Cap.SetValue("NoRoleSwitch", 0, Microsoft.Win32.RegistryValueKind.DWord)
					authMode = &HF
					BthWriteLinkPolicySettings(LocalAddress, authMode)
				Case "GN"
					' everything else stays the same for GN
					Key.SetValue("AdapterType", PanType, Microsoft.Win32.RegistryValueKind.String)
					Key.SetValue("ServiceId", "{00001117-0000-1000-8000-00805f9b34fb}", Microsoft.Win32.RegistryValueKind.String)
					Key.SetValue("FriendlyName", "Group Ad-hoc Network", Microsoft.Win32.RegistryValueKind.String)
					Key.SetValue("Description", "Bluetooth GN Service", Microsoft.Win32.RegistryValueKind.String)
					KeyL2Cap.SetValue("NoRoleSwitch", 0, Microsoft.Win32.RegistryValueKind.DWord)
					authMode = &HF
					BthWriteLinkPolicySettings(LocalAddress, authMode)
			End Select
			Key.Close()
			KeyL2Cap.Close()
			PostMsg(sw.Hwnd, UM_PAN_ADAPTER_TYPE_CHANGED, IntPtr.Zero, IntPtr.Zero)
		End Set
	End Property

	 ''' <summary>
	 ''' gets the PAN associations
	 ''' </summary>
	Public Shared ReadOnly Property PANAssociations() As BluetoothDevice()
		Get
			Dim Key As Microsoft.Win32.RegistryKey
			Dim Devices() As BluetoothDevice
			Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\BTPAN1\Associations")
			' Zero subkeys gives an empty array.
			ReDim Devices(Key.SubKeyCount - 1)
			Dim i As Integer
			Dim BTD As BluetoothDevice
			Dim RBA As String
			For i = 0 To Key.SubKeyCount - 1
				RBA = Key.GetSubKeyNames()(i)
				' Each subkey name is parsed as a device address.
				BTD = New BluetoothDevice(New BT_ADDR(RBA))
				Devices(i) = BTD
			Next
			Return Devices
		End Get
	End Property

	Public Shared Sub PANDeleteAssociations()
		Dim KeyPAN As Microsoft.Win32.RegistryKey
		KeyPAN = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Comm\BTPAN1", True)
		' Any failure, including a missing Associations key, is swallowed.
		Try
			KeyPAN.DeleteSubKeyTree("Associations")
			KeyPAN.Close()
		Catch ex As Exception
		End Try
	End Sub

	Private ReadOnly Property PANState() As PAN_STATE
		Get
			Return iPanState
		End Get
	End Property

	Private Shared Sub nd_OnBind(ByVal DeviceName As String) Handles nd.OnBind
		' Only BTPAN1 events change the state. Each one posts the new state as wParam.
		If DeviceName <> "BTPAN1" Then
			Exit Sub
		End If
		iPanState = PAN_STATE.PS_BOUND
		PostMsg(sw.Hwnd, UM_PAN_STATUS_CHANGED, New IntPtr(iPanState), IntPtr.Zero)
	End Sub

	Private Shared Sub nd_OnUnbind(ByVal DeviceName As String) Handles nd.OnUnbind
		If DeviceName <> "BTPAN1" Then
			Exit Sub
		End If
		iPanState = PAN_STATE.PS_UNBOUND
		PostMsg(sw.Hwnd, UM_PAN_STATUS_CHANGED, New IntPtr(iPanState), IntPtr.Zero)
	End Sub

	Private Shared Sub nd_OnMediaConnect(ByVal DeviceName As String) Handles nd.OnMediaConnect
		If DeviceName <> "BTPAN1" Then
			Exit Sub
		End If
		iPanState = PAN_STATE.PS_CONNECTED
		PostMsg(sw.Hwnd, UM_PAN_STATUS_CHANGED, New IntPtr(iPanState), IntPtr.Zero)
	End Sub

	Private Shared Sub nd_OnMediaDisconnect(ByVal DeviceName As String) Handles nd.OnMediaDisconnect
		If DeviceName <> "BTPAN1" Then
			Exit Sub
		End If
		iPanState = PAN_STATE.PS_DISCONNECTED
		PostMsg(sw.Hwnd, UM_PAN_STATUS_CHANGED, New IntPtr(iPanState), IntPtr.Zero)
	End Sub

	Private Shared Sub AsyncHIDConnect(ByVal Params As Object)
		Dim Info As AsyncHIDConnectParameters
		Info = CType(Params, AsyncHIDConnectParameters)
		Dim Key As Microsoft.Win32.RegistryKey
		Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Bluetooth\device\hid\" & Info.Device.Address.ToString(), True)
		' No cached entry means this device has never been connected here. Query SDP once and
		' store the record, so later connects skip the query.
		If Key Is Nothing Then
			Dim SubClass As Byte
			Dim SDPRecord As IntPtr = IntPtr.Zero
			Dim HIDServiceClass As Guid
			Dim HIDSDPLen As Int32 = 0
			Dim HIDSDPOK As Int32
			Dim X As Int32 = 0
			HIDSDPOK = BTHDoSdp(BTENUM_DEVICE_CLASS.STR_DC_PERIPHERAL, Info.Device.Address, SubClass, SDPRecord, HIDSDPLen, X, HIDServiceClass)
			' A result of -1 or an empty record counts as failure. hid_connecting is cleared here
			' because this path returns early.
			If HIDSDPOK = -1 OrElse HIDSDPLen = 0 Then
				Dim E As Int32 = GetLastError()
				PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_INIT_ERROR, E)
				hid_connecting = False
				Exit Sub
			Else
				Key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\Microsoft\Bluetooth\device\hid\" & Info.Device.Address.ToString())
				Key.SetValue("hid_subclass", X)
				Key.SetValue("name", Info.Name)
				' The record is copied byte by byte into managed memory before BTHFreeSdpRecord
				' releases the unmanaged buffer. Freeing first would read released memory.
				Dim arSDP(HIDSDPLen - 1) As Byte
				Dim walk As Int32
				For walk = 0 To HIDSDPLen - 1
					arSDP(walk) = Marshal.ReadByte(SDPRecord, walk)
				Next
				Key.SetValue("sdp_record", arSDP)
				BTHFreeSdpRecord(SDPRecord)
			End If
		End If

		Key.SetValue("active", CType(1, Int64))
		' Info.Authenticated and Info.Encrypted are stored as 0 or -1, because CInt(True) is -1 in
		' Visual Basic.
		Key.SetValue("auth", CInt(Info.Authenticated))
		Key.SetValue("encrypt", CInt(Info.Encrypted))
		Key.Close()

		' Without the driver handle, the connect is reported as a missing service.
		If bt_hid_drv.ToInt32() <> INVALID_HANDLE_VALUE Then
			Dim ret As Int32 = HIDDeviceIoControl(bt_hid_drv, BTHHID_IOCTL_HIDConnect, Info.Device.Address, Marshal.SizeOf(Info.Device.Address), 0, 0, 0, 0)
			If ret = 0 Then
				Dim E As Int32 = GetLastError()
				PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_CONNECT_ERROR, E)
			Else
				curr_hid_device = Info.Device
				PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_CONNECTED, HID_STATUS_INIT_OK)
			End If
		Else
			PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_CONNECT_ERROR, ERROR_SERVICE_DOES_NOT_EXIST)
		End If

		' This reset is reached on every path except the SDP failure, which clears the flag
		' itself. Without it, every later HIDConnect would be refused as already connecting.
		hid_connecting = False
	End Sub

	 ''' <summary>
	''' Connect to a remote HID.
	 ''' </summary>
	''' <param name="Device"></param>
	Public Shared Overloads Function HIDConnect(ByVal Device As BluetoothDevice, Optional ByVal Authenticated As Boolean = True, Optional ByVal Encrypted As Boolean = True) As Boolean
		Dim status As Boolean = False
		If Device Is Nothing Then
			PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_CONNECT_ERROR, ERROR_INVALID_PARAMETER)
		Else
			' Only one connect may be in flight. A second call posts an error and returns False
			' instead of queuing more work.
			If hid_connecting Then
				PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_CONNECT_ERROR, ERROR_SERVICE_ALREADY_RUNNING)
			Else
				hid_connecting = True
				Dim Info As AsyncHIDConnectParameters
				Info.Device = Device
				Info.Authenticated = Authenticated
				Info.Encrypted = Encrypted
				Info.Name = Device.Name
				' True means the work was queued, not that the device is connected. The outcome
				' arrives later as UM_HID_STATUS_CHANGED.
				ThreadPool.QueueUserWorkItem(AddressOf AsyncHIDConnect, Info)
				status = True
			End If
		End If
		Return status
	End Function
	 ''' <summary>
	 ''' Disconnect from a remote HID.
	 ''' </summary>
	''' <param name="Device"></param>
	Public Shared Overloads Function HIDDisconnect(ByVal Device As BluetoothDevice, Optional ByVal RemoveFromRegistry As Boolean = False) As Boolean
		Dim status As Boolean = False
		If Device Is Nothing Then
			PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_DISCONNECT_ERROR, ERROR_INVALID_PARAMETER)
		Else
			' A disconnect is refused while a connect is still running on the pool thread.
			If hid_connecting Then
				PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_DISCONNECT_ERROR, HID_STATUS_DISCONNECT_ERROR)
			Else
				If bt_hid_drv.ToInt32() <> INVALID_HANDLE_VALUE Then
					Dim ret As Int32 = HIDDeviceIoControl(bt_hid_drv, BTHHID_IOCTL_HIDDisconnect, Device.Address, 8, 0, 0, 0, 0)
					If ret = 0 Then
						Dim E As Int32 = GetLastError()
						PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_DISCONNECT_ERROR, E)
					Else
						curr_hid_device = Nothing
						PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_DISCONNECTED, 0)
						status = True
					End If
				Else
					PostMsg(sw.Hwnd, UM_HID_STATUS_CHANGED, HID_STATUS_DISCONNECT_ERROR, ERROR_SERVICE_DOES_NOT_EXIST)
				End If
				' Deleting the key drops the cached SDP record, so the next connect queries the
				' device again. Otherwise only "active" is set to 0. Either way the registry
				' changes even if the driver call failed.
				If RemoveFromRegistry Then
					Try
						Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree("Software\Microsoft\Bluetooth\device\hid\" & Device.Address.ToString())
						Microsoft.Win32.Registry.LocalMachine.Flush()
					Catch ex As Exception
					End Try
				Else
					Dim Key As Microsoft.Win32.RegistryKey
					Key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Bluetooth\device\hid\" & Device.Address.ToString(), True)
					If Key IsNot Nothing Then
						Key.SetValue("active", CType(0, Int64))
						Key.Close()
					End If
				End If
			End If
		End If
		Return status
	End Function

	Private Shared Sub RefreshBasebandConnections()
		' The buffer is grown to 32 entries for the call, then trimmed to the count returned. For
		' example, 3 connections leave bbcs with length 3, and a failed call leaves it empty.
		ReDim Preserve bbcs(31)
		Dim dwEntriesReturned As Int32
		If BthGetBasebandConnections(32, bbcs, dwEntriesReturned) = ERROR_SUCCESS Then
			ReDim Preserve bbcs(dwEntriesReturned - 1)
		Else
			ReDim Preserve bbcs(-1)
		End If
	End Sub

	Private Shared Function MyGetDeviceFromConnection(ByVal hConnection As Int32) As BluetoothDevice
		Dim result As BluetoothDevice = Nothing
		Dim i As Int32
		' The search uses the last refreshed snapshot, so a connection made after the last refresh
		' is not found.
		For i = 0 To bbcs.GetLength(0) - 1
			If bbcs(i).hConnection = hConnection Then
				result = Devices.FindDeviceFromAddress(bbcs(i).baAddress)
				Exit For
			End If
		Next
		Return result
	End Function

	Private Shared Sub MyAddConnection(ByVal hConnection As Int32, ByVal bta As BT_ADDR)
		Dim blnFound As Boolean = False
		' A handle already in the list is ignored, so repeated notifications for one connection
		' add one entry.
		Dim curr As Int32 = bbcs.GetLength(0) - 1
		Dim i As Int32
		For i = 0 To curr
			If bbcs(i).hConnection = hConnection Then
				blnFound = True
				Exit For
			End If
		Next
		If Not blnFound Then
			ReDim Preserve bbcs(curr + 1)
			bbcs(curr + 1).baAddress = bta
			bbcs(curr + 1).hConnection = hConnection
		End If
	End Sub

	 ''' <summary>
	 ''' gets the baseband connections (low-level connections)
	 ''' </summary>
	Public Shared ReadOnly Property BasebandConnections() As BASEBAND_CONNECTION()
		Get
			RefreshBasebandConnections()
			Return bbcs
		End Get
	End Property

	 ''' <summary>
	 ''' gets the connected devices
	 ''' </summary>
	Public Shared ReadOnly Property ConnectedDevices() As BluetoothDevice()
		Get
			RefreshBasebandConnections()
			Dim AllDevices(bbcs.GetLength(0) - 1) As BluetoothDevice
			Dim c As BASEBAND_CONNECTION
			Dim i As Int32
			For i = 0 To bbcs.GetLength(0) - 1
				c = bbcs(i)
				AllDevices(i) = UserDevices.UpdateDeviceInRange(c.baAddress)
			Next
			Return AllDevices
		End Get
	End Property

	 ''' <summary>
	''' Close a baseband connection.
	 ''' </summary>
	''' <param name="BasebandConnection">a ref to the baseband connection to be closed</param>
	Public Overloads Shared Function CloseConnection(ByVal BasebandConnection As BASEBAND_CONNECTION) As Boolean
		' CType to Short throws OverflowException if the handle lies outside the Short range.
		Return (BthCloseConnection(CType(BasebandConnection.hConnection, Short)) = ERROR_SUCCESS)
	End Function
	 ''' <summary>
	''' Close all connections that are not communicating.
	 ''' </summary>
	''' <remarks>
	''' (not sure if it implements some idle timeout (radio determined) or if it immediately tears down the connection if not in a connected state, thus the word "idle")
	''' </remarks>
	Public Shared Function CloseIdleConnections() As Boolean
		Return (BthTerminateIdleConnections() = ERROR_SUCCESS)
	End Function
	 ''' <summary>
	''' Close all open connections.
	 ''' </summary>
	''' <remarks>
	''' When Stop is called, all connections are immediately closed.
	 ''' </remarks>
	Public Shared Function CloseAllConnections() As Boolean
		' Reading the property refreshes the snapshot first. The result of each close is ignored.
		Dim cons() As BASEBAND_CONNECTION = BasebandConnections
		Dim i As Int32
		Dim c As BASEBAND_CONNECTION
		For i = 0 To cons.GetLength(0) - 1
			c = cons(i)
			BthCloseConnection(CType(c.hConnection, Short))
		Next
	End Function
#End Region



End Class
