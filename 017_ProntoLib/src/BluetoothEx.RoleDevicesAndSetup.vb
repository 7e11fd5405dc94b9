' Keeps the shared Bluetooth state, saves which paired device fills each role (ActiveSync, audio,
' dial-up, braille, GPS, RFID, PAN, HID) in an XML settings file, and acquires and releases the
' native resources the rest of the class depends on. The shared constructor loads BT.XML from the
' user directory and picks the identity string. It then creates the mutexes, the SyncWindow and
' the NDIS helper, and registers a message queue for stack notifications that a background thread
' running BTNotifProc consumes. Dispose undoes this setup in roughly reverse order.
Imports System.Threading
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms
Imports OpenNETCF.WindowsCE.Messaging
Imports OpenNETCF.Net
Imports OpenNETCF.Net.NetworkInformation

Partial Public Class BluetoothEx

#Region "Nested types"
    Partial Friend Class SyncWindow
        Inherits MessageWindow

        Public Event OnBluetoothStatus As OnBluetoothStatusEventHandler
        Public Event OnDiscoverDevicesEnd As OnDiscoverDevicesEndEventHandler
        Public Event OnPairingRequest As OnPairingRequestEventHandler
        Public Event OnPairingResult As OnPairingResultEventHandler
        Public Event OnDeviceServicesAvailable As OnDeviceServicesAvailableEventHandler
        Public Event OnBeginUpdateDeviceData As OnBeginUpdateDeviceDataEventHandler
        Public Event OnDeviceDataUpdated As OnDeviceDataUpdatedEventHandler
        Public Event OnUpdateDeviceDataEnd As OnUpdateDeviceDataEndEventHandler

        Public Event OnPANAdapterTypeChanged As OnPANAdapterTypeChangedEventHandler
        Public Event OnPANStatusChanged As OnPANStatusChangedEventHandler
        Public Event OnHIDStatusChanged As OnHIDStatusChangedEventHandler
        Public Event OnIdentityChanged As OnIdentityChangedEventHandler
        Public Event OnCodeOfDeviceChanged As OnCodeOfDeviceChangedEventHandler

        Public Event OnStackUp As OnStackUpEventHandler
        Public Event OnStackDown As OnStackDownEventHandler

        Public Event OnConnection As OnConnectionEventHandler
        Public Event OnDisconnection As OnDisconnectionEventHandler
        Public Event OnRoleSwitch As OnRoleSwitchEventHandler
        Public Event OnPowerModeChange As OnPowerModeChangeEventHandler
        Public Event OnLinkKeyNotify As OnLinkKeyNotifyEventHandler
        Public Event OnLinkKeyRevoked As OnLinkKeyRevokedEventHandler
        Public Event OnPageTimeoutChanged As OnPageTimeoutChangedEventHandler

        Public Event OnPANNumberOfPeersChanged As OnPANNumberOfPeersChangedEventHandler

        Public Event OnAVDTPStateChanged As OnAVDTPStateChangedEventHandler
    End Class
#End Region

#Region "Variables"
    ''' <summary>
    ''' Holds one inquiry result per slot, with room for MAX_BT_DEVICES entries (indices 0 to
    ''' MAX_BT_DEVICES - 1).
    ''' </summary>
    Private Shared inq_buff(MAX_BT_DEVICES - 1) As BTHINQUIRYRESULT
    ''' <summary>
    ''' An upper bound of 31 gives 32 slots, indices 0 through 31, the same count as
    ''' SDPServiceHandles and bbcs.
    ''' </summary>
    Private Shared COMPortHandles(31) As IntPtr
    Private Shared SDPServiceHandles(31) As IntPtr
    ''' <summary>
    ''' Stays PS_UNKNOWN until some other code assigns a real PAN state.
    ''' </summary>
    Private Shared iPanState As PAN_STATE = PAN_STATE.PS_UNKNOWN

#Region "Notifications"
#Region "Variables"

#End Region
#End Region

#Region "HID registry key"
    Private Shared hid_connecting As Boolean = False
#End Region
    ''' <summary>
    ''' Holds 32 baseband connection records, matching the 32-slot handle tables above.
    ''' </summary>
    Private Shared bbcs(31) As BASEBAND_CONNECTION
#End Region

#Region "Device Properties"
    ''' <summary>
    ''' Each role setter stores the device first, then writes section/"dev" as "ADDR" followed by
    ''' the address, or just "ADDR" when cleared, and saves the file. The field therefore changes
    ''' even when the write fails.
    ''' </summary>
    Public Shared Property ActiveSyncDevice() As BluetoothDevice
        Get
            Return ASDevice
        End Get
        Set(ByVal value As BluetoothDevice)
            ASDevice = value
            If ASDevice Is Nothing Then
                UserConfig.WriteConfigInfo("activesync", "dev", "ADDR")
            Else
                ' A failure building or writing the entry is swallowed, and SaveConfigInfo still
                ' runs, so the file keeps whatever value it held before.
                Try
                    UserConfig.WriteConfigInfo("activesync", "dev", "ADDR" & ASDevice.Address.ToString())
                Catch e As Exception
                End Try
            End If
            UserConfig.SaveConfigInfo()
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other role setters, this one has no Try around the config write, so errors from
    ''' it reach the caller. Clearing the role with Nothing skips BTHRegisterAudioDevice entirely.
    ''' </summary>
    Public Shared Property AudioDevice() As BluetoothDevice
        Get
            Return BTAudioDevice
        End Get
        Set(ByVal value As BluetoothDevice)
            ' A zero return throws before BTAudioDevice is set or the entry is written.
            If value IsNot Nothing AndAlso BTHRegisterAudioDevice(value.Address) = 0 Then
                Throw New Exception("Could not register the audio device")
            End If
            BTAudioDevice = value
            If BTAudioDevice Is Nothing Then
                UserConfig.WriteConfigInfo("audio", "dev", "ADDR")
            Else
                UserConfig.WriteConfigInfo("audio", "dev", "ADDR" & BTAudioDevice.Address.ToString())
            End If
            UserConfig.SaveConfigInfo()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as ActiveSyncDevice, under the "dialup" section.
    ''' </summary>
    Public Shared Property DialUpDevice() As BluetoothDevice
        Get
            Return DUNDevice
        End Get
        Set(ByVal value As BluetoothDevice)
            DUNDevice = value
            If DUNDevice Is Nothing Then
                UserConfig.WriteConfigInfo("dialup", "dev", "ADDR")
            Else
                Try
                    UserConfig.WriteConfigInfo("dialup", "dev", "ADDR" & DUNDevice.Address.ToString())
                Catch e As Exception
                End Try
            End If
            UserConfig.SaveConfigInfo()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern, under the "braille" section.
    ''' </summary>
    Public Shared Property ExtBrailleDevice() As BluetoothDevice
        Get
            Return BrlDevice
        End Get
        Set(ByVal value As BluetoothDevice)
            BrlDevice = value
            If BrlDevice Is Nothing Then
                UserConfig.WriteConfigInfo("braille", "dev", "ADDR")
            Else
                Try
                    UserConfig.WriteConfigInfo("braille", "dev", "ADDR" & BrlDevice.Address.ToString())
                Catch e As Exception
                End Try
            End If
            UserConfig.SaveConfigInfo()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern, under the "GPS" section.
    ''' </summary>
    Public Shared Property GPSDevice() As BluetoothDevice
        Get
            Return GPSDev
        End Get
        Set(ByVal value As BluetoothDevice)
            GPSDev = value
            If GPSDev Is Nothing Then
                UserConfig.WriteConfigInfo("GPS", "dev", "ADDR")
            Else
                Try
                    UserConfig.WriteConfigInfo("GPS", "dev", "ADDR" & GPSDev.Address.ToString())
                Catch e As Exception
                End Try
            End If
            UserConfig.SaveConfigInfo()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern, under the "RFID" section.
    ''' </summary>
    Public Shared Property RFIDDevice() As BluetoothDevice
        Get
            Return RFIDDev
        End Get
        Set(ByVal value As BluetoothDevice)
            RFIDDev = value
            If RFIDDev Is Nothing Then
                UserConfig.WriteConfigInfo("RFID", "dev", "ADDR")
            Else
                Try
                    UserConfig.WriteConfigInfo("RFID", "dev", "ADDR" & RFIDDev.Address.ToString())
                Catch e As Exception
                End Try
            End If
            UserConfig.SaveConfigInfo()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern, under the "PAN" section.
    ''' </summary>
    Public Shared Property PANDevice() As BluetoothDevice
        Get
            Return PANDev
        End Get
        Set(ByVal value As BluetoothDevice)
            PANDev = value
            If PANDev Is Nothing Then
                UserConfig.WriteConfigInfo("PAN", "dev", "ADDR")
            Else
                Try
                    UserConfig.WriteConfigInfo("PAN", "dev", "ADDR" & PANDev.Address.ToString())
                Catch e As Exception
                End Try
            End If
            UserConfig.SaveConfigInfo()
        End Set
    End Property

    ''' <summary>
    ''' Same pattern, under the "HID" section; hid_connecting is not touched here.
    ''' </summary>
    Public Shared Property HIDDevice() As BluetoothDevice
        Get
            Return HIDDev
        End Get
        Set(ByVal value As BluetoothDevice)
            HIDDev = value
            If HIDDev Is Nothing Then
                UserConfig.WriteConfigInfo("HID", "dev", "ADDR")
            Else
                Try
                    UserConfig.WriteConfigInfo("HID", "dev", "ADDR" & HIDDev.Address.ToString())
                Catch e As Exception
                End Try
            End If
            UserConfig.SaveConfigInfo()
        End Set
    End Property
#End Region

#Region "Objects Management"
    ''' <summary>
    ''' Runs once, before the first access to any shared member, so every role property and Dispose
    ''' can rely on UserConfig, the mutexes and the window existing.
    ''' </summary>
    Shared Sub New()
        UserConfig = New XMLCfgFile()
        UserConfig.OpenConfigInfo(Utilities.GetUserDirectory() & "\BT.XML")

        Dim ident As String = UserConfig.GetConfigInfoStr("general", "ident", "")
        ' A stored identity wins. Only when "general/ident" is empty does the device model choose
        ' the default; for example, PRONTO_QS gives "Pronto! QS", and an unlisted model gives
        ' "Pronto!".
        If (ident.Length > 0) Then
            Identity = ident
        Else
            Select Case Utilities.DeviceType
                Case Utilities.ProntoDeviceTypes.PRONTO_18
                    Identity = "Pronto! 18"
                Case Utilities.ProntoDeviceTypes.PRONTO_18NT
                    Identity = "Pronto! 18V3"
                Case Utilities.ProntoDeviceTypes.PRONTO_QS
                    Identity = "Pronto! QS"
                Case Utilities.ProntoDeviceTypes.PRONTO_40
                    Identity = "Pronto! 40"
                Case Else
                    Identity = "Pronto!"
            End Select
        End If

        inq_mtx = New Mutex()
        dev_upd_mtx = New Mutex()

        sw = New SyncWindow()
        nd = New NDIS()

        Dim mo As MSGQUEUEOPTIONS
        ' dwSize is the size of MSGQUEUEOPTIONS, five 4-byte fields. The queue buffers at most 16
        ' messages of up to 72 bytes each and is opened for reading.
        mo.dwSize = 20
        mo.dwFlags = 0
        mo.dwMaxMessages = 16
        mo.cbMaxMessage = 72
        mo.bReadAccess = 1

        BTEvMsgQ = CreateMsgQueue("BT_EVENTS_SINK", mo)
        ' A zero handle means the queue could not be created, so no notifications are requested
        ' and no thread is started.
        If (BTEvMsgQ.ToInt32() <> 0) Then
            Try
                BTNotif = RequestBluetoothNotifications(BTE_CLASSES.BTE_CLASS_CONNECTIONS Or _
                                                        BTE_CLASSES.BTE_CLASS_PAIRING Or _
                                                        BTE_CLASSES.BTE_CLASS_DEVICE Or _
                                                        BTE_CLASSES.BTE_CLASS_STACK Or _
                                                        BTE_CLASSES.BTE_CLASS_AVDTP Or _
                                                        BTE_CLASSES.BTE_CLASS_PAN, BTEvMsgQ)
                ' The reader thread starts only after registration succeeds. IsBackground keeps it
                ' from holding the process open at exit.
                If (BTNotif.ToInt32() <> 0) Then
                    thBTNotif = New Thread(AddressOf BTNotifProc)
                    thBTNotif.IsBackground = True
                    thBTNotif.Start()
                End If
            Catch e As Exception
                ' Resetting the handle to zero makes Dispose skip closing the queue a second time.
                CloseMsgQueue(BTEvMsgQ)
                BTEvMsgQ = IntPtr.Zero
            End Try
        End If

        ' &HC0000000 requests read and write access, and share mode 3 lets others read and write
        ' too. The returned handle is not checked here.
        BTDriver = CreateFile("BTD0:", &HC0000000, 3, 0, OPEN_EXISTING, 0, 0)

        UserDevices = New BluetoothDeviceCollection()
        ' Loads the saved user device list from the same BT.XML instance that the role properties
        ' write to.
        UserDevices.InitFromConfigFile(UserConfig)

        ' Activates the HID driver from its registry keys, then opens BHI0: with no access rights.
        ' Dispose later closes this handle before deactivating the driver.
        bt_hid_dev = ActivateDeviceEx(HID_REGKEY_SZ, 0, 0, HID_CLIENT_REGKEY_SZ)
        bt_hid_drv = CreateFile("BHI0:", 0, 0, 0, OPEN_EXISTING, 0, 0)
    End Sub

    ''' <summary>
    ''' Stops notifications before closing their queue so the stack no longer posts to it. Each
    ''' handle is zeroed after release so a repeated check skips it.
    ''' </summary>
    Public Shared Sub Dispose()
        If (BTNotif.ToInt32() <> 0) Then
            Try
                StopBluetoothNotifications(BTNotif)
                BTNotif = IntPtr.Zero
            Catch e As Exception
            End Try
        End If
        If (BTEvMsgQ.ToInt32() <> 0) Then
            CloseMsgQueue(BTEvMsgQ)
            BTEvMsgQ = IntPtr.Zero
        End If

        ' Runs Stop while the mutexes and window still exist; they are closed only afterwards.
        [Stop]()

        UserDevices.Clear()
        ' Saves the configuration after the device collection has been cleared.
        UserConfig.SaveConfigInfo()

        nd.Dispose()
        sw.Dispose()

        dev_upd_mtx.Close()
        inq_mtx.Close()

        CloseHandle(bt_hid_drv)
        DeactivateDevice(bt_hid_dev)
    End Sub
#End Region

#Region "HID Devices Management"
#Region "Structures"
    ''' <summary>
    ''' Sixteen separate Byte fields, rather than an array, keep the structure a plain 16-byte value
    ''' type with no reference inside.
    ''' </summary>
    Public Structure BT_LINK_KEY
        Public link_key_0, link_key_1, link_key_2, link_key_3 As Byte
        Public link_key_4, link_key_5, link_key_6, link_key_7 As Byte
        Public link_key_8, link_key_9, link_key_10, link_key_11 As Byte
        Public link_key_12, link_key_13, link_key_14, link_key_15 As Byte

        ''' <summary>
        ''' Copies the fields in declaration order, so lk(n) always equals link_key_n.
        ''' </summary>
        Public Function ToByteArray() As Byte()
            ' An upper bound of 15 gives the 16 elements of the key.
            Dim lk(15) As Byte
            lk(0) = link_key_0
            lk(1) = link_key_1
            lk(2) = link_key_2
            lk(3) = link_key_3


            lk(4) = link_key_4
            lk(5) = link_key_5
            lk(6) = link_key_6
            lk(7) = link_key_7

            lk(8) = link_key_8
            lk(9) = link_key_9
            lk(10) = link_key_10
            lk(11) = link_key_11

            lk(12) = link_key_12
            lk(13) = link_key_13
            lk(14) = link_key_14
            lk(15) = link_key_15

            Return lk
        End Function
    End Structure
#End Region


#End Region
End Class
