' Turns hardware and system notifications into shared events that callers can subscribe to without
' creating any object. A hidden message window, ProntoInputInt, is held in the shared field pii.
' Its constructor registers the named window messages, registers and opens the PTO0: device, and
' registers its window handle as an input client with both the device and a helper library. It
' also asks the shell for file change messages. WndProc decodes each message's WParam and LParam
' into typed values and raises an inner event, which a matching pii_ handler in the outer class
' raises again as a public shared event. The remaining shared members forward keyboard mode and
' scan code settings to pii, send requests to the PIC, list keyboard layouts from the registry and
' read or write keyboard autorepeat settings.
Imports System.Runtime.InteropServices
Imports Microsoft.WindowsCE.Forms
''' <summary>
''' The private constructor further down means no instance of this class is ever made, so every
''' member a caller uses is shared and reaches the single ProntoInputInt held in pii.
''' </summary>
Public Class ProntoInputEx

    ''' <summary>
    ''' Inherits MessageWindow so that it owns an Hwnd that native drivers and helpers can post to;
    ''' WndProc on that handle is the only place where incoming messages are decoded.
    ''' </summary>
    Private Class ProntoInputInt
        Inherits MessageWindow

#Region " Class ProntoinputInt "

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Interface pto.sys:

        Private PTODriver As IntPtr
        ''' <summary>
        ''' PTODriver comes from RegisterDevice and PTODevice from CreateFile in New; both stay open
        ''' until Dispose closes them, and every DeviceIoControl property below uses PTODevice.
        ''' </summary>
        Private PTODevice As IntPtr
        Const OPEN_EXISTING As Integer = &H3
        ''' <summary>
        ''' Compared with PTODevice.ToInt32 in New to tell a failed CreateFile from a usable handle.
        ''' </summary>
        Const INVALID_HANDLE_VALUE As Integer = -1

        ' pto.sys calls:
        Private IOCTL_PTO_GET_VERSION As Integer = 1
        ''' <summary>
        ''' Each of these codes is passed as the IoControlCode of DeviceIoControl; the GET/SET pairs
        ''' are wrapped by the KeyboardMode, ScanCodeNotifications and ScanCodeRouting properties at
        ''' the end of this class.
        ''' </summary>
        Private IOCTL_PTO_REGISTER_INPUT_CLIENT As Integer = 2
        Private IOCTL_PTO_UNREGISTER_INPUT_CLIENT As Integer = 3
        Private IOCTL_PTO_GET_KBD_MODE As Integer = 4
        Private IOCTL_PTO_SET_KBD_MODE As Integer = 5
        Private IOCTL_PTO_GET_SC_NOTIFICATION As Integer = 11
        Private IOCTL_PTO_SET_SC_NOTIFICATION As Integer = 12
        Private IOCTL_PTO_GET_SC_ROUTING As Integer = 13
        Private IOCTL_PTO_SET_SC_ROUTING As Integer = 14

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' System window messages:

        Public Const WM_APP As Integer = &H8000 'Is also defined by wcedvd.

        ' File Changed Notification Messages
        Public Const WM_FILECHANGEINFO As Integer = &H8101
        ''' <summary>
        ''' WndProc compares these with FILECHANGENOTIFY.wEventId: inserted raises OnMediaChanged
        ''' with True, removed with False, and any other event id raises nothing.
        ''' </summary>
        Public Const SHCNE_MEDIAINSERTED As Integer = &H20
        Public Const SHCNE_MEDIAREMOVED As Integer = &H40

        ''' <summary>
        ''' Raised only from the WM_FILECHANGEINFO case, with the path read from the notification's
        ''' dwItem1 pointer.
        ''' </summary>
        Event OnMediaChanged(ByVal Path As String, ByVal Inserted As Boolean)

        'Various window messages defined by ActiveSync
        Const WM_DBNOTIFICATION As Integer = &H3FD
        ''' <summary>
        ''' WM_NETCONNECT and WM_HIBERNATE have fixed IDs, so WndProc matches them directly instead
        ''' of through a registered message field.
        ''' </summary>
        Const WM_NETCONNECT As Integer = &H3FE
        Const WM_HIBERNATE As Integer = &H3FF

        ''' <summary>
        ''' Sequential layout makes the fields marshal in declared order when the structure is
        ''' passed ByRef to SHChangeNotifyRegister; pszWatchDir must point to a native wide string,
        ''' which New supplies from _wcsdup.
        ''' </summary>
        <StructLayout(LayoutKind.Sequential)> Friend Structure SHCHANGENOTIFYENTRY
            Friend dwEventMask As Integer
            Friend pszWatchDir As IntPtr
            Friend fRecursive As Integer
        End Structure

        ''' <summary>
        ''' Registers hwnd to receive WM_FILECHANGEINFO messages for the events selected by
        ''' dwEventMask under pszWatchDir.
        ''' </summary>
        <DllImport("aygshell.dll", SetLastError:=True)> Private Shared Function _
        SHChangeNotifyRegister(ByVal hwnd As IntPtr, ByRef pshcne As SHCHANGENOTIFYENTRY) As Integer
        End Function

        <DllImport("aygshell.dll", SetLastError:=True)> Private Shared Function _
        SHChangeNotifyDeregister(ByVal hwnd As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' WndProc calls this on each WM_FILECHANGEINFO LParam once it has copied out the fields it
        ''' needs.
        ''' </summary>
        <DllImport("aygshell.dll", SetLastError:=True)> Private Shared Sub _
        SHChangeNotifyFree(ByVal pshcne As IntPtr)
        End Sub

        ''' <summary>
        ''' Read from a WM_FILECHANGEINFO LParam with Marshal.PtrToStructure. Only wEventId and
        ''' dwItem1 are used: dwItem1 is held as an Integer and turned into an IntPtr to read the
        ''' path, which assumes 32-bit pointers.
        ''' </summary>
        <StructLayoutAttribute(LayoutKind.Sequential, CharSet:=CharSet.Ansi)> Friend Structure FILECHANGENOTIFY
            Friend dwRefCount As Integer
            Friend cbSize As Integer
            Friend wEventId As Integer
            Friend uFlags As UInt32
            Friend dwItem1 As Integer 'uion of ItemID1 and Path
            Friend dwItem2 As Integer 'union of ItemID2 and PrevPath
            Friend dwAttributes As Integer
            Friend dwLowDateTime As Integer
            Friend dwHighDateTime As Integer
            Friend nFileSize As UInteger

            Private Sub New(ByVal dwRefCount As Integer, ByVal cbSize As Integer, ByVal wEventId As Integer, ByVal uFlags As UInt32, ByVal dwItem1 As Integer, ByVal dwItem2 As Integer, ByVal dwAttributes As Integer, ByVal dwLowDateTime As Integer, ByVal dwHighDateTime As Integer, ByVal nFileSize As UInteger)
                Me.dwRefCount = dwRefCount
                Me.cbSize = cbSize
                Me.wEventId = wEventId
                Me.uFlags = uFlags
                Me.dwItem1 = dwItem1
                Me.dwItem2 = dwItem2
                Me.dwAttributes = dwAttributes
                Me.dwLowDateTime = dwLowDateTime
                Me.dwHighDateTime = dwHighDateTime
                Me.nFileSize = nFileSize
            End Sub
        End Structure

        ''' <summary>
        ''' Returns IntPtr.Zero for Nothing; otherwise it allocates unmanaged memory with
        ''' AllocHGlobal and copies the UTF-16 bytes of s into it, and the caller must release that
        ''' block with Marshal.FreeHGlobal.
        ''' </summary>
        Private Shared Function StringToHGlobalUni(ByVal s As String) As IntPtr
            If s Is Nothing Then
                Return IntPtr.Zero
            End If
            Dim bytes() As Byte
            ' One UTF-16 unit per character plus room for a two-byte terminator; for "AB" that is
            ' (2 + 1) * 2 = 6 bytes, of which the copy below fills 4.
            Dim size As Integer = (s.Length + 1) * 2
            Dim h As IntPtr = Marshal.AllocHGlobal(size)
            bytes = System.Text.Encoding.Unicode.GetBytes(s)
            Marshal.Copy(bytes, 0, h, bytes.Length)
            Return h
        End Function

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Braille window messages:

        ' pto.sys SendMessage()s:

        Event OnBroadcastMessage(ByVal Msg As Integer, ByVal WParam As Integer, ByVal LParam As Integer)

        ' wm.lib PostMessage()s:

        Event OnBrailleKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
        ''' <summary>
        ''' Each of these events is raised from one case of WndProc and handled once by a pii_
        ''' handler in the outer class, which raises the public shared event of the same name.
        ''' </summary>
        Event OnDisplayKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
        Event OnSensor(ByVal Sensor As Short, ByVal TimeStamp As Long)
        Event OnKey(ByVal Keys As Integer, ByVal TimeStamp As Long)
        Event OnFnKey(ByVal ScanCode As Integer, ByVal Flags As Integer, ByVal TimeStamp As Long)
        Event OnScanCode(ByVal ScanCode As Byte, ByVal TimeStamp As Long)
        Event OnJoystick(ByVal Direction As Integer, ByVal TimeStamp As Long)
        Event OnAmbientData(ByVal CompasX As Integer, ByVal CompasY As Integer, ByVal Pressure As Integer, ByVal Temperature As Integer)
        Event OnAmbientCalibration(ByVal Cal1 As Integer, ByVal Cal2 As Integer, ByVal Cal3 As Integer, ByVal Cal4 As Integer)
        Event OnBatteryManagement(ByVal Data As Integer, ByVal Status As Boolean)
        Event OnPotentiometer(ByVal Data As Integer)
        Event OnAudio(ByVal AudioFlags As Integer)
        Event OnBattery(ByVal BatteryFlags As Integer)
        Event OnPowerManagement(ByVal PowerFlags As Integer)
        Event OnRTCAlarm()
        Event OnPICError(ByVal ErrorCode As Integer, ByVal TimeStamp As Long)
        Event OnKeyboard(ByVal VirtualKey As Integer, ByVal KeyType As Integer, ByVal Character As Char, ByRef EatKey As Boolean)
        Event OnTimeChanged()
        Event OnSyncComplete()
        Event OnACPower(ByVal ACPowerState As Boolean)
        Event OnNetwork(ByVal Connect As Boolean)
        Event OnDeviceChanged(ByVal DeviceID As Integer)
        Event OnPortChange(ByVal Arrival As Boolean, ByVal PortName As String)
        Event OnIRDiscovered()
        Event OnSerialDetected()
        Event OnRestoreComplete()
        Event OnWakeup(ByVal WakeupReason As Integer)
        Event OnTimeZoneChanged()
        Event OnMachineNameChanged()
        Event OnActiveSyncConnection(ByVal Status As Boolean)
        Event OnPrepareToHibernate()
        Event OnWLAN(ByVal EventID As Integer, ByVal DeviceName As String)
        Event OnHidKeyboardLeds(ByVal LEDs As Integer)
        ''' <summary>
        ''' WD_NOTIFICATION and the offset used to split its codes are declared in the outer class;
        ''' the nested class can reach both.
        ''' </summary>
        Event OnWatchDogNotification(ByVal Notification As WD_NOTIFICATION, ByVal Completed As Boolean)

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Kernel interfaces:

        Private Declare Function _wcsdup Lib "coredll" (ByVal str As String) As IntPtr

        ''' <summary>
        ''' Releases the native copy of the watch directory that _wcsdup made in New.
        ''' </summary>
        Private Declare Sub free Lib "coredll" (ByVal ptr As IntPtr)

        ''' <summary>
        ''' In and out buffers are ByRef Integers, so every IOCTL in this class exchanges exactly
        ''' one 4-byte value in each direction; Overlapped is always passed as 0.
        ''' </summary>
        Private Declare Function DeviceIoControl Lib "coredll" (ByVal Device As IntPtr, ByVal IoControlCode As Integer, ByRef InBuff As Integer, ByVal InBuffSize As Integer, ByRef OutBuff As Integer, ByVal OutBuffSize As Integer, ByRef BytesReturned As Integer, ByVal Overlapped As Integer) As Integer

        ''' <summary>
        ''' Returns the same message ID for the same name in every process, so the IDs stored here
        ''' match what the drivers and helpers post under those names.
        ''' </summary>
        Private Declare Function RegisterWindowMessage Lib "coredll" (ByVal MessageName As String) As Integer

        ''' <summary>
        ''' Called from the key hook case with mode 2, which maps a virtual key to its character; a
        ''' result of 0 becomes ChrW(0) when there is no character.
        ''' </summary>
        Private Declare Function MapVirtualKey Lib "coredll" (ByVal code As Integer, ByVal mode As Integer) As Integer

        Private Declare Function HKInstallHooks Lib "ProntoHelpers" (ByVal Hwnd As Integer) As Integer

        Private Declare Function HKUninstallHooks Lib "ProntoHelpers" () As Integer

        ''' <summary>
        ''' New registers the window handle here only when PTO0: opened, and Dispose calls
        ''' HKUnregisterClient with the same handle.
        ''' </summary>
        Private Declare Function HKRegisterClient Lib "ProntoHelpers" (ByVal Hwnd As Integer) As Integer

        Private Declare Function HKUnregisterClient Lib "ProntoHelpers" (ByVal Hwnd As Integer) As Integer

        Private Declare Function MHRegisterInputClient Lib "ProntoHelpers" (ByVal Hwnd As Integer) As Integer

        Private Declare Function MHUnregisterInputClient Lib "ProntoHelpers" (ByVal Hwnd As Integer) As Integer

        Private Declare Sub wprintf Lib "coredll" (ByVal BSTR As String)

        ''' <summary>
        ''' Aliased to RegisterDevice; prefix "PTO" with index 0 gives the device name "PTO0:" that
        ''' New then opens with CreateFile.
        ''' </summary>
        Private Declare Function RegisterDriver Lib "coredll" Alias "RegisterDevice" (ByVal Type As String, ByVal Index As Integer, ByVal Library As String, ByRef Param As Long) As IntPtr

        Private Declare Function DeregisterDevice Lib "coredll" (ByVal Handle As IntPtr) As Integer

        Private Declare Function CreateFile Lib "coredll" (ByVal FileName As String, ByVal DesiredAccess As Integer, ByVal ShareMode As Integer, ByVal SecurityAttributes As Integer, ByVal CreationDispostion As _
        Integer, ByVal FlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr

        ''' <summary>
        ''' Closes PTODevice in Dispose; the driver registration is released separately through
        ''' DeregisterDevice.
        ''' </summary>
        Private Declare Function CloseHandle Lib "coredll" (ByVal Handle As IntPtr) As Integer


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Device driver handling:

        Private disposed As Boolean = False

        ''' <summary>
        ''' The order matters. Message IDs are registered first so that WndProc can match anything
        ''' posted once the handle is known. The device is opened next, and only then is the window
        ''' handle given to the driver and the helper library.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            '
            ' Initialize message types:
            '
            wm_pronto_braille = RegisterWindowMessage("WM_PRONTO_BRAILLE")
            wm_pronto_key = RegisterWindowMessage("WM_PRONTO_KEY")
            wm_pronto_fn_key = RegisterWindowMessage("WM_PRONTO_FN_KEY")
            wm_pronto_joystick = RegisterWindowMessage("WM_PRONTO_JOYSTICK")
            wm_pronto_ambient_data = RegisterWindowMessage("WM_PRONTO_AMBIENT_DATA")
            wm_pronto_ambient_cal = RegisterWindowMessage("WM_PRONTO_AMBIENT_CAL")
            wm_pronto_pot = RegisterWindowMessage("WM_PRONTO_POT")
            wm_pronto_audio = RegisterWindowMessage("WM_PRONTO_AUDIO")
            wm_pronto_battery = RegisterWindowMessage("WM_PRONTO_BATTERY")
            wm_pronto_power_mgmt = RegisterWindowMessage("WM_PRONTO_POWER_MGMT")
            wm_pronto_battery_management = RegisterWindowMessage("WM_PRONTO_BATTERY_MANAGEMENT")
            wm_pronto_rtc_alarm = RegisterWindowMessage("WM_PRONTO_RTC_ALARM")
            wm_pronto_pic_error = RegisterWindowMessage("WM_PRONTO_PIC_ERROR")
            wm_key_hook = RegisterWindowMessage("WM_KEY_HOOK")
            wm_pronto_time_change = RegisterWindowMessage("WM_PRONTO_TIME_CHANGE")
            wm_pronto_sync_end = RegisterWindowMessage("WM_PRONTO_SYNC_END")
            wm_pronto_on_ac_power = RegisterWindowMessage("WM_PRONTO_ON_AC_POWER")
            wm_pronto_off_ac_power = RegisterWindowMessage("WM_PRONTO_OFF_AC_POWER")
            wm_pronto_net_connect = RegisterWindowMessage("WM_PRONTO_NET_CONNECT")
            wm_pronto_net_disconnect = RegisterWindowMessage("WM_PRONTO_NET_DISCONNECT")
            wm_pronto_device_changed = RegisterWindowMessage("WM_PRONTO_DEVICE_CHANGE")
            wm_pronto_ir_discovered = RegisterWindowMessage("WM_PRONTO_IR_DISCOVERED")

            wm_pronto_rs232_detected = RegisterWindowMessage("WM_PRONTO_RS232_DETECTED")

            wm_pronto_restore_end = RegisterWindowMessage("WM_PRONTO_RESTORE_END")
            wm_pronto_wakeup = RegisterWindowMessage("WM_PRONTO_WAKEUP")
            wm_pronoto_tz_change = RegisterWindowMessage("WM_PRONTO_TZ_CHANGE")
            wm_pronto_machine_name_change = RegisterWindowMessage("WM_PRONTO_MACHINE_NAME_CHANGE")
            wm_pronto_wlan = RegisterWindowMessage("WM_PRONTO_WLAN")
            wm_pronto_wd_notification = RegisterWindowMessage("WM_PRONTO_WD_NOTIFICATION")

            wm_pronto_scan_code = RegisterWindowMessage("WM_PRONTO_SCAN_CODE")

            wm_pronto_hid_kbd_leds = RegisterWindowMessage("WM_PRONTO_HID_KBD_LEDS")

            ' The device manager expects strings to be native multibyte
            ' when it calls the driver's Init function Note: the code 
            ' in ProDrv.dll doesn't really need its Init to be called
            ' so this isn't strictly necessary.
            Dim ret As Integer
            Dim arr As Integer
            Dim res As Integer
            PTODriver = RegisterDriver("PTO", 0, "ProntoDrv.dll", 0)
            ' Opens the device with access and share mode 0 and OPEN_EXISTING, so it succeeds only
            ' if the RegisterDevice call above made "PTO0:" available.
            PTODevice = CreateFile("PTO0:", 0, 0, 0, OPEN_EXISTING, 0, 0)
            ' When CreateFile fails, neither client registration happens and no driver messages
            ' arrive, but the shell notification setup below still runs.
            If PTODevice.ToInt32 <> INVALID_HANDLE_VALUE Then
                ' The window handle is the 4-byte input buffer, so the driver learns which window
                ' to post to; arr receives the 4-byte output and ret the byte count.
                res = DeviceIoControl(PTODevice, IOCTL_PTO_REGISTER_INPUT_CLIENT, Hwnd.ToInt32, 4, arr, 4, ret, 0)
                HKRegisterClient(Hwnd.ToInt32)
            End If

            'Notification of changes on drive
            Dim shcne As SHCHANGENOTIFYENTRY
            ' Integer.MaxValue is &H7FFFFFFF, which sets every mask bit except the top one, so
            ' media inserted (&H20) and media removed (&H40) are both included.
            shcne.dwEventMask = Integer.MaxValue
            ' Zero asks for changes in the watched directory itself, not in its subdirectories.
            shcne.fRecursive = 0
            ' Makes a native wide-string copy of the root directory "\", because pszWatchDir must
            ' be a native pointer.
            shcne.pszWatchDir = _wcsdup("\")
            Dim hSHNotify As Integer
            ' Sends shell change messages to this window as WM_FILECHANGEINFO, which WndProc
            ' decodes.
            hSHNotify = SHChangeNotifyRegister(Hwnd, shcne)
            free(shcne.pszWatchDir)
        End Sub

        ''' <summary>
        ''' The disposed flag makes the native teardown run once, whether Dispose is called directly
        ''' or from Finalize. MyBase.Dispose sits outside the flag check, so it runs on every call.
        ''' </summary>
        Public Sub Dispose()

            Dim ret, arr As Integer
            If Not disposed Then
                Dim usedHwnd As Integer
                ' The handle value is read once and passed as the 4-byte input buffer, matching
                ' the form used for the registration in New.
                usedHwnd = Me.Hwnd.ToInt32

                ' Free Pronto Driver
                DeviceIoControl(PTODevice, IOCTL_PTO_UNREGISTER_INPUT_CLIENT, _
                usedHwnd, 4, arr, 4, ret, 0)

                ' The helper client is unregistered before the device handle is closed, which
                ' mirrors the registration order in New.
                HKUnregisterClient(Hwnd.ToInt32())

                ' Close the device:
                CloseHandle(PTODevice)

                ' Close the driver:
                DeregisterDevice(PTODriver)

                Dim hSHNotify As Integer
                ' Stops the shell change messages that New requested for this window handle.
                hSHNotify = SHChangeNotifyDeregister(Hwnd)
                disposed = True
            End If
            MyBase.Dispose()
        End Sub


        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' Window Message Handler:
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '
        Protected Overrides Sub WndProc(ByRef m As Message)

            ' Declare variables and constants:
            Dim Mt As String

            ' X holds the ambient data X value while it is sign-extended, before it is raised.
            Dim X As Integer
            Dim AudioFlags As Integer
            Const WM_DEVICECHANGE As Integer = &H219

            ' Static locals keep the last Braille, display and sensor key states between messages.
            ' They start at 0, so a first braille message whose three fields are all zero raises
            ' no event.
            Static bBrailleKeys As Integer
            Static bDisplayKeys As Integer
            Static bSensorKeys As Integer

            ' Registered IDs fall in the range &HC000 to &HFFFF, so they cannot match the fixed
            ' constants tested here. Cases are tried from top to bottom and the first match wins.
            Select Case m.Msg

                Case WM_DEVICECHANGE
                    ' Only arrival (&H8000) and removal complete (&H8004) are handled; any other
                    ' WParam for WM_DEVICECHANGE raises nothing and does not reach Case Else.
                    Select Case m.WParam.ToInt32
                        ' For WM_DEVICECHANGE, &H8000 is device arrival and &H8004 is removal
                        ' complete.
                        Case &H8000, &H8004
                            Dim length As Integer
                            ' Base processing runs before LParam is read; of all the cases here,
                            ' only this one passes the message on to MyBase.WndProc.
                            MyBase.WndProc(m)
                            ' A bad LParam makes the reads throw, and the Catch below swallows the
                            ' exception, so the message loop goes on and no event is raised.
                            Try
                                ' Is it mounting or unmounting ?
                                length = Marshal.ReadInt32(m.LParam, 4)
                                If length = 3 Then
                                    Dim p As IntPtr
                                    ' The name starts 12 bytes into the block; the address is
                                    ' computed as an Int64 and converted back to an IntPtr.
                                    p = CType(m.LParam.ToInt64() + 12, IntPtr)
                                    Mt = Marshal.PtrToStringUni(p)
                                    ' Same name for both cases; only the WParam arrival code
                                    ' decides whether Arrival is True.
                                    If m.WParam.ToInt32 = &H8000 Then
                                        'Mount
                                        RaiseEvent OnPortChange(True, Mt)
                                    Else
                                        'UnMount
                                        RaiseEvent OnPortChange(False, Mt)
                                    End If
                                End If
                            Catch ex As Exception
                                ' m.LParam is not a path
                            End Try

                    End Select

                Case WM_FILECHANGEINFO
                    ' A zero LParam is skipped entirely, so SHChangeNotifyFree is never called
                    ' with IntPtr.Zero.
                    If m.LParam <> IntPtr.Zero Then
                        Dim pidl As FILECHANGENOTIFY
                        ' Both the structure and the string are copied into managed memory before
                        ' SHChangeNotifyFree releases the native block, so pidl and Mt stay valid
                        ' afterwards.
                        pidl = CType(Marshal.PtrToStructure(m.LParam, GetType(FILECHANGENOTIFY)), FILECHANGENOTIFY)
                        Mt = Marshal.PtrToStringUni(CType(pidl.dwItem1, IntPtr))
                        SHChangeNotifyFree(m.LParam)
                        ' Every other event id is freed as well but raises nothing.
                        Select Case pidl.wEventId
                            Case SHCNE_MEDIAINSERTED
                                RaiseEvent OnMediaChanged(Mt, True)
                            Case SHCNE_MEDIAREMOVED
                                RaiseEvent OnMediaChanged(Mt, False)
                        End Select
                    End If

                ' wm.lib posts:

                Case wm_pronto_braille
                    ' All three values are decoded from the same WParam, and each one raises its
                    ' own event only when it differs from the last value seen.
                    Dim brailleKeys, displayKeys As Integer
                    Dim sensorKeys As Short
                    ' Bits 0-7 are kept as they are, and bits 14-15 move down to bits 8-9. For
                    ' WParam &HC0FF: the low byte is &HFF, &HC0FF >> 6 is &H303, and masking with
                    ' &H300 gives &H300, so brailleKeys is &H3FF.
                    brailleKeys = (CType(m.WParam, Integer) And &HFF) Or ((CType(m.WParam, Integer) >> 6) And &H300)
                    ' Bits 8-13 give six display keys in the range 0 to 63; for WParam &H3F00 the
                    ' result is &H3F.
                    displayKeys = (CType(m.WParam, Integer) >> 8) And &H3F
                    ' Bits 16-23 give the sensor value, 0 to 255, which always fits in a Short.
                    sensorKeys = CShort((CType(m.WParam, Integer) >> 16) And &HFF)

                    ' A message whose braille bits repeat the previous state raises nothing for
                    ' that group, so subscribers only see changes.
                    If Not bBrailleKeys = brailleKeys Then
                        RaiseEvent OnBrailleKeys(brailleKeys, m.LParam.ToInt64() And &HFFFFFFFF)
                        bBrailleKeys = brailleKeys
                    End If

                    If Not bDisplayKeys = displayKeys Then
                        RaiseEvent OnDisplayKeys(displayKeys, m.LParam.ToInt64() And &HFFFFFFFF)
                        bDisplayKeys = displayKeys
                    End If

                    If Not bSensorKeys = sensorKeys Then
                        RaiseEvent OnSensor(sensorKeys, m.LParam.ToInt64() And &HFFFFFFFF)
                        bSensorKeys = sensorKeys
                    End If

                Case wm_pronto_key
                    ' The whole WParam is passed on as the key value, and LParam carries the
                    ' timestamp.
                    RaiseEvent OnKey(CInt(m.WParam), m.LParam.ToInt64() And &HFFFFFFFF)


                Case wm_pronto_fn_key
                    ' The low byte is the scan code and the second byte the flags; WParam &H0215
                    ' gives scan code &H15 and flags 2.
                    RaiseEvent OnFnKey(CInt(m.WParam) And &HFF, (CInt(m.WParam) >> 8) And &HFF, m.LParam.ToInt64() And &HFFFFFFFF)

                Case wm_pronto_scan_code
                    ' Only the low byte of WParam is kept, so the value always fits in a Byte.
                    RaiseEvent OnScanCode(CType(CInt(m.WParam) And &HFF, Byte), m.LParam.ToInt64() And &HFFFFFFFF)

                Case wm_pronto_joystick
                    RaiseEvent OnJoystick(CType(m.WParam, Integer), m.LParam.ToInt64() And &HFFFFFFFF)

                Case wm_pronto_ambient_data
                    ' The low 16 bits are sign-extended by hand: &HFFFE is 65534, which is above
                    ' 32767, and Or &HFFFF0000 turns it into -2.
                    X = CInt(m.WParam) And &HFFFF
                    If X > 32767 Then X = X Or &HFFFF0000
                    ' CompasY uses an arithmetic shift of the Integer, so its sign is kept.
                    ' Pressure is the low half of LParam and Temperature the high half masked to 0
                    ' to 65535.
                    RaiseEvent OnAmbientData(X, CInt(m.WParam) >> 16, CInt(m.LParam) And &HFFFF, (CInt(m.LParam) >> 16) And &HFFFF)

                Case wm_pronto_ambient_cal
                    ' The four calibration values are the unsigned low and high 16-bit halves of
                    ' WParam and LParam, each from 0 to 65535.
                    RaiseEvent OnAmbientCalibration(CInt(m.WParam) And &HFFFF, (CInt(m.WParam) >> 16) And &HFFFF, CInt(m.LParam) And &HFFFF, (CInt(m.LParam) >> 16) And &HFFFF)

                Case wm_pronto_battery_management
                    ' Data is the low byte and Status is bit 8; WParam &H1A5 gives data &HA5 with
                    ' Status True.
                    RaiseEvent OnBatteryManagement(CInt(m.WParam) And &HFF, (CInt(m.WParam) And &H100) = &H100)

                Case wm_pronto_pot
                    ' Potentiometer, audio, battery and power management messages each pass only
                    ' the low byte of WParam.
                    RaiseEvent OnPotentiometer(CInt(m.WParam) And &HFF)

                Case wm_pronto_audio
                    AudioFlags = CInt(m.WParam) And &HFF
                    RaiseEvent OnAudio(AudioFlags)

                Case wm_pronto_battery
                    RaiseEvent OnBattery(CInt(m.WParam) And &HFF)

                Case wm_pronto_power_mgmt
                    RaiseEvent OnPowerManagement(CInt(m.WParam) And &HFF)

                Case wm_pronto_rtc_alarm
                    RaiseEvent OnRTCAlarm()

                Case wm_pronto_pic_error
                    RaiseEvent OnPICError(CInt(m.WParam), m.LParam.ToInt64 And &HFFFFFFFF)

                Case wm_key_hook
                    ' EatKey is passed ByRef through both event layers, so a subscriber to the
                    ' public OnKeyboard event can set it to True.
                    Dim EatKey As Boolean = False
                    RaiseEvent OnKeyboard(CInt(m.WParam), CInt(m.LParam), ChrW(MapVirtualKey(CInt(m.WParam), 2)), EatKey)
                    ' CInt(True) is -1 in VB, so the result is -1 when a handler eats the key and
                    ' 0 when none does.
                    m.Result = New IntPtr(CInt(EatKey))


                Case wm_pronto_time_change
                    RaiseEvent OnTimeChanged()

                Case wm_pronoto_tz_change
                    RaiseEvent OnTimeZoneChanged()

                Case wm_pronto_ir_discovered
                    RaiseEvent OnIRDiscovered()
                Case wm_pronto_rs232_detected
                    RaiseEvent OnSerialDetected()

                Case wm_pronto_sync_end
                    RaiseEvent OnSyncComplete()

                Case wm_pronto_restore_end
                    RaiseEvent OnRestoreComplete()

                Case wm_pronto_on_ac_power
                    ' The on-power message passes the truth of WParam, while the off-power message
                    ' below always passes False.
                    RaiseEvent OnACPower(CType(m.WParam, Integer) <> 0)

                Case wm_pronto_off_ac_power
                    RaiseEvent OnACPower(False)

                Case wm_pronto_net_connect
                    RaiseEvent OnNetwork(CType(m.WParam, Integer) <> 0)

                Case wm_pronto_net_disconnect
                    RaiseEvent OnNetwork(False)

                Case wm_pronto_device_changed
                    ' Device change and wakeup messages always pass 0, whatever WParam holds.
                    RaiseEvent OnDeviceChanged(0)

                Case wm_pronto_wakeup
                    RaiseEvent OnWakeup(0)

                Case wm_pronto_machine_name_change
                    RaiseEvent OnMachineNameChanged()

                Case WM_NETCONNECT
                    ' Any nonzero WParam reports the connection as up.
                    RaiseEvent OnActiveSyncConnection(m.WParam.ToInt32 <> 0)

                Case WM_HIBERNATE
                    RaiseEvent OnPrepareToHibernate()

                Case wm_pronto_wlan
                    ' The device name is always an empty string; only WParam is passed on.
                    RaiseEvent OnWLAN(CInt(m.WParam), "")
                Case wm_pronto_wd_notification
                    Dim Notifyicationcode As Integer
                    Notifyicationcode = CInt(m.WParam)
                    ' Codes below &H10000 report a start and pass through unchanged. Codes from
                    ' &H10000 up have it subtracted and Completed set to True, so &H10009 becomes
                    ' 9 (WDC_BURN_OS_IMAGE) with Completed True.
                    If Notifyicationcode < PWN_OPERATION_OVER Then
                        RaiseEvent OnWatchDogNotification(CType(Notifyicationcode, WD_NOTIFICATION), False)
                    Else
                        RaiseEvent OnWatchDogNotification(CType(Notifyicationcode - PWN_OPERATION_OVER, WD_NOTIFICATION), True)
                    End If
                Case wm_pronto_hid_kbd_leds
                    RaiseEvent OnHidKeyboardLeds(CInt(m.WParam))

                Case Else
                    ' Any message not matched above is raised as OnBroadcastMessage without
                    ' default processing; WParam and LParam are narrowed to Integer.
                    RaiseEvent OnBroadcastMessage(m.Msg, CInt(m.WParam), CInt(m.LParam))
            End Select

        End Sub

        Protected Overrides Sub Finalize()
            ' Safe to run after an explicit Dispose, because the disposed flag skips the native
            ' teardown the second time.
            Dispose()
        End Sub

        '
        ' Pronto message types:
        '
        Private wm_pronto_braille As Integer
        ''' <summary>
        ''' Filled from RegisterWindowMessage in New and used as the Case values in WndProc.
        ''' </summary>
        Private wm_pronto_key As Integer
        Private wm_pronto_fn_key As Integer

        Private wm_pronto_joystick As Integer
        Private wm_pronto_ambient_data As Integer
        Private wm_pronto_ambient_cal As Integer
        Private wm_pronto_battery_management As Integer
        Private wm_pronto_pot As Integer

        Private wm_pronto_audio As Integer
        Private wm_pronto_battery As Integer
        Private wm_pronto_power_mgmt As Integer
        Private wm_pronto_rtc_alarm As Integer
        Private wm_pronto_pic_error As Integer

        Private wm_key_hook As Integer
        Private wm_pronto_time_change As Integer
        Private wm_pronto_sync_end As Integer
        Private wm_pronto_on_ac_power As Integer
        Private wm_pronto_off_ac_power As Integer
        Private wm_pronto_net_connect As Integer
        Private wm_pronto_net_disconnect As Integer
        Private wm_pronto_device_changed As Integer
        Private wm_pronto_ir_discovered As Integer
        Private wm_pronto_rs232_detected As Integer
        Private wm_pronto_restore_end As Integer
        Private wm_pronto_wakeup As Integer
        Private wm_pronoto_tz_change As Integer
        Private wm_pronto_machine_name_change As Integer

        Private wm_pronto_wlan As Integer
        Private wm_pronto_wd_notification As Integer

        Private wm_pronto_scan_code As Integer

        Private wm_pronto_hid_kbd_leds As Integer

        '
        ' Pronto Interface methods and properties:
        '
        Public Property KeyboardMode() As Integer
            Get
                ' The input buffer is an unused zero and Mode receives the driver's 4-byte output;
                ' if the driver writes nothing, the property returns 0.
                Dim ret, arr, Mode As Integer
                arr = DeviceIoControl( _
                PTODevice, IOCTL_PTO_GET_KBD_MODE, _
                ret, 4, Mode, 4, arr, 0)
                Return Mode
            End Get
            Set(ByVal Value As Integer)
                Dim ret, arr As Integer
                ' Value is sent as the 4-byte input buffer, and the driver's reply is not
                ' examined.
                arr = DeviceIoControl( _
                PTODevice, IOCTL_PTO_SET_KBD_MODE, _
                Value, 4, ret, 4, arr, 0)
            End Set
        End Property
        Public Property ScanCodeNotifications() As Boolean
            Get
                Dim ignore, arr, val As Integer
                Dim res As Integer

                res = DeviceIoControl(PTODevice, IOCTL_PTO_GET_SC_NOTIFICATION, ignore, 4, val, 4, arr, 0)
                ' Any nonzero value from the driver means notifications are on.
                Return (val <> 0)
            End Get
            Set(ByVal Value As Boolean)
                Dim ignore, arr, val As Integer
                If Value Then
                    ' The Boolean is sent to the driver as the integer 1 or 0.
                    val = DeviceIoControl(PTODevice, IOCTL_PTO_SET_SC_NOTIFICATION, 1, 4, ignore, 4, arr, 0)
                Else
                    val = DeviceIoControl(PTODevice, IOCTL_PTO_SET_SC_NOTIFICATION, 0, 4, ignore, 4, arr, 0)
                End If
            End Set
        End Property
        Public Property ScanCodeRouting() As Integer
            Get
                Dim ignore, arr, res, val As Integer
                ' Returns the driver's routing value as it is, or 0 if nothing is written to val.
                res = DeviceIoControl(PTODevice, IOCTL_PTO_GET_SC_ROUTING, ignore, 4, val, 4, arr, 0)
                Return val
            End Get
            Set(ByVal Value As Integer)
                Dim ignore, arr As Integer
                DeviceIoControl(PTODevice, IOCTL_PTO_SET_SC_ROUTING, Value, 4, ignore, 4, arr, 0)
            End Set
        End Property

#End Region
    End Class

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Declare events

    Public Shared Event OnMediaChanged(ByVal Path As String, ByVal Inserted As Boolean)
    ''' <summary>
    ''' These shared events mirror the inner class's events one for one, and only the pii_ handlers
    ''' below raise them.
    ''' </summary>
    Public Shared Event OnBrailleKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Shared Event OnDisplayKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Shared Event OnSensor(ByVal Sensor As Short, ByVal TimeStamp As Long)
    Public Shared Event OnKey(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Public Shared Event OnFnKey(ByVal ScanCode As Integer, ByVal Flags As Integer, ByVal TimeStamp As Long)
    Public Shared Event OnScanCode(ByVal ScanCode As Byte, ByVal TimeStamp As Long)

    Public Shared Event OnJoystick(ByVal Direction As Integer, ByVal TimeStamp As Long)
    Public Shared Event OnAmbientData(ByVal CompasX As Integer, ByVal CompasY As Integer, ByVal Pressure As Integer, ByVal Temperature As Integer)
    Public Shared Event OnAmbientCalibration(ByVal Cal1 As Integer, ByVal Cal2 As Integer, ByVal Cal3 As Integer, ByVal Cal4 As Integer)
    Public Shared Event OnBatteryManagement(ByVal Data As Integer, ByVal Status As Boolean)
    Public Shared Event OnPotentiometer(ByVal Data As Integer)
    Public Shared Event OnAudio(ByVal AudioFlags As Integer)
    Public Shared Event OnBattery(ByVal BatteryFlags As Integer)
    Public Shared Event OnPowerManagement(ByVal PowerFlags As Integer)

    Public Shared Event OnRTCAlarm()
    Public Shared Event OnPICError(ByVal ErrorCode As Integer, ByVal TimeStamp As Long)

    Public Shared Event OnKeyboard(ByVal VirtualKey As Integer, ByVal KeyType As Integer, ByVal Character As Char, ByRef EatKey As Boolean)

    Public Shared Event OnTimeChanged()
    Public Shared Event OnSyncComplete()
    Public Shared Event OnACPower(ByVal ACPowerState As Boolean)

    Public Shared Event OnNetwork(ByVal Connect As Boolean)
    Public Shared Event OnDeviceChanged(ByVal DeviceID As Integer)
    Public Shared Event OnPortChange(ByVal Arrival As Boolean, ByVal PortName As String)
    Public Shared Event OnIRDiscovered()
    Public Shared Event OnSerialDetected()
    Public Shared Event OnRestoreComplete()
    Public Shared Event OnWakeup(ByVal WakeupReason As Integer)
    Public Shared Event OnTimeZoneChanged()
    Public Shared Event OnMachineNameChanged()
    Public Shared Event OnActiveSyncConnection(ByVal Status As Boolean)
    Public Shared Event OnPrepareToHibernate()
    Public Shared Event OnWLAN(ByVal EventID As Integer, ByVal DeviceName As String)
    Public Shared Event OnBroadcastMessage(ByVal Msg As Integer, ByVal WParam As Integer, ByVal LParam As Integer)
    ''' <summary>
    ''' Values match the watchdog codes after WndProc subtracts PWN_OPERATION_OVER from a completion
    ''' code.
    ''' </summary>
    Public Enum WD_NOTIFICATION As Integer
        WDC_START_PRONTONT = 0
        WDC_STOP_PRONTONT = 1
        WDC_RESTART_PRONTONT = 2
        WDC_UPDATE_PRONTONT = 3
        WDC_RESTORE_PRONTONT = 4
        WDC_START_REMOTE_DISP = 5
        WDC_STOP_REMOTE_DISP = 6
        WDC_START_PRONTO_TESTER = 7
        WDC_STOP_PRONTO_TESTER = 8
        WDC_BURN_OS_IMAGE = 9
        WDC_SHOW_WD_WINDOW = 10
        WDC_KILL_WATCH_DOG = 11
        WDC_CLEAN_UPDATE_PRONTONT = 12
        WDC_ERASE_PSM = 13
        WDC_UPDATE_BOOT_LOADER = 14
        WDC_BURN_OS5_IMAGE = 15
        WDC_WARM_RESET = 16
        WDC_BURN_BIOS = 17
    End Enum

    ''' <summary>
    ''' WndProc uses this as the dividing line between start codes and completion codes.
    ''' </summary>
    Private Const PWN_OPERATION_OVER As Integer = &H10000

    Public Shared Event OnWatchDogNotification(ByVal Notification As WD_NOTIFICATION, ByVal Completed As Boolean)

    Public Shared Event OnHidKeyboardLeds(ByVal LEDs As Integer)

    ''' <summary>
    ''' Built when the class's shared fields are first set up. It reads every layout from the
    ''' registry and, if the Layouts key cannot be opened, fails before pii is created.
    ''' </summary>
    Public Shared klcol As New KeyboardLayoutCollection
    ''' <summary>
    ''' Creating pii runs ProntoInputInt.New, so the first use of any shared member opens the device
    ''' and registers the window. WithEvents lets the Handles clauses below bind each pii_ handler.
    ''' </summary>
    Private Shared WithEvents pii As New ProntoInputInt

    ''' <summary>
    ''' Private and empty, so ProntoInputEx cannot be created from outside.
    ''' </summary>
    Private Sub New()
    End Sub

    Private Shared Sub pii_OnHidKeyboardLeds(ByVal LEDs As Integer) Handles pii.OnHidKeyboardLeds
        RaiseEvent OnHidKeyboardLeds(LEDs)
    End Sub

    ''' <summary>
    ''' Each pii_ handler raises the public shared event of the same name with its arguments
    ''' unchanged, so subscribers see exactly what WndProc decoded.
    ''' </summary>
    Private Shared Sub pii_OnMediaChanged(ByVal Path As String, ByVal Inserted As Boolean) Handles pii.OnMediaChanged
        RaiseEvent OnMediaChanged(Path, Inserted)
    End Sub

    Private Shared Sub pii_OnACPower(ByVal ACPowerState As Boolean) Handles pii.OnACPower
        RaiseEvent OnACPower(ACPowerState)
    End Sub

    Private Shared Sub pii_OnActiveSyncConnection(ByVal Status As Boolean) Handles pii.OnActiveSyncConnection
        RaiseEvent OnActiveSyncConnection(Status)
    End Sub

    Private Shared Sub pii_OnAmbientCalibration(ByVal Cal1 As Integer, ByVal Cal2 As Integer, ByVal Cal3 As Integer, ByVal Cal4 As Integer) Handles pii.OnAmbientCalibration
        RaiseEvent OnAmbientCalibration(Cal1, Cal2, Cal3, Cal4)
    End Sub

    Private Shared Sub pii_OnAmbientData(ByVal CompasX As Integer, ByVal CompasY As Integer, ByVal Pressure As Integer, ByVal Temperature As Integer) Handles pii.OnAmbientData
        RaiseEvent OnAmbientData(CompasX, CompasY, Pressure, Temperature)
    End Sub

    Private Shared Sub pii_OnBatteryManagement(ByVal Data As Integer, ByVal Status As Boolean) Handles pii.OnBatteryManagement
        RaiseEvent OnBatteryManagement(Data, Status)
    End Sub

    Private Shared Sub pii_OnPotentiometer(ByVal Data As Integer) Handles pii.OnPotentiometer
        RaiseEvent OnPotentiometer(Data)
    End Sub

    Private Shared Sub pii_OnAudio(ByVal AudioFlags As Integer) Handles pii.OnAudio
        RaiseEvent OnAudio(AudioFlags)
    End Sub

    Private Shared Sub pii_OnBattery(ByVal BatteryFlags As Integer) Handles pii.OnBattery
        RaiseEvent OnBattery(BatteryFlags)
    End Sub

    Private Shared Sub pii_OnPowerManagement(ByVal PowerFlags As Integer) Handles pii.OnPowerManagement
        RaiseEvent OnPowerManagement(PowerFlags)
    End Sub

    Private Shared Sub pii_OnBrailleKeys(ByVal Keys As Integer, ByVal TimeStamp As Long) Handles pii.OnBrailleKeys
        RaiseEvent OnBrailleKeys(Keys, TimeStamp)
    End Sub

    Private Shared Sub pii_OnBroadcastMessage(ByVal Msg As Integer, ByVal WParam As Integer, ByVal LParam As Integer) Handles pii.OnBroadcastMessage
        RaiseEvent OnBroadcastMessage(Msg, WParam, LParam)
    End Sub

    Private Shared Sub pii_OnDeviceChanged(ByVal DeviceID As Integer) Handles pii.OnDeviceChanged
        RaiseEvent OnDeviceChanged(DeviceID)
    End Sub

    Private Shared Sub pii_OnPortChange(ByVal Arrival As Boolean, ByVal PortName As String) Handles pii.OnPortChange
        RaiseEvent OnPortChange(Arrival, PortName)
    End Sub

    Private Shared Sub pii_OnDisplayKeys(ByVal Keys As Integer, ByVal TimeStamp As Long) Handles pii.OnDisplayKeys
        RaiseEvent OnDisplayKeys(Keys, TimeStamp)
    End Sub

    Private Shared Sub pii_OnIRDiscovered() Handles pii.OnIRDiscovered
        RaiseEvent OnIRDiscovered()
    End Sub

    Private Shared Sub pii_OnJoystick(ByVal Direction As Integer, ByVal TimeStamp As Long) Handles pii.OnJoystick
        RaiseEvent OnJoystick(Direction, TimeStamp)
    End Sub

    Private Shared Sub pii_OnKey(ByVal Keys As Integer, ByVal TimeStamp As Long) Handles pii.OnKey
        RaiseEvent OnKey(Keys, TimeStamp)
    End Sub

    Private Shared Sub pii_OnFnKey(ByVal ScanCode As Integer, ByVal Flags As Integer, ByVal TimeStamp As Long) Handles pii.OnFnKey
        RaiseEvent OnFnKey(ScanCode, Flags, TimeStamp)
    End Sub

    Private Shared Sub pii_OnScanCode(ByVal ScanCode As Byte, ByVal TimeStamp As Long) Handles pii.OnScanCode
        RaiseEvent OnScanCode(ScanCode, TimeStamp)
    End Sub

    ''' <summary>
    ''' EatKey is ByRef here too, so a value set by an outside subscriber flows back through this
    ''' handler to WndProc and becomes the message result.
    ''' </summary>
    Private Shared Sub pii_OnKeyboard(ByVal VirtualKey As Integer, ByVal KeyType As Integer, ByVal Character As Char, ByRef EatKey As Boolean) Handles pii.OnKeyboard
        RaiseEvent OnKeyboard(VirtualKey, KeyType, Character, EatKey)
    End Sub

    Private Shared Sub pii_OnMachineNameChanged() Handles pii.OnMachineNameChanged
        RaiseEvent OnMachineNameChanged()
    End Sub

    Private Shared Sub pii_OnNetwork(ByVal Connect As Boolean) Handles pii.OnNetwork
        RaiseEvent OnNetwork(Connect)
    End Sub

    Private Shared Sub pii_OnPICError(ByVal ErrorCode As Integer, ByVal TimeStamp As Long) Handles pii.OnPICError
        RaiseEvent OnPICError(ErrorCode, TimeStamp)
    End Sub

    Private Shared Sub pii_OnPrepareToHibernate() Handles pii.OnPrepareToHibernate
        RaiseEvent OnPrepareToHibernate()
    End Sub

    Private Shared Sub pii_OnRestoreComplete() Handles pii.OnRestoreComplete
        RaiseEvent OnRestoreComplete()
    End Sub

    Private Shared Sub pii_OnRTCAlarm() Handles pii.OnRTCAlarm
        RaiseEvent OnRTCAlarm()
    End Sub

    Private Shared Sub pii_OnSensor(ByVal Sensor As Short, ByVal TimeStamp As Long) Handles pii.OnSensor
        RaiseEvent OnSensor(Sensor, TimeStamp)
    End Sub

    Private Shared Sub pii_OnSerialDetected() Handles pii.OnSerialDetected
        RaiseEvent OnSerialDetected()
    End Sub

    Private Shared Sub pii_OnSyncComplete() Handles pii.OnSyncComplete
        RaiseEvent OnSyncComplete()
    End Sub

    Private Shared Sub pii_OnTimeChanged() Handles pii.OnTimeChanged
        RaiseEvent OnTimeChanged()
    End Sub

    Private Shared Sub pii_OnTimeZoneChanged() Handles pii.OnTimeZoneChanged
        RaiseEvent OnTimeZoneChanged()
    End Sub

    Private Shared Sub pii_OnWakeup(ByVal WakeupReason As Integer) Handles pii.OnWakeup
        RaiseEvent OnWakeup(WakeupReason)
    End Sub

    Private Shared Sub pii_OnWLAN(ByVal EventID As Integer, ByVal DeviceName As String) Handles pii.OnWLAN
        RaiseEvent OnWLAN(EventID, DeviceName)
    End Sub

    Private Shared Sub pii_OnWatchDogNotification(ByVal Notification As WD_NOTIFICATION, ByVal Completed As Boolean) Handles pii.OnWatchDogNotification
        RaiseEvent OnWatchDogNotification(Notification, Completed)
    End Sub


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Pronto lib function calls

    Public Shared Property KeyboardMode() As Integer
        Get
            ' Each read or write reaches the driver through DeviceIoControl in the inner class;
            ' nothing is cached here.
            Return pii.KeyboardMode
        End Get
        Set(ByVal Value As Integer)
            pii.KeyboardMode = Value
        End Set
    End Property

    Public Shared Sub RequestAmbientCal()
        ' Each Request method makes a single I2C.WritePIC call with fixed arguments and returns
        ' nothing.
        I2C.WritePIC(100, 0)
    End Sub

    Public Shared Sub RequestAmbientData()
        I2C.WritePIC(101, 0)
    End Sub

    Public Shared Sub RequestCompassData()
        ' RequestAmbientData, RequestCompassData and RequestPressureAndTemperatureData pass the
        ' same first argument, 101, and differ only in the second: 0, 1 or 2.
        I2C.WritePIC(101, 1)
    End Sub

    Public Shared Sub RequestPressureAndTemperatureData()
        I2C.WritePIC(101, 2)
    End Sub

    Public Shared Sub SetKeyboardScanRate(ByVal Rate As Byte)
        ' The Byte rate is passed unchanged as the second argument, so it is limited to 0 to 255.
        I2C.WritePIC(114, Rate)
    End Sub

    Public Shared ReadOnly Property Potentiometer() As Integer
        Get
            ' Only PRONTO_QS and PRONTO_40 are read through I2C.ReadPIC; every other device type
            ' raises error 4256 with source "Input", so no value is returned.
            Select Case Utilities.DeviceType
                Case Utilities.ProntoDeviceTypes.PRONTO_QS, Utilities.ProntoDeviceTypes.PRONTO_40
                    Return I2C.ReadPIC(98)
                Case Else
                    Err.Raise(4256, "Input", "Device has no potentimeter")
            End Select
        End Get
    End Property

    Public Shared Property ScanCodeNotification() As Boolean
        Get
            ' Reads and writes go straight to pii, which asks the driver each time.
            Return pii.ScanCodeNotifications
        End Get

        Set(ByVal Value As Boolean)
            pii.ScanCodeNotifications = Value
        End Set
    End Property

    Public Shared Property ScanCodeRouting() As Integer
        Get
            Return pii.ScanCodeRouting
        End Get

        Set(ByVal Value As Integer)
            pii.ScanCodeRouting = Value
        End Set
    End Property

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Use a Haitaka layout via keybd.dll
    ' Note: use of custom layout is necessary for CTRL bindings to work!
    Public Shared ReadOnly Property KeyboardLayouts() As KeyboardLayoutCollection
        Get
            ' Returns the same shared instance each time, so a CurrentLayout set by one caller is
            ' seen by all of them.
            Return klcol
        End Get
    End Property

    ''' <summary>
    ''' A List of KeyboardLayout items, one for each subkey of the registry Layouts key, kept in the
    ''' order the subkeys are returned.
    ''' </summary>
    Public Class KeyboardLayoutCollection
        Inherits List(Of KeyboardLayout)
        Private klids() As String
        Public Sub New()
            Dim kl As ProntoInputEx.KeyboardLayout
            Dim klid As String
            Dim rk As Microsoft.Win32.RegistryKey
            ' Opened read-only and closed at the end of the constructor, after every
            ' KeyboardLayout has read its own subkey through it.
            rk = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("System\CurrentControlSet\Control\Layouts", False)
            klids = rk.GetSubKeyNames()
            For Each klid In klids
                kl = New KeyboardLayout(klid, rk)
                ' Passing Nothing gives thread ID 0, meaning the calling thread. The handle's high
                ' word names the physical layout and its low word the language, which a KLID such
                ' as "00000407" holds. When no KLID matches the active layout, CurrentLayout stays
                ' Nothing.
                If (GetKeyboardLayout(Nothing) And &HFFFF) = CInt("&H" & klid) Then
                    ' If more than one KLID matched, the last one in registry order would remain
                    ' the current layout.
                    active_layout = kl
                End If
                ' Every layout is added, whether or not it matches the active one.
                Add(kl)
            Next
            rk.Close()
        End Sub
        Private active_layout As KeyboardLayout
        ''' <summary>
        ''' The setter stores the layout before activating it and ignores the result of
        ''' ActivateKeyboardLayout.
        ''' </summary>
        Public Property CurrentLayout() As KeyboardLayout
            Get
                Return active_layout
            End Get
            Set(ByVal Value As KeyboardLayout)
                active_layout = Value
                Dim res As Integer
                ' The KLID string is read as hexadecimal, so "00000409" becomes &H409 (1033); it
                ' is passed as the HKL with flags 0.
                res = ActivateKeyboardLayout(CInt("&H" & Value.KLID), 0)
            End Set
        End Property
        ''' <summary>
        ''' Declared inside the collection class so that both the constructor and the CurrentLayout
        ''' setter can call it.
        ''' </summary>
        Private Declare Function GetKeyboardLayout Lib "coredll" (ByVal ThreadID As Integer) As Integer
        Private Declare Function ActivateKeyboardLayout Lib "coredll" (ByVal HKL As Integer, ByVal Flags As Integer) As Integer
    End Class

    ''' <summary>
    ''' Holds one registry layout; Name comes from that layout's "Layout Text" value, and KLID is
    ''' its subkey name, used when the layout is activated.
    ''' </summary>
    Public Class KeyboardLayout
        Friend HKL As IntPtr
        Friend KLID As String
        Public Name As String
        Public Sub New(ByVal aKLID As String, ByVal rk As Microsoft.Win32.RegistryKey)
            KLID = aKLID
            Dim rkc As Microsoft.Win32.RegistryKey
            rkc = rk.OpenSubKey(KLID, False)
            ' GetValue returns Nothing when "Layout Text" is missing, so Name is then Nothing as
            ' well.
            Name = CType(rkc.GetValue("Layout Text"), String)
            rkc.Close()
        End Sub
        Public Overrides Function ToString() As String
            ' Returning Name lets list controls show layouts by name; when Name is Nothing, they
            ' get Nothing.
            Return Name
        End Function
    End Class
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Set/get keyboard repeat speed via ControlPanel\Keybd registry keys

    Public Structure KBDI_AUTOREPEAT_INFO
        ''' <summary>
        ''' Filled by KeybdGetDeviceInfo with the current delay and rate and the counts of
        ''' selectable values; VB structures lay out their fields in declared order.
        ''' </summary>
        Public CurrentInitialDelay As Integer
        Public CurrentRepeatRate As Integer
        Public cInitialDelaysSelectable As Integer
        Public cRepeatRatesSelectable As Integer
    End Structure

    ''' <summary>
    ''' KBDI_AUTOREPEAT_INFO_ID is the index passed to KeybdGetDeviceInfo, and
    ''' NWUS_KEYBD_REPEAT_CHANGED is the event sent after a registry write.
    ''' </summary>
    Private Const KBDI_AUTOREPEAT_INFO_ID As Integer = 1
    Private Const NWUS_KEYBD_REPEAT_CHANGED As Integer = 1
    Private Const RK_CONTROL_PANEL_KEYBD As String = "ControlPanel\Keybd"

    Public Shared Property KeyboardAutorepeatInitialDelay() As Integer
        Get
            Dim info As KBDI_AUTOREPEAT_INFO
            ' The getter reads the value currently in use from the keyboard driver, not from the
            ' registry the setter writes to.
            KeybdGetDeviceInfo(KBDI_AUTOREPEAT_INFO_ID, info)
            Return info.CurrentInitialDelay
        End Get
        Set(ByVal Value As Integer)
            Dim rk As Microsoft.Win32.RegistryKey
            ' Opened writable under CurrentUser; the new value is written as a DWORD.
            rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RK_CONTROL_PANEL_KEYBD, True)
            rk.SetValue("InitialDelay", Value, Microsoft.Win32.RegistryValueKind.DWord)
            rk.Close()
            ' The registry write alone does not change anything in use; this notification asks the
            ' system to reload the repeat settings.
            NotifyWinUserSystem(NWUS_KEYBD_REPEAT_CHANGED)
        End Set
    End Property

    Public Shared Property KeyboardAutorepeatRate() As Integer
        Get
            Dim info As KBDI_AUTOREPEAT_INFO
            KeybdGetDeviceInfo(KBDI_AUTOREPEAT_INFO_ID, info)
            Return info.CurrentRepeatRate
        End Get
        Set(ByVal Value As Integer)
            Dim rk As Microsoft.Win32.RegistryKey
            rk = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RK_CONTROL_PANEL_KEYBD, True)
            ' Same pattern as the delay setter: write the DWORD "RepeatRate", close the key, then
            ' notify the system.
            rk.SetValue("RepeatRate", Value, Microsoft.Win32.RegistryValueKind.DWord)
            rk.Close()
            NotifyWinUserSystem(NWUS_KEYBD_REPEAT_CHANGED)
        End Set
    End Property

    Private Declare Sub NotifyWinUserSystem Lib "coredll" (ByVal uEvent As Integer)

    ''' <summary>
    ''' Info is passed ByRef, so the native call fills the caller's structure in place.
    ''' </summary>
    Private Declare Function KeybdGetDeviceInfo Lib "coredll" (ByVal iIndex As Integer, ByRef Info As KBDI_AUTOREPEAT_INFO) As Integer

End Class
