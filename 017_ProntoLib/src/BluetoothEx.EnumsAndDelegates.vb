' Defines the enumerations, event-handler delegate signatures and interop structures for the
' BluetoothEx class. The delegates carry the enum values declared here (HID_STATE, PAN_STATE,
' BT_ROLE) together with BluetoothDevice objects. The structures use sequential layout, so their
' field order and private padding fields set each field's byte offset. Option Strict Off lets
' Integer values convert implicitly to these enum types.
Option Strict Off
Option Explicit On 
Imports System.Runtime.InteropServices
Imports System.Threading
Imports OpenNETCF.Net.Bluetooth
Imports OpenNETCF.Net

Partial Public Class BluetoothEx

    ''' <summary>
    ''' Values are the 16-bit Bluetooth service class UUIDs. Serial is an alias with the same value
    ''' as SerialPort, &amp;H1101, so Enum.ToString on that value may return either name.
    ''' </summary>
    Enum ServiceTypes As Integer
        SerialPort = &H1101
        LANAccessUsingPPP = &H1102
        DialupNetworking = &H1103
        IrMCSSync = &H1104
        OBEXObjectPush = &H1105
        OBEXFileTransfer = &H1106
        IrMCSSyncCommand = &H1107
        Headset = &H1108
        CordlessTelephony = &H1109
        AudioSource = &H110A
        AudioSink = &H110B
        AV_RemoteControlTarget = &H110C
        AdvancedAudioDistribution = &H110D
        AV_RemoteControl = &H110E
        VideoConferencing = &H110F
        Intercom = &H1110
        Fax = &H1111
        HeadsetAudioGateway = &H1112
        WAP = &H1113
        WAP_CLIENT = &H1114
        PANU = &H1115
        NAP = &H1116
        GN = &H1117
        DirectPrinting = &H1118
        ReferencePrinting = &H1119
        Imaging = &H111A
        ImagingResponder = &H111B
        ImagingAutomaticArchive = &H111C
        ImagingReferenceObjects = &H111D
        Handsfree = &H111E
        HandsfreeAudioGateway = &H111F
        DirectPrintingReferenceObjecService = &H1120
        ReflectedUI = &H1121
        BasicPrinting = &H1122
        PrintingStatus = &H1123
        HumanInterfaceDevice = &H1124
        HardcopyCableReplacement = &H1125
        HCR_Print = &H1126
        HCR_Scan = &H1127
        Common_ISDN_Access = &H1128
        VideoConferenceingGW = &H1129
        UDI_MT = &H112A
        UDI_TA = &H112B
        AudioVideo = &H112C
        SIM_Access = &H112D
        PnPInformation = &H1200
        GenericNetworking = &H1201
        GenericFileTransfer = &H1202
        GenericAudio = &H1203
        GenericTelephony = &H1204
        UPNP_Service = &H1205
        ESDP_UPNP_IP_PAN = &H1300
        ESDP_UPNP_IP_LAP = &H1301
        ESDP_UPNP_L2CAP = &H1302
        Serial = SerialPort
    End Enum

    ''' <summary>
    ''' HS_UNKNOWN is 0 and each later HS_ member counts up by one, so HS_DISCONNECT_FAILED is 5.
    ''' The unprefixed names are aliases: DISCONNECTED and STATE_DISCONNECTED both equal 2.
    ''' </summary>
    Enum HID_STATE
        HS_UNKNOWN = 0
        HS_CONNECTED
        HS_DISCONNECTED
        HS_SDP_QUERY_FAILED
        HS_CONNECT_FAILED
        HS_DISCONNECT_FAILED
        UNKNOWN = HS_UNKNOWN
        CONNECTED = HS_CONNECTED
        DISCONNECTED = HS_DISCONNECTED
        STATE_DISCONNECTED = HS_DISCONNECTED
        SDP_QUERY_FAILED = HS_SDP_QUERY_FAILED
        CONNECT_FAILED = HS_CONNECT_FAILED
        DISCONNECT_FAILED = HS_DISCONNECT_FAILED
    End Enum

    ''' <summary>
    ''' Counting starts at -1, so PS_UNBOUND is 0, PS_BOUND 1, PS_CONNECTED 2 and PS_DISCONNECTED 3.
    ''' As a result, an uninitialised PAN_STATE variable reads as UNBOUND, not UNKNOWN. The alias
    ''' for PS_DISCONNECTED is spelled DISCONNECT.
    ''' </summary>
    Enum PAN_STATE
        PS_UNKNOWN = -1
        PS_UNBOUND
        PS_BOUND
        PS_CONNECTED
        PS_DISCONNECTED
        UNKNOWN = PS_UNKNOWN
        UNBOUND = PS_UNBOUND
        BOUND = PS_BOUND
        CONNECTED = PS_CONNECTED
        DISCONNECT = PS_DISCONNECTED
    End Enum

    ''' <summary>
    ''' Each delegate fixes the parameter list of one event. Handlers that receive a device get a
    ''' BluetoothDevice rather than a raw address.
    ''' </summary>
    Public Delegate Sub OnAVDTPStateChangedEventHandler(ByVal Device As BluetoothDevice, ByVal State As AVDTP_STATE)
    Public Delegate Sub OnBeginUpdateDeviceDataEventHandler()
    Public Delegate Sub OnBluetoothStatusEventHandler(ByVal Running As Boolean)
    Public Delegate Sub OnCodeOfDeviceChangedEventHandler(ByVal COD As Integer)
    Public Delegate Sub OnConnectionEventHandler(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Short, ByVal LinkType As BT_LINK_TYPE, ByVal Encrypted As Boolean)
    Public Delegate Sub OnDeviceDataUpdatedEventHandler(ByVal Device As BluetoothDevice)
    Public Delegate Sub OnDeviceServicesAvailableEventHandler(ByVal Device As BluetoothDevice)
    Public Delegate Sub OnDisconnectionEventHandler(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Short, ByVal Reason As Byte)
    Public Delegate Sub OnDiscoverDevicesEndEventHandler(ByVal DeviceCount As Integer)
    Public Delegate Sub OnHIDStatusChangedEventHandler(ByVal Status As HID_STATE, ByVal Reason As Integer)
    Public Delegate Sub OnIdentityChangedEventHandler(ByVal Name As String)
    ''' <summary>
    ''' The revoked-key delegate below has the same shape, so one method can handle both events.
    ''' </summary>
    Public Delegate Sub OnLinkKeyNotifyEventHandler(ByVal Device As BluetoothDevice, ByVal LinkKey As Byte(), ByVal KeyType As Byte)
    Public Delegate Sub OnLinkKeyRevokedEventHandler(ByVal Device As BluetoothDevice, ByVal LinkKey As Byte(), ByVal KeyType As Byte)
    Public Delegate Sub OnPANAdapterTypeChangedEventHandler(ByVal AdapterType As String)
    Public Delegate Sub OnPANNumberOfPeersChangedEventHandler(ByVal NoOfPeersConnected As Integer)
    Public Delegate Sub OnPANStatusChangedEventHandler(ByVal Status As PAN_STATE)
    Public Delegate Sub OnPageTimeoutChangedEventHandler(ByVal Timeout As Integer)
    Public Delegate Sub OnPairingRequestEventHandler(ByVal Device As BluetoothDevice)
    Public Delegate Sub OnPairingResultEventHandler(ByVal Device As BluetoothDevice, ByVal Successfull As Boolean)
    Public Delegate Sub OnPowerModeChangeEventHandler(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Short, ByVal PowerMode As BT_MODE, ByVal PowerModeInterval As Integer)
    Public Delegate Sub OnRoleSwitchEventHandler(ByVal Device As BluetoothDevice, ByVal Role As BT_ROLE)
    Public Delegate Sub OnStackDownEventHandler()
    Public Delegate Sub OnStackUpEventHandler()
    Public Delegate Sub OnUpdateDeviceDataEndEventHandler()

#Region "Native structures and enumarations"

    ''' <summary>
    ''' The enum is declared As Byte so that it takes a single byte inside BT_ROLE_SWITCH_EVENT.
    ''' BTR_SLAVE follows BTR_MASTER and is 1. &amp;HFF marks the unknown role.
    ''' </summary>
    Enum BT_ROLE As Byte
        BTR_MASTER = 0 ' Indicates that the device is the master.
        BTR_SLAVE ' Indicates that the device is the slave.
        BTR_UNKNOWN = &HFF ' Unknown role situation. 
        MASTER = BTR_MASTER
        SLAVE = BTR_SLAVE
        UNKNOWN = BTR_UNKNOWN
    End Enum

    ''' <summary>
    ''' Field order is fixed by the sequential layout. The private dummies reserve space so that the
    ''' public fields keep their offsets.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Structure BT_ROLE_SWITCH_EVENT
        Public dwSize As Integer  ' The size in bytes of the structure.
        Private Dummy1 As Integer ' Action 
        Public bta As BT_ADDR
        Public fRole As BT_ROLE ' The current role of the local device.
        ''' <summary>
        ''' The one-byte role is followed by a byte and a short of padding. Together they fill out a
        ''' four-byte unit before Dummy4.
        ''' </summary>
        Private Dummy2 As Byte  ' pad
        Private Dummy3 As Short ' pad
        Private Dummy4 As Integer ' Blank
    End Structure

    ''' <summary>
    ''' Sequential layout also governs this structure. hConnection, bta, bMode and usInterval must
    ''' stay in this order, and the trailing private fields must remain for the size to stay the
    ''' same.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Structure BT_MODE_CHANGE_EVENT
        Public dwSize As Integer                 ' The size in bytes of the structure.
        Public hConnection As Short             ' The connection handle.
        Public bta As BT_ADDR ' The device address.
        Public bMode As BT_MODE       ' The current power mode of the connection. This member is an element of the BT_MODE enumeration. 
        Public usInterval As Short                   ' Power mode interval. 
        Private Dummy1 As Byte
        Private Dummy2 As Short
        Private Dummy3 As Integer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Structure BT_PAN_NUM_CONNECTIONS
        ''' <summary>
        ''' dwSize is followed by the connection count. Both are four-byte integers, so the
        ''' structure is 8 bytes.
        ''' </summary>
        Public dwSize As Integer
        Public NumConnections As Integer
    End Structure

    ''' <summary>
    ''' Visual Basic structures default to sequential layout, so this structure needs no attribute.
    ''' Its five four-byte Integer fields give 20 bytes, and bReadAccess is a four-byte flag rather
    ''' than a Boolean.
    ''' </summary>
    Private Structure MSGQUEUEOPTIONS
        Public dwSize As Integer
        Public dwFlags As Integer
        Public dwMaxMessages As Integer
        Public cbMaxMessage As Integer
        Public bReadAccess As Integer
    End Structure


#End Region


#Region "Native stuff"

    ''' <summary>
    ''' Dim fields in a Structure are public. The order, including the 16-byte Guid near the end,
    ''' sets the layout. Inserting or reordering fields moves every later field's offset.
    ''' </summary>
    Private Structure PORTEMUPortParams
        Dim channel As Integer
        Dim flocal As Integer
        Dim device As BT_ADDR
        Dim imtu As Integer
        Dim iminmtu As Integer
        Dim imaxmtu As Integer
        Dim isendquota As Integer
        Dim irecvquota As Integer
        Dim uuidService As Guid
        Dim uiportflags As Integer
    End Structure

#End Region

End Class
