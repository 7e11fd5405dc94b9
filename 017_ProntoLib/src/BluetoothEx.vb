' Declares the raw material a Bluetooth wrapper class works with: native constants, shared events,
' shared device and thread state, and platform-invoke signatures into coredll, btdrt and
' ProntoHelpers. Everything is Shared, so one copy serves the whole process. Native handles are
' held as IntPtr fields and pass between the matching create, open, register or activate calls and
' their close, deregister, stop or deactivate counterparts. Several native functions are declared
' more than once under different names, each one marshalling its buffers in a different way.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Collections


Partial Public Class BluetoothEx
    ''' <summary>
    ''' As an Integer literal, &amp;H80000000 is -2147483648, so the sign bit alone carries the
    ''' read-access flag.
    ''' </summary>
    Private Const GENERIC_READ As Integer = &H80000000 'Value for the dwDesiredAccess parameter
    Private Const GENERIC_WRITE As Integer = &H40000000 'Value for the dwDesiredAccess parameter
    ''' <summary>
    ''' Used as CreateFile's creation disposition, so opening fails if the device name is not
    ''' already registered.
    ''' </summary>
    Private Const OPEN_EXISTING As Integer = &H3 'Value for the dwCreationDispostion parameter

    ''' <summary>
    ''' The share flags are separate bits, so combining both with Or gives &amp;H3.
    ''' </summary>
    Private Const FILE_SHARE_READ As Integer = &H1
    Private Const FILE_SHARE_WRITE As Integer = &H2

    ''' <summary>
    ''' Negated hex, so the value is -1, the handle value CreateFile returns on failure; compare it
    ''' against the IntPtr result converted to Integer.
    ''' </summary>
    Private Const INVALID_HANDLE_VALUE As Integer = -&H1

    ''' <summary>
    ''' Results WaitForSingleObject can return; a wait on a single handle signals success with
    ''' WAIT_OBJECT_0.
    ''' </summary>
    Private Const WAIT_OBJECT_0 As Integer = 0
    Private Const WAIT_ABANDONED As Integer = &H80
    ''' <summary>
    ''' Has the same value as WAIT_ABANDONED, so both names match the same result.
    ''' </summary>
    Private Const WAIT_ABANDONED_0 As Integer = &H80
    Private Const WAIT_TIMEOUT As Integer = &H102
    ''' <summary>
    ''' An unsuffixed &amp;HFFFFFFFF is Integer -1 in VB, so WAIT_FAILED and INFINITE are equal;
    ''' which meaning applies depends on whether the value goes into a wait or comes back from one.
    ''' </summary>
    Private Const WAIT_FAILED As Integer = &HFFFFFFFF
    Private Const INFINITE As Integer = &HFFFFFFFF

    ''' <summary>
    ''' Control codes sent through DeviceIoControl to a service handle. The SERVICE_STATE values
    ''' below are the states such a status query can report.
    ''' </summary>
    Private Const IOCTL_SERVICE_START As Integer = &H1040004
    Private Const IOCTL_SERVICE_STOP As Integer = &H1040008
    Private Const IOCTL_SERVICE_REFRESH As Integer = &H104000C
    Private Const IOCTL_SERVICE_STATUS As Integer = &H1040020

    ''' <summary>
    ''' These are the encoded form of control codes, unlike the small ordinals that follow.
    ''' </summary>
    Private Const IOCTL_BLUETOOTH_GET_RFCOMM_CHANNEL As Integer = &H1B0060
    Private Const IOCTL_BLUETOOTH_GET_PEER_DEVICE As Integer = &H1B0064

    ''' <summary>
    ''' Small ordinal codes from 1 to 5; they are not encoded like the &amp;H-form control codes
    ''' above.
    ''' </summary>
    Private Const BTHHID_IOCTL_HIDConnect As Integer = 1
    Private Const BTHHID_IOCTL_HIDVerify As Integer = 2
    Private Const BTHHID_IOCTL_HIDDisconnect As Integer = 3
    Private Const BTHHID_IOCTL_HidSendControl As Integer = 4
    Private Const BTHHID_IOCTL_HidSendInterrupt As Integer = 5

    ''' <summary>
    ''' Ordinal codes 1 to 10. The open-control code comes last, at 10, not beside the close-control
    ''' code at 3.
    ''' </summary>
    Private Const IOCTL_AG_OPEN_AUDIO As Integer = 1
    Private Const IOCTL_AG_CLOSE_AUDIO As Integer = 2
    Private Const IOCTL_AG_CLOSE_CONTROL As Integer = 3
    Private Const IOCTL_AG_SET_SPEAKER_VOL As Integer = 4
    Private Const IOCTL_AG_SET_MIC_VOL As Integer = 5
    Private Const IOCTL_AG_GET_SPEAKER_VOL As Integer = 6
    Private Const IOCTL_AG_GET_MIC_VOL As Integer = 7
    Private Const IOCTL_AG_GET_POWER_MODE As Integer = 8
    Private Const IOCTL_AG_SET_POWER_MODE As Integer = 9
    Private Const IOCTL_AG_OPEN_CONTROL As Integer = 10

    ''' <summary>
    ''' UNKNOWN is -1, so it lies outside the 0 to 5 range of reported states.
    ''' </summary>
    Private Const SERVICE_STATE_OFF As Integer = 0
    Private Const SERVICE_STATE_ON As Integer = 1
    Private Const SERVICE_STATE_STARTING_UP As Integer = 2
    Private Const SERVICE_STATE_SHUTTING_DOWN As Integer = 3
    Private Const SERVICE_STATE_UNLOADING As Integer = 4
    Private Const SERVICE_STATE_UNINITIALIZED As Integer = 5
    Private Const SERVICE_STATE_UNKNOWN As Integer = -1

    ''' <summary>
    ''' Single-bit flags combined with Or. For example, AUTHENTICATE Or ENCRYPT gives &amp;HC.
    ''' </summary>
    Private Const RFCOMM_PORT_FLAGS_REMOTE_DCB As Integer = &H1
    Private Const RFCOMM_PORT_FLAGS_KEEP_DCD As Integer = &H2
    Private Const RFCOMM_PORT_FLAGS_AUTHENTICATE As Integer = &H4
    Private Const RFCOMM_PORT_FLAGS_ENCRYPT As Integer = &H8

    ''' <summary>
    ''' Win32 error codes to compare with what GetLastError returns after a failed call.
    ''' </summary>
    Private Const ERROR_SUCCESS As Integer = &H0
    Private Const ERROR_ACCESS_DENIED As Integer = &H5
    Private Const ERROR_ALREADY_ASSIGNED As Integer = &H55
    Private Const ERROR_INVALID_PARAMETER As Integer = &H57
    Private Const ERROR_SERVICE_DOES_NOT_EXIST As Integer = &H424
    Private Const ERROR_SERVICE_NOT_ACTIVE As Integer = &H426
    Private Const ERROR_SERVICE_ALREADY_RUNNING As Integer = &H420
    Private Const ERROR_SERVER_SHUTDOWN_IN_PROGRESS As Integer = &H4E7

    ''' <summary>
    ''' The func argument of EventModify picks pulse, reset or set on an event handle.
    ''' </summary>
    Private Const EVENT_PULSE As Integer = 1
    Private Const EVENT_RESET As Integer = 2
    Private Const EVENT_SET As Integer = 3

    ''' <summary>
    ''' Private window messages starting at &amp;H400, the WM_USER base, so they do not clash with
    ''' system messages; most of them are spaced &amp;H10 apart.
    ''' </summary>
    Private Const UM_BLUETOOTH_STATUS As Integer = &H400
    Private Const UM_INQUIRY_END As Integer = &H410
    Private Const UM_AUTHENTICATION_REQUEST As Integer = &H420

    ''' <summary>
    ''' Three messages that bracket a device-data update: begin, data available, complete.
    ''' </summary>
    Private Const UM_BEGIN_UPDATE_DEVICE_DATA As Integer = &H430
    Private Const UM_DEVICE_DATA_AVAILABLE As Integer = &H440
    Private Const UM_UPDATE_DEVICE_DATA_COMPLETE As Integer = &H450

    Private Const UM_DEVICE_SERVICES_AVAILABLE As Integer = &H460
    Private Const UM_PAN_ADAPTER_TYPE_CHANGED As Integer = &H470
    Private Const UM_PAN_STATUS_CHANGED As Integer = &H480
    Private Const UM_HID_STATUS_CHANGED As Integer = &H490

    ''' <summary>
    ''' Skips to &amp;H500, leaving &amp;H490 as the last of the status messages.
    ''' </summary>
    Private Const UM_PAIRING_RESULT_AVAILABLE As Integer = &H500

    ''' <summary>
    ''' Set well above the other messages at &amp;H1000.
    ''' </summary>
    Private Const UM_BT_NOTIFICATION As Integer = &H1000


#Region " Event Handlers "
    ''' <summary>
    ''' Shared events: handlers attach to the class itself, not to an instance, and stay referenced
    ''' until removed with RemoveHandler.
    ''' </summary>
    Public Shared Event OnBluetoothStatus As OnBluetoothStatusEventHandler
    ''' <summary>
    ''' Raised through the same shared mechanism. A handler left attached keeps its object reachable
    ''' for the life of the process.
    ''' </summary>
    Public Shared Event OnDiscoverDevicesEnd As OnDiscoverDevicesEndEventHandler

    ''' <summary>
    ''' Pairing is reported in two steps, a request and then a separate result.
    ''' </summary>
    Public Shared Event OnPairingRequest As OnPairingRequestEventHandler
    Public Shared Event OnPairingResult As OnPairingResultEventHandler

    Public Shared Event OnDeviceServicesAvailable As OnDeviceServicesAvailableEventHandler

    ''' <summary>
    ''' Begin, per-device update and end events run alongside the three UM_ device-data messages.
    ''' </summary>
    Public Shared Event OnBeginUpdateDeviceData As OnBeginUpdateDeviceDataEventHandler
    Public Shared Event OnDeviceDataUpdated As OnDeviceDataUpdatedEventHandler
    Public Shared Event OnUpdateDeviceDataEnd As OnUpdateDeviceDataEndEventHandler

    Public Shared Event OnPANAdapterTypeChanged As OnPANAdapterTypeChangedEventHandler
    Public Shared Event OnPANStatusChanged As OnPANStatusChangedEventHandler

    Public Shared Event OnHIDStatusChanged As OnHIDStatusChangedEventHandler

    ' -Notifications EventHandlers
    Public Shared Event OnIdentityChanged As OnIdentityChangedEventHandler

    ' -Device Status
    Public Shared Event OnCodeOfDeviceChanged As OnCodeOfDeviceChangedEventHandler

    ' -Stack Status
    Public Shared Event OnStackUp As OnStackUpEventHandler
    ''' <summary>
    ''' Pairs with OnStackUp.
    ''' </summary>
    Public Shared Event OnStackDown As OnStackDownEventHandler

    ' -Connection Status
    Public Shared Event OnConnection As OnConnectionEventHandler
    ''' <summary>
    ''' Pairs with OnConnection.
    ''' </summary>
    Public Shared Event OnDisconnection As OnDisconnectionEventHandler
    Public Shared Event OnRoleSwitch As OnRoleSwitchEventHandler
    Public Shared Event OnPowerModeChange As OnPowerModeChangeEventHandler

    ' -Authentication and Encryption
    Public Shared Event OnLinkKeyNotify As OnLinkKeyNotifyEventHandler
    ''' <summary>
    ''' Pairs with OnLinkKeyNotify.
    ''' </summary>
    Public Shared Event OnLinkKeyRevoked As OnLinkKeyRevokedEventHandler

    Public Shared Event OnPageTimeoutChanged As OnPageTimeoutChangedEventHandler

    Public Shared Event OnPANNumberOfPeersChanged As OnPANNumberOfPeersChangedEventHandler

    Public Shared Event OnAVDTPStateChanged As OnAVDTPStateChangedEventHandler
#End Region


#Region " Constants "
    ''' <summary>
    ''' A three-character string, the prefix form that RegisterDevice's Type argument takes.
    ''' </summary>
    Public Const SPP_ALT_PREFIX As String = "BSP"

    ''' <summary>
    ''' Public numbers for serial-port use.
    ''' </summary>
    Public Const SPP_EXT_BRAILLE_PORT As Integer = 1
    Public Const SPP_GPS_PORT As Integer = 2
    Public Const SPP_BRAILLE_SERVER_PORT As Integer = 6
    ''' <summary>
    ''' The only entry here named as a channel rather than a port. It is 11, not 6, so the two
    ''' braille values must not be swapped.
    ''' </summary>
    Public Const SPP_BRAILLE_SERVER_CHANNEL As Integer = 11
    Public Const SPP_DIAL_UP_PORT As Integer = 7
    Public Const SPP_ACTIVE_SYNC_PORT As Integer = 8
#End Region


#Region " Shared Variables "
    ''' <summary>
    ''' WithEvents on a Shared field means any Handles clauses move to each new object assigned
    ''' here. Assigning Nothing detaches them.
    ''' </summary>
    Friend Shared WithEvents sw As SyncWindow

    Private Shared UserConfig As XMLCfgFile

    ''' <summary>
    ''' Holds a native handle; IntPtr.Zero means nothing has been opened yet.
    ''' </summary>
    Private Shared BTDriver As IntPtr
    Private Shared thUI As Thread
    ''' <summary>
    ''' A shared flag read and written across threads with no lock shown, so it pairs with thUI only
    ''' by convention.
    ''' </summary>
    Private Shared UIThreadRunning As Boolean
    ''' <summary>
    ''' One collection shared by all callers.
    ''' </summary>
    Private Shared UserDevices As BluetoothDeviceCollection

    ''' <summary>
    ''' An event handle of the kind BthSetSecurityUI takes as hEvent.
    ''' </summary>
    Private Shared evAuthReq As IntPtr

    Private Shared thInquiry As Thread
#End Region


#Region " Private Variables "
    ''' <summary>
    ''' Caps the inquiry buffer. It fits in the Byte num_responses argument of BthPerformInquiry,
    ''' whose limit is 255.
    ''' </summary>
    Private Const MAX_BT_DEVICES As Integer = 64
    ''' <summary>
    ''' A named mutex guards inquiries, and a separate counter and mutex guard device updates.
    ''' </summary>
    Private Shared inq_mtx As Mutex
    Private Shared dev_upd_cnt As Integer
    Private Shared dev_upd_mtx As Mutex

    ''' <summary>
    ''' One shared slot per device role, so each role can hold only one device at a time.
    ''' </summary>
    Private Shared BTAudioDevice As BluetoothDevice
    Private Shared ASDevice As BluetoothDevice
    Private Shared DUNDevice As BluetoothDevice
    Private Shared BrlDevice As BluetoothDevice
    Private Shared GPSDev As BluetoothDevice
    Private Shared RFIDDev As BluetoothDevice

    Private Shared PANDev As BluetoothDevice

    ''' <summary>
    ''' Also WithEvents, so assigning a new NDIS object rewires any Handles clauses to it.
    ''' </summary>
    Friend Shared WithEvents nd As NDIS

    Private Shared HIDDev As BluetoothDevice
#End Region


#Region " Threading Declarations "
    ''' <summary>
    ''' Message-queue handle from CreateMsgQueue. It must exist before it can be passed to
    ''' RequestBluetoothNotifications.
    ''' </summary>
    Private Shared BTEvMsgQ As IntPtr
    ''' <summary>
    ''' Handle returned by RequestBluetoothNotifications, to be passed later to
    ''' StopBluetoothNotifications.
    ''' </summary>
    Private Shared BTNotif As IntPtr
    ''' <summary>
    ''' Thread field that goes with the notification queue.
    ''' </summary>
    Private Shared thBTNotif As Thread

    ''' <summary>
    ''' Paths relative to a registry root. ActivateDeviceEx takes a registry key path as its first
    ''' argument.
    ''' </summary>
    Private Const HID_CLIENT_REGKEY_SZ As String = "Software\Microsoft\Bluetooth\Hid\Hid_Class"
    Private Const HID_REGKEY_SZ As String = "Software\Microsoft\Bluetooth\Hid\Instance"

    ''' <summary>
    ''' Native handles stored as IntPtr.
    ''' </summary>
    Private Shared bt_hid_dev As IntPtr
    Private Shared bt_hid_drv As IntPtr
    ''' <summary>
    ''' A single current HID device, shared by the whole process.
    ''' </summary>
    Private Shared curr_hid_device As BluetoothDevice
#End Region


#Region " Bluetooth ToolSet Declarations "

#End Region


#Region " P/Invoke Declarations "
    ' Miscellaneous
    Private Declare Function BTHDoSdp Lib "ProntoHelpers" (ByVal DeviceClass As BTENUM_DEVICE_CLASS, ByRef DeviceAddress As BT_ADDR, ByRef Channel As Byte, ByRef SdpRecord As IntPtr, ByRef SdpRecordLength As Integer, ByRef DeviceSubClass As Integer, ByRef ServiceId As Guid) As Integer

    ''' <summary>
    ''' An SDP record travels as a native pointer plus a byte length. BTHDoSdp fills both ByRef;
    ''' this function and BTHConnectHID take them back ByVal.
    ''' </summary>
    Private Declare Function BTHUpdateHidRegistry Lib "ProntoHelpers" (ByVal DeviceClass As BTENUM_DEVICE_CLASS, ByRef DeviceAddress As BT_ADDR, ByVal Active As Integer, ByVal Authenticated As Integer, ByVal Encrypted As Integer, ByVal DeviceSubClass As Integer, ByVal SdpRecord As IntPtr, ByVal SdpRecordLength As Integer) As Integer

    ''' <summary>
    ''' Takes the same IntPtr form of SDP record pointer.
    ''' </summary>
    Private Declare Function BTHFreeSdpRecord Lib "ProntoHelpers" (ByVal SdpRecord As IntPtr) As Integer

    ''' <summary>
    ''' Declared as a Sub, so any native return value is dropped.
    ''' </summary>
    Private Declare Sub BTHPower Lib "ProntoHelpers" (ByVal State As Integer)

    ' Coredll
    Private Declare Function RegisterWindowMessage Lib "coredll" (ByVal MessageName As String) As Integer
    ''' <summary>
    ''' PostMessage queues the message and returns at once. SendMessage below waits until the window
    ''' has handled it, so calling it from the thread that owns the window's message loop cannot
    ''' deadlock there.
    ''' </summary>
    Private Declare Function PostMsg Lib "coredll" Alias "PostMessage" (ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByVal lparam As IntPtr) As Integer

    ''' <summary>
    ''' This is the only Public declaration here; the others are Private.
    ''' </summary>
    Public Declare Function SendMsg Lib "coredll" Alias "SendMessage" (ByVal hWnd As IntPtr, ByVal nMsg As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    ''' <summary>
    ''' Aliases RegisterDevice, with the port parameters passed ByRef as a structure.
    ''' </summary>
    Private Declare Function RegisterCOMPort Lib "coredll" Alias "RegisterDevice" (ByVal Type As String, ByVal Index As Integer, ByVal Library As String, ByRef PortParam As PORTEMUPortParams) As IntPtr

    Private Declare Function DeregisterDevice Lib "coredll" (ByVal Handle As IntPtr) As Integer

    ''' <summary>
    ''' SecurityAttributes and hTemplateFile are declared as Integer, so pass 0.
    ''' </summary>
    Private Declare Function CreateFile Lib "coredll" (ByVal FileName As String, ByVal DesiredAccess As Integer, ByVal ShareMode As Integer, ByVal SecurityAttributes As Integer, ByVal CreationDispostion As Integer, ByVal FlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr

    Private Declare Function CloseHandle Lib "coredll" (ByVal Handle As IntPtr) As Integer

    ''' <summary>
    ''' Declare statements in VB imply SetLastError.
    ''' </summary>
    Private Declare Function GetLastError Lib "coredll" () As Integer

    ''' <summary>
    ''' Both buffers are passed as Strings, for text input and output.
    ''' </summary>
    Private Declare Function DeviceIoControl Lib "coredll" (ByVal Device As IntPtr, ByVal IoControlCode As Integer, ByVal InBuff As String, ByVal InBuffSize As Integer, ByVal OutBuff As String, ByVal OutBuffSize As Integer, ByRef BytesReturned As Integer, ByVal Overlapped As Integer) As Integer

    ''' <summary>
    ''' Takes a String input and returns one Integer output through ByRef, so OutBuffSize is the
    ''' byte size of that Integer, which is 4.
    ''' </summary>
    Private Declare Function DeviceIoControl2 Lib "coredll" Alias "DeviceIoControl" (ByVal Device As IntPtr, ByVal IoControlCode As Integer, ByVal InBuff As String, ByVal InBuffSize As Integer, ByRef OutBuff As Integer, ByVal OutBuffSize As Integer, ByRef BytesReturned As Integer, ByVal Overlapped As Integer) As Integer

    ''' <summary>
    ''' InBuff is passed by value as an Integer, so 0 gives a null input buffer.
    ''' </summary>
    Private Declare Function DeviceIoControl3 Lib "coredll" Alias "DeviceIoControl" (ByVal Device As IntPtr, ByVal IoControlCode As Integer, ByVal InBuff As Integer, ByVal InBuffSize As Integer, ByRef OutBuff As Integer, ByVal OutBuffSize As Integer, ByRef BytesReturned As Integer, ByVal Overlapped As Integer) As Integer

    ''' <summary>
    ''' Every argument is passed ByVal, including BytesReturned, so the Integer given is used as the
    ''' pointer itself and 0 means no count is reported.
    ''' </summary>
    Private Declare Function DeviceIoControl4 Lib "coredll" Alias "DeviceIoControl" (ByVal Device As IntPtr, ByVal IoControlCode As Integer, ByVal InBuff As Integer, ByVal InBuffSize As Integer, ByVal OutBuff As Integer, ByVal OutBuffSize As Integer, ByVal BytesReturned As Integer, ByVal Overlapped As Integer) As Integer

    ''' <summary>
    ''' Returns one of the WAIT_ constants. Pass INFINITE to wait with no timeout.
    ''' </summary>
    Private Declare Function WaitForSingleObject Lib "coredll" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer

    Private Declare Sub Sleep Lib "coredll" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' lpName is an Integer here, so 0 creates an unnamed event. CreateNamedEvent below takes a
    ''' String name instead.
    ''' </summary>
    Private Declare Function CreateEvent Lib "coredll" (ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As Integer) As IntPtr

    Private Declare Function CreateNamedEvent Lib "coredll" Alias "CreateEvent" (ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As IntPtr

    ''' <summary>
    ''' The func argument takes EVENT_PULSE, EVENT_RESET or EVENT_SET.
    ''' </summary>
    Private Declare Function EventModify Lib "coredll" (ByVal hEvent As IntPtr, ByVal func As Integer) As Integer

    ''' <summary>
    ''' The two trailing Integer arguments allow passing 0 when the DLL name is not needed.
    ''' </summary>
    Private Declare Function GetServiceHandle Lib "coredll" (ByVal szPrefix As String, ByVal szDllName As Integer, ByVal pdwDllBuf As Integer) As IntPtr

    Private Declare Function DeregisterService Lib "coredll" (ByVal hDevice As IntPtr) As Integer

    ' ProntoHelpers
    Private Declare Function BTHRegisterSerialPortService Lib "ProntoHelpers" (ByVal PortName As String, ByVal Channel As Integer, ByRef ServiceHandle As IntPtr) As Integer

    ''' <summary>
    ''' Takes the ServiceHandle that BTHRegisterSerialPortService writes through its ByRef argument.
    ''' </summary>
    Private Declare Function BTHDeregisterService Lib "ProntoHelpers" (ByVal ServiceHandle As IntPtr) As Integer

    Private Declare Function BTHRegisterAudioDevice Lib "ProntoHelpers" (ByRef pba As BT_ADDR) As Integer

    ''' <summary>
    ''' Activate takes an extra mode Integer; deactivate takes only the address.
    ''' </summary>
    Private Declare Function BTHActivatePANDevice Lib "ProntoHelpers" (ByRef pba As BT_ADDR, ByVal mode As Integer) As Integer

    Private Declare Function BTHDeactivatePANDevice Lib "ProntoHelpers" (ByRef pba As BT_ADDR) As Integer

    Private Declare Function BTHForceConnectPANNetworks Lib "ProntoHelpers" () As Integer

    ''' <summary>
    ''' Takes the SDP pointer and length pair in the same form BTHDoSdp returns, with authentication
    ''' and encryption given as Integers.
    ''' </summary>
    Private Declare Function BTHConnectHID Lib "ProntoHelpers" (ByRef pba As BT_ADDR, ByVal SubCLass As Integer, ByVal SdpRecord As IntPtr, ByVal SdpRecordLen As Integer, ByVal Auth As Integer, ByVal Encrypt As Integer) As Integer

    Private Declare Function BTHDisconnectHID Lib "ProntoHelpers" (ByRef pba As BT_ADDR, ByVal RemoveFromRegistry As Integer) As Integer

    ' Btdrt
    Private Declare Function BthReadCOD Lib "btdrt" (ByRef cod As Integer) As Integer
    ''' <summary>
    ''' The class-of-device value is read ByRef and written ByVal.
    ''' </summary>
    Private Declare Function BthWriteCOD Lib "btdrt" (ByVal cod As Integer) As Integer

    Private Declare Function BthReadLocalAddr Lib "btdrt" (ByRef pba As BT_ADDR) As Integer

    ''' <summary>
    ''' cBuffer should not exceed the InquiryList length, and pcDiscoveredDevices receives how many
    ''' entries were filled.
    ''' </summary>
    Private Declare Function BthPerformInquiry Lib "btdrt" (ByVal LAP As Integer, ByVal length As Byte, ByVal num_responses As Byte, ByVal cBuffer As Integer, ByRef pcDiscoveredDevices As Integer, ByVal InquiryList() As BTHINQUIRYRESULT) As Integer

    Private Declare Function BthCancelInquiry Lib "btdrt" () As Integer

    ''' <summary>
    ''' Declared Unicode, so each Char in Name() is a two-byte UTF-16 unit.
    ''' </summary>
    Private Declare Unicode Function BthRemoteNameQuery Lib "btdrt" (ByRef pba As BT_ADDR, ByVal cBuffer As Integer, ByRef pcRequired As Integer, ByVal Name() As Char) As Integer

    ''' <summary>
    ''' Registers the event handle that evAuthReq holds, with two timeout values.
    ''' </summary>
    Private Declare Function BthSetSecurityUI Lib "btdrt" (ByVal hEvent As IntPtr, ByVal dwStoreTimeout As Integer, ByVal dwProcTimeout As Integer) As Integer
    Private Declare Function BthGetPINRequest Lib "btdrt" (ByRef pba As BT_ADDR) As Integer
    Private Declare Function BthRefusePINRequest Lib "btdrt" (ByRef pba As BT_ADDR) As Integer
    ''' <summary>
    ''' cPinLength must not exceed the ppin array length, because native code reads that many bytes.
    ''' </summary>
    Private Declare Function BthSetPIN Lib "btdrt" (ByRef pba As BT_ADDR, ByVal cPinLength As Integer, ByVal ppin() As Byte) As Integer
    Private Declare Function BthRevokePIN Lib "btdrt" (ByRef pba As BT_ADDR) As Integer
    Private Declare Function BthRevokeLinkKey Lib "btdrt" (ByRef pba As BT_ADDR) As Integer
    Private Declare Function BthAuthenticate Lib "btdrt" (ByRef pba As BT_ADDR) As Integer
    ''' <summary>
    ''' Takes the same length-plus-byte-array PIN form as BthSetPIN.
    ''' </summary>
    Private Declare Function BthPairRequest Lib "btdrt" (ByRef pba As BT_ADDR, ByVal cPinLength As Integer, ByVal ppin() As Byte) As Integer

    Private Declare Function BthGetHardwareStatus Lib "btdrt" (ByRef status As Integer) As Integer

    ''' <summary>
    ''' Connection handles are 16-bit Shorts, written through the ByRef argument.
    ''' </summary>
    Private Declare Function BthCreateSCOConnection Lib "btdrt" (ByRef pba As BT_ADDR, ByRef phandle As Short) As Integer

    Private Declare Function BthCreateACLConnection Lib "btdrt" (ByRef pba As BT_ADDR, ByRef phandle As Short) As Integer

    ''' <summary>
    ''' Takes a handle written by one of the two create calls above.
    ''' </summary>
    Private Declare Function BthCloseConnection Lib "btdrt" (ByVal handle As Short) As Integer

    ''' <summary>
    ''' Link policy is read ByRef and written ByVal, using the same Short form.
    ''' </summary>
    Private Declare Function BthReadLinkPolicySettings Lib "btdrt" (ByRef pba As BT_ADDR, ByRef LPS As Short) As Integer
    Private Declare Function BthWriteLinkPolicySettings Lib "btdrt" (ByRef pba As BT_ADDR, ByVal LPS As Short) As Integer

    ''' <summary>
    ''' The authentication-enable setting is a single Byte.
    ''' </summary>
    Private Declare Function BthReadAuthenticationEnable Lib "btdrt" (ByRef ae As Byte) As Integer
    Private Declare Function BthWriteAuthenticationEnable Lib "btdrt" (ByVal ae As Byte) As Integer

    ''' <summary>
    ''' The scan-enable mask is a single Byte.
    ''' </summary>
    Private Declare Function BthReadScanEnableMask Lib "btdrt" (ByRef sm As Byte) As Integer
    Private Declare Function BthWriteScanEnableMask Lib "btdrt" (ByVal sm As Byte) As Integer

    ''' <summary>
    ''' cConnections is the array's capacity, and the count actually written comes back through
    ''' pcConnectionsReturned.
    ''' </summary>
    Private Declare Function BthGetBasebandConnections Lib "btdrt" (ByVal cConnections As Integer, ByVal pConnections() As BASEBAND_CONNECTION, ByRef pcConnectionsReturned As Integer) As Integer

    ''' <summary>
    ''' Maps a 16-bit connection handle back to its device address.
    ''' </summary>
    Private Declare Function BthGetAddress Lib "btdrt" (ByVal ConnectionHandle As Short, ByRef pba As BT_ADDR) As Integer

    Private Declare Function BthTerminateIdleConnections Lib "btdrt" () As Integer

    Private Declare Function BthGetRemoteCOD Lib "btdrt" (ByRef pba As BT_ADDR, ByRef COD As Integer) As Integer

    ''' <summary>
    ''' The page timeout is a Short in both directions.
    ''' </summary>
    Private Declare Function BthReadPageTimeout Lib "btdrt" (ByRef Timeout As Short) As Integer
    Private Declare Function BthWritePageTimeout Lib "btdrt" (ByVal Timeout As Short) As Integer

    ''' <summary>
    ''' The role is read and switched as a Short.
    ''' </summary>
    Private Declare Function BthGetRole Lib "btdrt" (ByRef pba As BT_ADDR, ByRef Role As Short) As Integer
    Private Declare Function BthSwitchRole Lib "btdrt" (ByRef pba As BT_ADDR, ByVal Role As Short) As Integer

    ''' <summary>
    ''' RSSI comes back as a single Byte.
    ''' </summary>
    Private Declare Function BthReadRSSI Lib "btdrt" (ByRef pba As BT_ADDR, ByRef RSSI As Byte) As Integer

    Private Declare Function BthActivatePAN Lib "btdrt" (ByVal Activate As Integer) As Integer

    ' Threading
    Private Declare Function CreateMsgQueue Lib "coredll" (ByVal Name As String, ByRef Options As MSGQUEUEOPTIONS) As IntPtr

    ''' <summary>
    ''' Closes a queue handle from CreateMsgQueue.
    ''' </summary>
    Private Declare Function CloseMsgQueue Lib "coredll" (ByVal QHandle As IntPtr) As Integer

    ''' <summary>
    ''' Aliases ReadMsgQueue with a BTEVENT ByRef buffer, so one call reads at most one event.
    ''' BufferSize should be the marshalled size of BTEVENT.
    ''' </summary>
    Private Declare Function ReadBTEvent Lib "coredll" Alias "ReadMsgQueue" (ByVal QHandle As IntPtr, ByRef Buffer As BTEVENT, ByVal BufferSize As Integer, ByRef NoOfBytesRead As Integer, ByVal Timeout As Integer, ByRef Flags As Integer) As Integer

    ''' <summary>
    ''' EventClasses chooses which notification classes are delivered into the given queue.
    ''' </summary>
    Private Declare Function RequestBluetoothNotifications Lib "coredll" (ByVal EventClasses As BTE_CLASSES, ByVal MessageQueue As IntPtr) As IntPtr

    Private Declare Function StopBluetoothNotifications Lib "coredll" (ByVal Handle As IntPtr) As Integer

    ''' <summary>
    ''' Activating returns a device handle. DeactivateDevice below takes that handle.
    ''' </summary>
    Private Declare Function ActivateDeviceEx Lib "coredll" (ByVal lpszDevKey As String, ByVal lpRegEnts As Integer, ByVal cRegEnts As Integer, ByVal lpvParam As String) As IntPtr

    ''' <summary>
    ''' HIDDeviceIoControl, declared after this, passes a BT_ADDR ByRef as its input buffer and sets
    ''' SetLastError explicitly through DllImport.
    ''' </summary>
    Private Declare Function DeactivateDevice Lib "coredll" (ByVal hDevice As IntPtr) As Integer

    ' Hid
    <DllImport("coredll.dll", EntryPoint:="DeviceIoControl", SetLastError:=True)> _
    Private Shared Function HIDDeviceIoControl(ByVal Device As IntPtr, ByVal IoControlCode As Integer, ByRef InBuff As BT_ADDR, ByVal InBuffSize As Integer, ByVal OutBuff As Integer, ByVal OutBuffSize As Integer, ByVal BytesReturned As Integer, ByVal Overlapped As Integer) As Integer
    End Function

#End Region


End Class
