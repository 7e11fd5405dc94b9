Option Strict Off
Option Explicit On

Partial Public Class BluetoothEx
    ''' <summary>
    ''' Status and reason values posted with UM_HID_STATUS_CHANGED. The status is read back as a
    ''' HID_STATE, so each status equals its state.
    ''' </summary>
    Private Const HID_STATUS_INIT_OK As Integer = 0
    Private Const HID_STATUS_CONNECTED As Integer = HID_STATE.HS_CONNECTED
    Private Const HID_STATUS_DISCONNECTED As Integer = HID_STATE.HS_DISCONNECTED
    Private Const HID_STATUS_INIT_ERROR As Integer = HID_STATE.HS_SDP_QUERY_FAILED
    Private Const HID_STATUS_CONNECT_ERROR As Integer = HID_STATE.HS_CONNECT_FAILED
    Private Const HID_STATUS_DISCONNECT_ERROR As Integer = HID_STATE.HS_DISCONNECT_FAILED

    ''' <summary>
    ''' The 128-bit UUID of a 16-bit service class: 0000xxxx-0000-1000-8000-00805F9B34FB.
    ''' </summary>
    Friend Shared Function ServiceGuid(ByVal Service As ServiceTypes) As Guid
        Return New Guid(CInt(Service), 0, &H1000, &H80, 0, 0, &H80, &H5F, &H9B, &H34, &HFB)
    End Function

    ''' <summary>
    ''' Creates a client port to the remote device's service, found by its UUID. Ports take the
    ''' same slots as in the channel form of CreatePort.
    ''' </summary>
    Public Shared Function CreatePort(ByVal PortNumber As Int32, ByVal Service As ServiceTypes, ByVal RemoteDevice As BluetoothDevice, Optional ByVal RemoteDCB As Boolean = True, Optional ByVal Prefix As String = "COM") As Boolean
        If PortNumber > 9 Then PortNumber = 9
        Dim params As New PORTEMUPortParams
        If RemoteDevice IsNot Nothing Then params.device = RemoteDevice.Address
        params.uuidService = ServiceGuid(Service)
        params.uiportflags = If(RemoteDCB, 1, 0)
        Dim h As IntPtr = RegisterCOMPort(Prefix, PortNumber, "btd.dll", params)
        If h.ToInt32() = 0 Then Return False
        COMPortHandles(PortNumber + If(Prefix = SPP_ALT_PREFIX, 10, 0)) = h
        Return True
    End Function

    ''' <summary>
    ''' Removes a port made by CreatePort. A slot without a port is left alone.
    ''' </summary>
    Public Shared Function DestroyPort(ByVal PortNumber As Int32, Optional ByVal Prefix As String = "COM") As Boolean
        If PortNumber > 9 Then PortNumber = 9
        Dim slot As Integer = PortNumber + If(Prefix = SPP_ALT_PREFIX, 10, 0)
        If COMPortHandles(slot).ToInt32() = 0 Then Return False
        DeregisterDevice(COMPortHandles(slot))
        COMPortHandles(slot) = IntPtr.Zero
        Return True
    End Function
End Class
