' Turns Bluetooth stack notifications and worker-thread results into .NET events raised on one
' message window's thread, and models remote devices and their 48-bit addresses. Background
' threads started by BluetoothDevice query each remote device and post UM_ messages to the window
' sw, and WndProc then persists data to UserConfig and raises the matching event. Stack events
' arrive as UM_BT_NOTIFICATION, after which ParseBluetoothNotifications pulls one event from
' BTEvMsgQ and unpacks its payload. dev_upd_cnt, guarded by dev_upd_mtx, brackets a batch of
' device queries with a single begin message and a single complete message.
Imports System
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.WindowsCE.Forms

Partial Public Class BluetoothEx
    Partial Friend Class SyncWindow
        Inherits MessageWindow

        ''' <summary>
        ''' Signatures of the events that SyncWindow raises from WndProc and
        ''' ParseBluetoothNotifications, so handlers always run on the window's thread.
        ''' </summary>
        Public Delegate Sub OnAVDTPStateChangedEventHandler(ByVal Device As BluetoothDevice, ByVal State As BluetoothEx.AVDTP_STATE)
        Public Delegate Sub OnBeginUpdateDeviceDataEventHandler()
        Public Delegate Sub OnBluetoothStatusEventHandler(ByVal Running As Boolean)
        Public Delegate Sub OnCodeOfDeviceChangedEventHandler(ByVal COD As Integer)
        Public Delegate Sub OnConnectionEventHandler(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Int16, ByVal LinkType As BT_LINK_TYPE, ByVal Encrypted As Boolean)
        Public Delegate Sub OnDeviceDataUpdatedEventHandler(ByVal Device As BluetoothDevice)
        Public Delegate Sub OnDeviceServicesAvailableEventHandler(ByVal Device As BluetoothDevice)
        Public Delegate Sub OnDisconnectionEventHandler(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Int16, ByVal Reason As Byte)
        Public Delegate Sub OnDiscoverDevicesEndEventHandler(ByVal DeviceCount As Integer)
        Public Delegate Sub OnHIDStatusChangedEventHandler(ByVal Status As HID_STATE, ByVal Reason As Integer)
        Public Delegate Sub OnIdentityChangedEventHandler(ByVal Name As String)
        Public Delegate Sub OnLinkKeyNotifyEventHandler(ByVal Device As BluetoothDevice, ByVal LinkKey() As Byte, ByVal KeyType As Byte)
        Public Delegate Sub OnLinkKeyRevokedEventHandler(ByVal Device As BluetoothDevice, ByVal LinkKey() As Byte, ByVal KeyType As Byte)
        Public Delegate Sub OnPANAdapterTypeChangedEventHandler(ByVal AdapterType As String)
        Public Delegate Sub OnPANNumberOfPeersChangedEventHandler(ByVal NoOfPeersConnected As Integer)
        Public Delegate Sub OnPANStatusChangedEventHandler(ByVal Status As PAN_STATE)
        Public Delegate Sub OnPageTimeoutChangedEventHandler(ByVal Timeout As Integer)
        Public Delegate Sub OnPairingRequestEventHandler(ByVal Device As BluetoothDevice)
        Public Delegate Sub OnPairingResultEventHandler(ByVal Device As BluetoothDevice, ByVal Successfull As Boolean)
        Public Delegate Sub OnPowerModeChangeEventHandler(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Int16, ByVal PowerMode As BT_MODE, ByVal PowerModeInterval As Integer)
        Public Delegate Sub OnRoleSwitchEventHandler(ByVal Device As BluetoothDevice, ByVal Role As BT_ROLE)
        Public Delegate Sub OnStackDownEventHandler()
        Public Delegate Sub OnStackUpEventHandler()
        Public Delegate Sub OnUpdateDeviceDataEndEventHandler()

        ''' <summary>
        ''' Reads a single event from BTEvMsgQ, with a 72-byte read size and a timeout of 100, and
        ''' treats a nonzero return as an event being present. Its EventData is copied into a
        ''' 64-byte unmanaged buffer so that each case can reinterpret the same bytes as its own
        ''' structure through PtrToStructure. Local name, class of device, stack up/down and page
        ''' timeout ignore the payload and report freshly read values instead.
        ''' </summary>
        Private Sub ParseBluetoothNotifications()
            Dim bt_notification As BTEVENT : Dim bt_event_size As Integer
            Dim Flags As Integer = 0
            bt_event_size = 0

            If ReadBTEvent(BTEvMsgQ, bt_notification, 72, bt_event_size, _
             100, Flags) <> 0 Then
                ' The buffer is released only after the Select, because every case reads from it.
                Dim np As IntPtr = Marshal.AllocHGlobal(64)
                Marshal.StructureToPtr(bt_notification.EventData, np, False)

                Select Case bt_notification.dwEventId
                    Case BT_EVENT_ID.BTE_LOCAL_NAME
                        RaiseEvent OnIdentityChanged(Identity)
                    Case BT_EVENT_ID.BTE_COD
                        RaiseEvent OnCodeOfDeviceChanged(LocalCOD)
                    Case BT_EVENT_ID.BTE_STACK_UP
                        RaiseEvent OnStackUp()
                    Case BT_EVENT_ID.BTE_STACK_DOWN
                        RaiseEvent OnStackDown()
                    Case BT_EVENT_ID.BTE_CONNECTION
                        Dim ce As BT_CONNECT_EVENT
                        ce = CType(Marshal.PtrToStructure(np, GetType(BT_CONNECT_EVENT)), BT_CONNECT_EVENT)

                        ' Records the handle-to-address pair so that a later disconnection, which
                        ' carries only the handle, can be mapped back to a device.
                        MyAddConnection(ce.hConnection, ce.bta)

                        RaiseEvent OnConnection(Devices.UpdateDeviceInRange(ce.bta), ce.hConnection, CType(ce.ucLinkType, BT_LINK_TYPE), ce.ucEncryptMode <> 0)
                    Case BT_EVENT_ID.BTE_DISCONNECTION
                        Dim de As BT_DISCONNECT_EVENT
                        de = CType(Marshal.PtrToStructure(np, GetType(BT_DISCONNECT_EVENT)), BT_DISCONNECT_EVENT)

                        ' The device is resolved from the handle before RefreshBasebandConnections
                        ' rebuilds the connection list.
                        Dim d As BluetoothDevice : d = MyGetDeviceFromConnection(de.hConnection)
                        RefreshBasebandConnections()

                        RaiseEvent OnDisconnection(d, de.hConnection, de.ucReason)
                    Case BT_EVENT_ID.BTE_ROLE_SWITCH
                        Dim rse As BT_ROLE_SWITCH_EVENT
                        rse = CType(Marshal.PtrToStructure(np, GetType(BT_ROLE_SWITCH_EVENT)), BT_ROLE_SWITCH_EVENT)

                        Dim d As BluetoothDevice
                        d = Devices.UpdateDeviceInRange(rse.bta)
                        RaiseEvent OnRoleSwitch(d, rse.fRole)
                    Case BT_EVENT_ID.BTE_MODE_CHANGE
                        Dim mce As BT_MODE_CHANGE_EVENT
                        mce = CType(Marshal.PtrToStructure(np, GetType(BT_MODE_CHANGE_EVENT)), BT_MODE_CHANGE_EVENT)

                        Dim d As BluetoothDevice
                        d = Devices.UpdateDeviceInRange(mce.bta)
                        RaiseEvent OnPowerModeChange(d, mce.hConnection, mce.bMode, mce.usInterval)
                    Case BT_EVENT_ID.BTE_PAGE_TIMEOUT
                        Dim PageTimeout As Short
                        BthReadPageTimeout(PageTimeout)
                        RaiseEvent OnPageTimeoutChanged(PageTimeout)
                    Case BT_EVENT_ID.BTE_KEY_NOTIFY
                        Dim link_key_event As BT_LINK_KEY_EVENT
                        link_key_event = CType(Marshal.PtrToStructure(np, GetType(BT_LINK_KEY_EVENT)), BT_LINK_KEY_EVENT)

                        Dim d As BluetoothDevice
                        d = Devices.UpdateDeviceInRange(link_key_event.bta)
                        ' The key bytes are handed to handlers as a new array taken from the
                        ' marshalled structure.
                        RaiseEvent OnLinkKeyNotify(d, link_key_event.link_key.ToByteArray, link_key_event.key_type)
                    Case BT_EVENT_ID.BTE_KEY_REVOKED
                        Dim link_key_event As BT_LINK_KEY_EVENT
                        link_key_event = CType(Marshal.PtrToStructure(np, GetType(BT_LINK_KEY_EVENT)), BT_LINK_KEY_EVENT)

                        Dim d As BluetoothDevice
                        d = Devices.UpdateDeviceInRange(link_key_event.bta)
                        RaiseEvent OnLinkKeyRevoked(d, link_key_event.link_key.ToByteArray, link_key_event.key_type)
                    Case BT_EVENT_ID.BTE_PAN_CONNECTIONS
                        Dim pe As BT_PAN_NUM_CONNECTIONS
                        pe = CType(Marshal.PtrToStructure(np, GetType(BT_PAN_NUM_CONNECTIONS)), BT_PAN_NUM_CONNECTIONS)

                        RaiseEvent OnPANNumberOfPeersChanged(pe.NumConnections)
                    Case BT_EVENT_ID.BTE_AVDTP_STATE
                        Dim ae As BT_AVDTP_STATE_CHANGE
                        ae = CType(Marshal.PtrToStructure(np, GetType(BT_AVDTP_STATE_CHANGE)), BT_AVDTP_STATE_CHANGE)

                        Dim d As BluetoothDevice
                        d = Devices.UpdateDeviceInRange(ae.bta)
                        RaiseEvent OnAVDTPStateChanged(d, ae.dwState)
                End Select

                Marshal.FreeHGlobal(np)
            End If
        End Sub

        ''' <summary>
        ''' Runs on the window thread. Each branch decodes WParam/LParam for one posted message, and
        ''' several branches persist to UserConfig before or after raising their event.
        ''' </summary>
        Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
            If m.Msg = UM_BLUETOOTH_STATUS Then
                Dim Running As Boolean : Running = (m.WParam.ToInt32 <> 0)
                ' Device handling is started or stopped before subscribers hear about the status
                ' change.
                If Running Then StartRemarkableDevices() Else StopRemarkableDevices()
                RaiseEvent OnBluetoothStatus(Running)
            ElseIf m.Msg = UM_BT_NOTIFICATION Then
                ParseBluetoothNotifications()
            ElseIf m.Msg = UM_INQUIRY_END Then
                Dim ctr As Integer : ctr = m.WParam.ToInt32
                If ctr > 0 Then
                    ' The results are copied out of the shared inq_buff while inq_mtx is held, so
                    ' UpdateDevices runs without keeping the inquiry thread locked out. A count of
                    ' zero or less clears the device list through UpdateDevices(Nothing, 0)
                    ' instead.
                    Dim UserInq(ctr - 1) As BTHINQUIRYRESULT
                    inq_mtx.WaitOne() 'Enter the critical section
                    Dim i As Integer
                    For i = 0 To ctr - 1
                        UserInq(i) = inq_buff(i)

                    Next i
                    inq_mtx.ReleaseMutex() 'Leave the critical section
                    UserDevices.UpdateDevices(UserInq, ctr)
                Else
                    UserDevices.UpdateDevices(Nothing, 0)
                End If
                ' The device list is written and the configuration saved before
                ' OnDiscoverDevicesEnd fires, so handlers see the file already up to date.
                UserDevices.StreamToFile(UserConfig)
                UserConfig.SaveConfigInfo()
                RaiseEvent OnDiscoverDevicesEnd(ctr)
            ElseIf m.Msg = UM_AUTHENTICATION_REQUEST Then

                ' LParam carries the 16-bit NAP. Its low 16 bits are taken and then sign-extended
                ' when bit 15 is set, so the Int16 conversion cannot overflow. For example, 0x8001
                ' becomes -32767, which converts to the Int16 with bits 0x8001. Without the
                ' extension, 32769 would throw.
                Dim res As Integer = (m.LParam.ToInt32) And &HFFFFI
                If (res And &H8000I) = &H8000I Then res = res Or &HFFFF0000
                Dim bta As New BT_ADDR(m.WParam.ToInt32, CType(res, Int16))

                ' The requesting device is added or updated before the request is raised, so
                ' handlers receive a device that is already in the list.
                Dim bt As BluetoothDevice : bt = UserDevices.UpdateDeviceInRange(bta)
                UserDevices.StreamToFile(UserConfig)

                RaiseEvent OnPairingRequest(bt)
                UserConfig.SaveConfigInfo()
            ElseIf m.Msg = UM_BEGIN_UPDATE_DEVICE_DATA Then
                RaiseEvent OnBeginUpdateDeviceData()
            ElseIf m.Msg = UM_DEVICE_DATA_AVAILABLE Then
                ' Same NAP sign extension as above. AsyncGetRemoteData posts SAP in WParam and NAP
                ' in LParam.
                Dim res As Integer : res = (m.LParam.ToInt32) And &HFFFFI
                If (res And &H8000I) = &H8000I Then res = res Or &HFFFF0000I
                Dim bta As New BT_ADDR(m.WParam.ToInt32, CType(res, Int16))

                ' Messages for addresses that are not in UserDevices are dropped silently. Only
                ' that device's section is streamed, and saving waits for
                ' UM_UPDATE_DEVICE_DATA_COMPLETE.
                Dim d As BluetoothDevice : d = UserDevices.FindDeviceFromAddress(bta)
                If Not (d Is Nothing) Then
                    d.StreamToFile(UserConfig)
                    RaiseEvent OnDeviceDataUpdated(d)
                End If
            ElseIf m.Msg = UM_UPDATE_DEVICE_DATA_COMPLETE Then
                UserConfig.SaveConfigInfo()
                RaiseEvent OnUpdateDeviceDataEnd()
            ElseIf m.Msg = UM_DEVICE_SERVICES_AVAILABLE Then

            ElseIf m.Msg = UM_PAN_ADAPTER_TYPE_CHANGED Then
                RaiseEvent OnPANAdapterTypeChanged(PANAdapterType)
            ElseIf m.Msg = UM_PAN_STATUS_CHANGED Then
                RaiseEvent OnPANStatusChanged(CType(m.WParam.ToInt32, PAN_STATE))
            ElseIf m.Msg = UM_HID_STATUS_CHANGED Then
                RaiseEvent OnHIDStatusChanged(CType(m.WParam.ToInt32, HID_STATE), m.LParam.ToInt32)
            ElseIf m.Msg = UM_PAIRING_RESULT_AVAILABLE Then
                Dim res As Integer = (m.LParam.ToInt32) And &HFFFFI
                If (res And &H8000I) = &H8000I Then res = res Or &HFFFF0000
                Dim bta As New BT_ADDR(m.WParam.ToInt32, CType(res, Int16))

                Dim d As BluetoothDevice : d = UserDevices.FindDeviceFromAddress(bta)
                If Not (d Is Nothing) Then
                    ' Success is taken from the GENERIC_READ bits of the same LParam whose low 16
                    ' bits also carried the NAP.
                    Dim success As Boolean : success = ((m.LParam.ToInt32) And GENERIC_READ) <> 0
                    RaiseEvent OnPairingResult(d, success)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' A Bluetooth address split into a 32-bit SAP (low part) and a 16-bit NAP (high part). dummy
    ''' pads the native layout and is always set to zero by the constructors shown.
    ''' </summary>
    Public Structure BT_ADDR
        Public SAP As Integer
        Public NAP As Int16
        Public dummy As Int16
        ''' <summary>
        ''' Marshals the structure into a temporary unmanaged block and copies it back out, so the
        ''' bytes follow the native layout, including dummy.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Dim btas As Integer = Marshal.SizeOf(Me)
            Dim np As IntPtr : np = Marshal.AllocHGlobal(btas)
            Marshal.StructureToPtr(Me, np, False)

            Dim ba(0 To btas - 1) As Byte
            Marshal.Copy(np, ba, 0, btas)
            Marshal.FreeHGlobal(np)

            Return ba
        End Function
        Public Overrides Function ToString() As String
            ' Produces 12 lowercase hex digits, NAP first. Negative fields are formatted as their
            ' two's-complement bits, so the text parses back through New(String).
            Return Me.NAP.ToString("x4") & Me.SAP.ToString("x8")
        End Function
        ''' <summary>
        ''' Splits the 48-bit value into its low 32 and next 16 bits. Each part is sign-extended
        ''' when its top bit is set, so the narrowing CType fits the signed field. For example,
        ''' &amp;H123489ABCDEF gives SAP -1985229329 (0x89ABCDEF) and NAP 4660 (0x1234).
        ''' </summary>
        Private Sub InitFromLong(ByVal btal As Long)
            Dim sapl As Long : sapl = btal And &HFFFFFFFFL
            Dim napl As Long : napl = (btal >> 32) And &HFFFFL
            If sapl < 2147483648 Then
                Me.SAP = CType(sapl, Int32)
            Else
                Me.SAP = CType(sapl Or &HFFFFFFFF00000000L, Int32)
            End If
            If napl < 32768 Then
                Me.NAP = CType(napl, Int16)
            Else
                Me.NAP = CType(napl Or &HFFFFFFFFFFFF0000L, Int16)
            End If
            Me.dummy = 0
        End Sub
        Sub New(ByVal btal As Long)
            InitFromLong(btal)
        End Sub
        Sub New(ByVal aSAP As Integer, ByVal aNAP As Int16)
            SAP = aSAP : NAP = aNAP : dummy = 0
        End Sub
        Sub New(ByVal btas As String)
            Dim btal As Long
            Try
                ' An unparsable string is swallowed here, leaving btal at its default of zero.
                btal = CLng("&H" & btas)
            Catch ex As Exception
            End Try
            InitFromLong(btal)
        End Sub
    End Structure

    Partial Public Class BluetoothDevice
        ''' <summary>
        ''' Inquiry data whose ba and cod are read and written under btd_mtx by the worker thread
        ''' and the property getters.
        ''' </summary>
        Friend init_data As BluetoothEx.BTHINQUIRYRESULT
        Private dev_name As String
        Private dev_pin() As Byte
        Friend in_range As Boolean
        Friend link_policy As Short
        ''' <summary>
        ''' Guards dev_name, init_data.cod, link_policy and in_range between the query thread and
        ''' the callers.
        ''' </summary>
        Private btd_mtx As Mutex = New Mutex

        Private services As BluetoothServiceCollection

        ''' <summary>
        ''' Only the 0-to-1 transition of the shared counter posts UM_BEGIN_UPDATE_DEVICE_DATA. For
        ''' example, three devices queried together raise the counter to 1, 2 and then 3, with one
        ''' begin message. The query runs on a below-normal background thread, so it does not keep
        ''' the process alive.
        ''' </summary>
        Friend Sub BeginGetRemoteData()
            dev_upd_mtx.WaitOne()
            If dev_upd_cnt = 0 Then PostMsg(sw.Hwnd, UM_BEGIN_UPDATE_DEVICE_DATA, IntPtr.Zero, IntPtr.Zero)
            dev_upd_cnt += 1
            dev_upd_mtx.ReleaseMutex()

            Dim btd_thr As Thread : btd_thr = New Thread(New ThreadStart(AddressOf AsyncGetRemoteData))
            btd_thr.IsBackground = True
            btd_thr.Priority = ThreadPriority.BelowNormal
            btd_thr.Start()
        End Sub

        ''' <summary>
        ''' The three stack queries run outside the lock, and a zero result means success. If any
        ''' one succeeds, its value is stored, the device is marked in range and
        ''' UM_DEVICE_DATA_AVAILABLE is posted. If all three fail, only in_range is cleared. The
        ''' name changes only when the name query succeeds, so otherwise the address string set by
        ''' the constructor stays.
        ''' </summary>
        Private Sub AsyncGetRemoteData()
            Dim nl As Integer
            Dim n(0 To 256) As Char : nl = 0
            Dim cod As Integer
            Dim lp As Short
            Dim res1 As Integer : res1 = BthRemoteNameQuery(init_data.ba, 256, nl, n)
            Dim res2 As Integer : res2 = BthGetRemoteCOD(init_data.ba, cod)
            Dim res3 As Integer : res3 = BthReadLinkPolicySettings(init_data.ba, lp)

            btd_mtx.WaitOne()
            If res1 = 0 OrElse res2 = 0 OrElse res3 = 0 Then
                If res1 = 0 Then dev_name = New String(n, 0, nl - 1)
                If res2 = 0 Then init_data.cod = cod
                If res3 = 0 Then link_policy = lp
                in_range = True
                PostMsg(sw.Hwnd, UM_DEVICE_DATA_AVAILABLE, CType(init_data.ba.SAP, IntPtr), CType(init_data.ba.NAP, IntPtr))
            Else
                in_range = False
            End If
            btd_mtx.ReleaseMutex()

            ' The decrement that reaches zero posts UM_UPDATE_DEVICE_DATA_COMPLETE, so a batch of
            ' 3 gets one completion message, sent after the last query finishes.
            dev_upd_mtx.WaitOne()
            dev_upd_cnt -= 1
            If dev_upd_cnt = 0 Then PostMsg(sw.Hwnd, UM_UPDATE_DEVICE_DATA_COMPLETE, IntPtr.Zero, IntPtr.Zero)
            dev_upd_mtx.ReleaseMutex()
        End Sub

        ''' <summary>
        ''' A device found by inquiry is assumed to be in range until its query says otherwise.
        ''' </summary>
        Friend Sub New(ByVal InquiryResult As BTHINQUIRYRESULT)
            init_data = InquiryResult
            dev_name = init_data.ba.ToString
            in_range = True
            BeginGetRemoteData()
        End Sub
        ''' <summary>
        ''' in_range is left False here until the background query succeeds.
        ''' </summary>
        Public Sub New(ByVal bta As BT_ADDR)
            init_data.ba = bta
            dev_name = init_data.ba.ToString
            BeginGetRemoteData()
        End Sub
        ''' <summary>
        ''' Restores a device from its "ADDR"+address section without querying the stack. A COD that
        ''' is missing or not numeric leaves cod at zero, and the stored PIN is reapplied to the
        ''' stack.
        ''' </summary>
        Public Sub New(ByVal bta As BT_ADDR, ByRef Config As XMLCfgFile)
            init_data.ba = bta
            Dim section As String = "ADDR" & bta.ToString
            Try
                Dim sCOD As String : sCOD = Config.GetConfigInfoStr(section, "COD", "")
                init_data.cod = CInt(sCOD)
            Catch ex As Exception
            End Try
            SetPINNoSave(Config.GetConfigInfoStr(section, "PIN", ""))
            Me.dev_name = Config.GetConfigInfoStr(section, "name", "")
        End Sub

        ''' <summary>
        ''' Writes the name and COD through the locked properties. The PIN is not written back by
        ''' this method.
        ''' </summary>
        Public Sub StreamToFile(ByRef Config As XMLCfgFile)
            Dim cs As String : cs = "ADDR" & init_data.ba.ToString
            Config.WriteConfigInfo(cs, "name", Name)
            Config.WriteConfigInfo(cs, "COD", COD.ToString)
        End Sub

        Public ReadOnly Property Address() As BT_ADDR
            Get
                Return init_data.ba
            End Get
        End Property

        Public ReadOnly Property Name() As String
            Get
                btd_mtx.WaitOne()
                Dim tmp_nm As String : tmp_nm = dev_name
                btd_mtx.ReleaseMutex()
                Return tmp_nm
            End Get
        End Property

        Public ReadOnly Property COD() As Integer
            Get
                btd_mtx.WaitOne()
                Dim tmp_cod As Integer : tmp_cod = init_data.cod
                btd_mtx.ReleaseMutex()
                Return tmp_cod
            End Get
        End Property

        Public ReadOnly Property LinkPolicy() As Short
            Get
                btd_mtx.WaitOne()
                Dim tmp_lp As Short : tmp_lp = link_policy
                btd_mtx.ReleaseMutex()
                Return tmp_lp
            End Get
        End Property

        ''' <summary>
        ''' MasterSlaveSwitch, HoldMode, SniffMode and ParkMode each test one bit of LinkPolicy: 1,
        ''' 2, 4 and 8 in turn.
        ''' </summary>
        Public ReadOnly Property MasterSlaveSwitch() As Boolean
            Get
                Return (LinkPolicy And 1) <> 0
            End Get
        End Property

        Public ReadOnly Property HoldMode() As Boolean
            Get
                Return (LinkPolicy And 2) <> 0
            End Get
        End Property

        Public ReadOnly Property SniffMode() As Boolean
            Get
                Return (LinkPolicy And 4) <> 0
            End Get
        End Property

        Public ReadOnly Property ParkMode() As Boolean
            Get
                Return (LinkPolicy And 8) <> 0
            End Get
        End Property

        ''' <summary>
        ''' Queried live on every read. A failed call or an exception yields BTR_UNKNOWN.
        ''' </summary>
        Public ReadOnly Property Role() As BT_ROLE
            Get
                Dim r As Short
                Dim ret As BT_ROLE : ret = BT_ROLE.BTR_UNKNOWN
                Try
                    If BthGetRole(init_data.ba, r) = 0 Then ret = CType(CType(r, Byte), BT_ROLE)
                Catch ex As Exception
                End Try
                Return ret
            End Get
        End Property
        ''' <summary>
        ''' Master maps to 0 and slave to 1. Any other role does nothing, and errors from the stack
        ''' call are swallowed.
        ''' </summary>
        Public Sub SwitchRole(ByVal Role As BT_ROLE)
            Select Case Role
                Case BT_ROLE.BTR_MASTER
                    Try
                        BthSwitchRole(init_data.ba, 0)
                    Catch ex As Exception
                    End Try
                Case BT_ROLE.BTR_SLAVE
                    Try
                        BthSwitchRole(init_data.ba, 1)
                    Catch ex As Exception
                    End Try
            End Select
        End Sub

        ''' <summary>
        ''' The old PIN is revoked first, so an empty string leaves the device with no PIN set.
        ''' ASCIIEncoding turns characters outside ASCII into '?'. The encoder is Static, so one
        ''' instance is shared by all calls.
        ''' </summary>
        Friend Sub SetPINNoSave(ByVal Value As String)
            BthRevokePIN(init_data.ba)
            Static ascii As New System.Text.ASCIIEncoding
            dev_pin = ascii.GetBytes(Value)
            Dim dev_pin_len As Integer : dev_pin_len = dev_pin.Length
            If dev_pin_len > 0 Then
                BthSetPIN(init_data.ba, dev_pin_len, dev_pin)
            End If
        End Sub

    End Class

    Public Class BluetoothService
    End Class

    Public Class BluetoothServiceCollection

    End Class

    Public Structure BASEBAND_CONNECTION
        Public hConnection As Integer
        Public dummy As Int32
        Public baAddress As BT_ADDR
        Public cDataPacketsPending As Int32
        Public Flags As Int32
        ''' <summary>
        ''' Resolves the address through UserDevices.UpdateDeviceInRange to show a name, giving
        ''' output such as "name, C:5, F:1A" with the flags in hex.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim d As BluetoothDevice : d = UserDevices.UpdateDeviceInRange(baAddress)
            Return d.Name & ", C:" & hConnection.ToString & ", F:" & Hex(Flags)
        End Function
    End Structure
End Class
