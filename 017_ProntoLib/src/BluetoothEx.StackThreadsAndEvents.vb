' Brings the Bluetooth stack up and down on a background thread, runs device inquiry, and relays
' stack notifications through the shared window object sw. UIThread powers the hardware and waits
' for the stack. It then installs an authentication event and forwards each pending PIN request to
' sw.Hwnd until UIThreadRunning is cleared, and finally tears everything down and posts a status
' of 0. InquiryThread and BTNotifProc also report only by messages to sw.Hwnd. The sw_ handlers
' re-raise sw's events unchanged as this class's shared events. inq_mtx guards inq_buff while an
' inquiry fills it.
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.WindowsCE.Forms
Imports OpenNETCF

Partial Public Class BluetoothEx

#Region "Stack up and down"    ' Stack up and down

    ''' <summary>
    ''' Polls IsBluetoothRunning every 100 ms. The loop leaves at w = 100 before checking, so there
    ''' are at most 99 checks, about 9.9 s. It stops early if UIThreadRunning goes false, and in
    ''' that case started stays False.
    ''' </summary>
    Private Shared Sub UIThread()
        StartBluetoothHardware()
        Dim w As Integer
        Dim started As Boolean = False
        For w = 1 To 100
            If Not UIThreadRunning Or w = 100 Then Exit For
            If IsBluetoothRunning() Then
                started = True
                Exit For
            End If
            Thread.Sleep(100)
        Next

        If started Then
            ' Removes the service registration returned by GetServiceHandle for "BTS1:" before the
            ' PIN handler is installed; the 100 ms pause follows that removal.
            DeregisterService(GetServiceHandle("BTS1:", 0, 0))
            Thread.Sleep(100)

            ' BthSetSecurityUI returns 0 on success. Only then is status 1 posted and the PIN loop
            ' entered, with timeouts of 60 s and 120 s given in milliseconds.
            If BthSetSecurityUI(evAuthReq, 60000, 120000) = 0 Then
                PostMsg(sw.Hwnd, UM_BLUETOOTH_STATUS, New IntPtr(1), New IntPtr(0))
                Do
                    ' The wait has no timeout. To end this thread, a caller must clear
                    ' UIThreadRunning and then signal evAuthReq, or the thread stays blocked here.
                    WaitForSingleObject(evAuthReq, INFINITE)
                    If Not UIThreadRunning Then Exit Do
                    Dim addr As New BluetoothEx.BT_ADDR
                    ' Drains every queued PIN request before waiting again. Each address is passed
                    ' as SAP in wParam and NAP in lParam, so the receiver must rebuild the address
                    ' from both.
                    Do While BthGetPINRequest(addr) = 0
                        PostMsg(sw.Hwnd, UM_AUTHENTICATION_REQUEST, New IntPtr(addr.SAP), New IntPtr(addr.NAP))
                    Loop
                Loop
                ' Unregisters the security UI before evAuthReq is closed below, so the stack no
                ' longer holds the event handle.
                BthSetSecurityUI(New IntPtr(0), 0, 0)
            End If
        End If
        ' Runs on every path, including a failed start, so the handle is always released and
        ' zeroed.
        CloseHandle(evAuthReq)
        evAuthReq = IntPtr.Zero

        StopBluetoothHardware()

        ' Status 0 is posted whether startup succeeded or not, and thUI is cleared so a new UI
        ' thread can be started.
        PostMsg(sw.Hwnd, UM_BLUETOOTH_STATUS, New IntPtr(0), New IntPtr(0))
        thUI = Nothing
    End Sub


#End Region    ' Stack up and down

#Region "Bluetooth status"    ' Bluetooth status

    Public Shared Sub InquiryThread()
        ' Holds inq_mtx while BthPerformInquiry writes inq_buff. The mutex is released before the
        ' end message so the receiver can lock it to read the results.
        inq_mtx.WaitOne()
        Dim count As Integer
        BthPerformInquiry(10390323, 5, 0, 1536, count, inq_buff)
        inq_mtx.ReleaseMutex()
        ' count carries the number of responses the inquiry returned, passed as wParam.
        SendMsg(sw.Hwnd, UM_INQUIRY_END, New IntPtr(count), IntPtr.Zero)
        thInquiry = Nothing
    End Sub

    ''' <summary>
    ''' Has no exit path. Each signal of BTEvMsgQ becomes one UM_BT_NOTIFICATION; any other wait
    ''' result is ignored and the wait repeats.
    ''' </summary>
    Private Shared Sub BTNotifProc()
        While True
            Dim rv As Integer = WaitForSingleObject(BTEvMsgQ, INFINITE)
            If rv = WAIT_OBJECT_0 Then
                SendMsg(sw.Hwnd, UM_BT_NOTIFICATION, IntPtr.Zero, IntPtr.Zero)
            End If
        End While
    End Sub

    ''' <summary>
    ''' These handlers forward sw's events unchanged, so subscribers only see events that sw raised.
    ''' </summary>
    Private Shared Sub sw_OnBluetoothStatus(ByVal Running As Boolean) Handles sw.OnBluetoothStatus
        RaiseEvent OnBluetoothStatus(Running)
    End Sub

#End Region    ' Bluetooth status

#Region "SyncWindow Event Handlers"


    Private Shared Sub sw_OnDeviceServicesAvailable(ByVal Device As BluetoothDevice) Handles sw.OnDeviceServicesAvailable
        RaiseEvent OnDeviceServicesAvailable(Device)
    End Sub

    Private Shared Sub sw_OnBeginUpdateDeviceData() Handles sw.OnBeginUpdateDeviceData
        RaiseEvent OnBeginUpdateDeviceData()
    End Sub

    Private Shared Sub sw_OnDeviceDataUpdated(ByVal Device As BluetoothDevice) Handles sw.OnDeviceDataUpdated
        RaiseEvent OnDeviceDataUpdated(Device)
    End Sub

    Private Shared Sub sw_OnUpdateDeviceDataEnd() Handles sw.OnUpdateDeviceDataEnd
        RaiseEvent OnUpdateDeviceDataEnd()
    End Sub

    Private Shared Sub sw_OnPairingRequest(ByVal Device As BluetoothDevice) Handles sw.OnPairingRequest
        RaiseEvent OnPairingRequest(Device)
    End Sub

    Private Shared Sub sw_OnPairingResult(ByVal Device As BluetoothDevice, ByVal Successfull As Boolean) Handles sw.OnPairingResult
        RaiseEvent OnPairingResult(Device, Successfull)
    End Sub

    Private Shared Sub sw_OnDiscoverDevicesEnd(ByVal DeviceCount As Integer) Handles sw.OnDiscoverDevicesEnd
        RaiseEvent OnDiscoverDevicesEnd(DeviceCount)
    End Sub

    Private Shared Sub sw_OnPANAdapterTypeChanged(ByVal AdapterType As String) Handles sw.OnPANAdapterTypeChanged
        RaiseEvent OnPANAdapterTypeChanged(AdapterType)
    End Sub

    Private Shared Sub sw_OnPANStatusChanged(ByVal Status As BluetoothEx.PAN_STATE) Handles sw.OnPANStatusChanged
        RaiseEvent OnPANStatusChanged(Status)
    End Sub

    Private Shared Sub sw_OnHIDStatusChanged(ByVal Status As BluetoothEx.HID_STATE, ByVal Reason As Integer) Handles sw.OnHIDStatusChanged
        RaiseEvent OnHIDStatusChanged(Status, Reason)
    End Sub

    Private Shared Sub sw_OnAVDTPStateChanged(ByVal Device As BluetoothDevice, ByVal State As BluetoothEx.AVDTP_STATE) Handles sw.OnAVDTPStateChanged
        RaiseEvent OnAVDTPStateChanged(Device, State)
    End Sub

    Private Shared Sub sw_OnCodeOfDeviceChanged(ByVal COD As Integer) Handles sw.OnCodeOfDeviceChanged
        RaiseEvent OnCodeOfDeviceChanged(COD)
    End Sub

    Private Shared Sub sw_OnConnection(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Short, ByVal LinkType As BluetoothEx.BT_LINK_TYPE, ByVal Encrypted As Boolean) Handles sw.OnConnection
        RaiseEvent OnConnection(Device, ConnectionHandle, LinkType, Encrypted)
    End Sub

    Private Shared Sub sw_OnDisconnection(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Short, ByVal Reason As Byte) Handles sw.OnDisconnection
        RaiseEvent OnDisconnection(Device, ConnectionHandle, Reason)
    End Sub

    Private Shared Sub sw_OnIdentityChanged(ByVal Name As String) Handles sw.OnIdentityChanged
        RaiseEvent OnIdentityChanged(Name)
    End Sub

    Private Shared Sub sw_OnLinkKeyNotify(ByVal Device As BluetoothDevice, ByVal LinkKey() As Byte, ByVal KeyType As Byte) Handles sw.OnLinkKeyNotify
        RaiseEvent OnLinkKeyNotify(Device, LinkKey, KeyType)
    End Sub

    Private Shared Sub sw_OnLinkKeyRevoked(ByVal Device As BluetoothDevice, ByVal LinkKey() As Byte, ByVal KeyType As Byte) Handles sw.OnLinkKeyRevoked
        RaiseEvent OnLinkKeyRevoked(Device, LinkKey, KeyType)
    End Sub

    Private Shared Sub sw_OnPageTimeoutChanged(ByVal Timeout As Integer) Handles sw.OnPageTimeoutChanged
        RaiseEvent OnPageTimeoutChanged(Timeout)
    End Sub

    Private Shared Sub sw_OnPANNumberOfPeersChanged(ByVal NoOfPeersConnected As Integer) Handles sw.OnPANNumberOfPeersChanged
        RaiseEvent OnPANNumberOfPeersChanged(NoOfPeersConnected)
    End Sub

    Private Shared Sub sw_OnPowerModeChange(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Short, ByVal PowerMode As BluetoothEx.BT_MODE, ByVal PowerModeInterval As Integer) Handles sw.OnPowerModeChange
        RaiseEvent OnPowerModeChange(Device, ConnectionHandle, PowerMode, PowerModeInterval)
    End Sub

    Private Shared Sub sw_OnRoleSwitch(ByVal Device As BluetoothDevice, ByVal Role As BluetoothEx.BT_ROLE) Handles sw.OnRoleSwitch
        RaiseEvent OnRoleSwitch(Device, Role)
    End Sub

    Private Shared Sub sw_OnStackDown() Handles sw.OnStackDown
        RaiseEvent OnStackDown()
    End Sub

    Private Shared Sub sw_OnStackUp() Handles sw.OnStackUp
        RaiseEvent OnStackUp()
    End Sub

#End Region    ' SyncWindow Event Handlers

#Region "Turn BT on or off"


    ''' <summary>
    ''' Sends the start IOCTL with no buffers. A nonzero return from DeviceIoControl4 maps to True.
    ''' </summary>
    Public Shared Function StartBluetoothServices() As Boolean
        Return DeviceIoControl4(BTDriver, IOCTL_SERVICE_START, 0, _
                    0, 0, 0, 0, 0) <> 0
    End Function

    Public Shared Function StopBluetoothServices() As Boolean
        Return DeviceIoControl4(BTDriver, IOCTL_SERVICE_STOP, 0, _
                    0, 0, 0, 0, 0) <> 0
    End Function

    ''' <summary>
    ''' Power is applied first and given 100 ms before the start IOCTL is sent with the "card"
    ''' input. The result reflects only the IOCTL, not BTHPower.
    ''' </summary>
    Public Shared Function StartBluetoothHardware() As Boolean
        BTHPower(&H1)
        Sleep(100)
        Dim dwBytesReturned As Integer
        Dim rv As Boolean = False
        rv = DeviceIoControl(BTDriver, IOCTL_SERVICE_START, _
                                    "card", 10, _
                                          "", 0, dwBytesReturned, 0) <> 0
        Return rv
    End Function

    ''' <summary>
    ''' Runs in the reverse order of StartBluetoothHardware: the service is stopped first, then
    ''' power is cut. Power is cut even if the IOCTL fails, and rv reports only the IOCTL.
    ''' </summary>
    Public Shared Function StopBluetoothHardware() As Boolean

        Dim dwBytesReturned As Integer
        Dim rv As Boolean
        rv = DeviceIoControl(BTDriver, IOCTL_SERVICE_STOP, _
                        "card", 10, _
                        "", 0, dwBytesReturned, 0) <> 0
        BTHPower(0)

        Return rv

    End Function

#End Region    'Turn BT on or off

#Region "Start/Stop remarkable devices"

    ''' <summary>
    ''' Re-applies each known device's stored PIN through SetPINNoSave, so the stored values are
    ''' only applied and not saved again.
    ''' </summary>
    Friend Shared Sub StartRemarkableDevices()
        For Each d As BluetoothDevice In BluetoothEx.Devices.Values
            d.SetPINNoSave(d.PIN)
        Next
    End Sub

    Friend Shared Sub StopRemarkableDevices()
    End Sub

#End Region 'Start/Stop remarkable devices

End Class 'BluetoothEx
