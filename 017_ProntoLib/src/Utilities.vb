' Wraps device-level services for a Windows CE unit, mostly through platform-invoke calls into
' coredll and helper DLLs: flushing the registry to storage (synchronously or on a pool thread),
' volume and mute, suspend, ActiveSync and dial-up launching, license checks, hardware
' identification and database backup. The class is a MessageWindow so that a background registry
' save can post a private message back to its own window handle. WndProc then clears the pending
' state and raises OnRegSavedAsyncEnd on the window's thread. The shared RegSaveInProgress flag
' gates both save paths, so any save requested while an asynchronous one is pending throws. Most
' other members are shared; their only state is the cached device type, the last process
' information and the user directory path.
Imports Microsoft.WindowsCE.Forms
Imports Microsoft.Win32

Partial Public Class Utilities
    Inherits MessageWindow

    ''' <summary>
    ''' Window handle copied in the constructor; ThreadedRegSave uses it as the target of its
    ''' completion message.
    ''' </summary>
    Private MyHWND As IntPtr
    Private Disposed As Boolean = False
    ''' <summary>
    ''' Shared across all instances, so a pending asynchronous save started through one instance
    ''' blocks saves through any other. It is set in IntrnlAsyncSaveRegistry, cleared in WndProc and
    ''' reset by every constructor.
    ''' </summary>
    Public Shared RegSaveInProgress As Boolean

    ''' <summary>
    ''' Private message number used only between ThreadedRegSave and WndProc; the result code
    ''' travels in LParam.
    ''' </summary>
    Private Const WM_ASYNCREGSAVEDONE As Integer = &H700

    ''' <summary>
    ''' Runs on the thread that owns the window, so OnRegSavedAsyncEnd handlers run there rather
    ''' than on the pool thread that did the save. Because the flag is cleared here and not in the
    ''' worker, no new save can start before the completion message is delivered.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef msg As Message)
        Select Case msg.Msg
            Case WM_ASYNCREGSAVEDONE
                Me.RegSaveWrkrThread = Nothing
                RegSaveInProgress = False
                RaiseEvent OnRegSavedAsyncEnd()
        End Select
    End Sub

    Private Declare Function MHSaveRegistryKey Lib "ProntoHelpers.DLL" _
        (ByVal KeyHandle As IntPtr) As Integer
    ''' <summary>
    ''' Powers the system down; Suspend goes on to its next lines once this call returns.
    ''' </summary>
    Private Declare Sub GwesPowerOffSystem Lib "coredll.dll" Alias "GwesPowerOffSystem" ()
    Private Declare Function CreateMutexW Lib "coredll.dll" (ByVal Attr As Int32, ByVal Owner As Int32, _
                                        ByVal Name As String) As IntPtr
    Private Declare Function WaitForSingleObject Lib "coredll.dll" (ByVal Handle As IntPtr, _
                                        ByVal Timeout As Int32) As Int32
    Private Declare Function ReleaseMutex Lib "coredll.dll" (ByVal Handle As IntPtr) As Int32

    Public Enum ActiveSyncConnectionMode As Integer
        ASCM_USB
        ASCM_SerialCable
        ASCM_Bluetooth
        ASCM_IRDA
        ASCM_Network
        CONN_USB = ASCM_USB
        CONN_SERIAL = ASCM_Bluetooth
    End Enum

    ''' <summary>
    ''' Chooses which root keys ActualSaveOfRegistry flushes; ALL_REGISTRY covers all four named
    ''' roots.
    ''' </summary>
    Public Enum TypeOfRegSave As Integer
        ONLY_HKEY_CLASSES_ROOT
        ONLY_HKEY_CURRENT_USER
        ONLY_HKEY_LOCAL_MACHINE
        ONLY_HKEY_USERS
        ALL_REGISTRY
    End Enum

    Public Enum DBID As Integer
        CONTACTS_DB = 24
        APPOINTMENTS_DB = 25
        TASKS_DB = 26
        CATEGORIES_DB = 27
    End Enum


    Public Event OnRegSavedAsyncEnd()

    ''' <summary>
    ''' Result of ActualSaveOfRegistry when every flush call returned zero.
    ''' </summary>
    Public Const REG_FLUSH_OK As Integer = 0
    Public Const REG_FLUSH_ALLREADY_FLUSHING As Integer = -1

    ''' <summary>
    ''' Holds the delegate queued to the thread pool while a save is pending; WndProc and Dispose
    ''' set it back to Nothing.
    ''' </summary>
    Private RegSaveWrkrThread As System.Threading.WaitCallback

    ''' <summary>
    ''' The handle belongs to the window created with this instance on the constructing thread. That
    ''' thread's message loop must run for WndProc to receive the completion message.
    ''' </summary>
    Public Sub New()
        MyHWND = Me.Hwnd
        RegSaveInProgress = False
    End Sub

    ''' <summary>
    ''' Shadows hides the base Dispose. The Disposed flag makes the local cleanup run once, while
    ''' the base Dispose is called on every call.
    ''' </summary>
    Public Shadows Sub Dispose()
        If Not Disposed Then
            If RegSaveInProgress Then
                RegSaveWrkrThread = Nothing
            End If
            Disposed = True
        End If
        MyBase.Dispose()
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Dispose()
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    Public Sub SaveRegistry()
        InrnlSaveRegistry(TypeOfRegSave.ALL_REGISTRY)
    End Sub

    Public Sub SaveRegistry(ByVal Type As TypeOfRegSave)
        InrnlSaveRegistry(Type)
    End Sub

    ''' <summary>
    ''' Flushes on the caller's thread and throws with the combined code when it is nonzero. It
    ''' refuses to run while an asynchronous save is pending.
    ''' </summary>
    Private Sub InrnlSaveRegistry(ByVal Type As TypeOfRegSave)
        Dim ret As Integer

        If RegSaveInProgress = False Then
            ret = ActualSaveOfRegistry(Type)
            If ret <> REG_FLUSH_OK Then
                Throw New Exception("Error saving the registry synchronuosly. ERROR CODE: " & ret.ToString)
            End If
            Return
        Else
            Throw New Exception("Cannot save registry, because save operation is pending !")
        End If
    End Sub

    Public Sub AsyncSaveRegistry()
        IntrnlAsyncSaveRegistry(TypeOfRegSave.ALL_REGISTRY)
    End Sub

    Public Sub AsyncSaveRegistry(ByVal Type As TypeOfRegSave)
        IntrnlAsyncSaveRegistry(Type)
    End Sub

    ''' <summary>
    ''' The flag is set before queuing, so a second call made right after gets the exception even if
    ''' the pool thread has not started. The chosen TypeOfRegSave is boxed as the work item's state.
    ''' </summary>
    Private Sub IntrnlAsyncSaveRegistry(ByVal Type As TypeOfRegSave)
        If RegSaveInProgress = False Then
            RegSaveInProgress = True
            RegSaveWrkrThread = New System.Threading.WaitCallback(AddressOf ThreadedRegSave)
            System.Threading.ThreadPool.QueueUserWorkItem(RegSaveWrkrThread, Type)
        Else
            Throw New Exception("Cannot start a new asynchronuos save, because another save operation is pending !")
        End If
    End Sub

    Private Sub ThreadedRegSave(ByVal State As Object)
        Dim ResultCode As Integer
        Dim Msg As Message
        Dim Type As TypeOfRegSave

        ' Lowest priority lets other threads run ahead of the flush.
        System.Threading.Thread.CurrentThread.Priority = Threading.ThreadPriority.Lowest
        ' Unboxes the state back to the enum value passed in IntrnlAsyncSaveRegistry.
        Type = State
        ResultCode = ActualSaveOfRegistry(Type)

        ' Message is a structure, so WParam stays zero. Posting returns at once, and WndProc
        ' handles the message later on the window's thread.
        Msg.HWnd = MyHWND
        Msg.Msg = WM_ASYNCREGSAVEDONE
        Msg.LParam = New IntPtr(ResultCode)

        MessageWindow.PostMessage(Msg)
    End Sub

    ''' <summary>
    ''' Flushes each selected root and ORs the return codes together, so the result is zero only
    ''' when every call returned zero. A nonzero result says that some flush failed but not which
    ''' one; for example, codes 0 and 5 combine to 5.
    ''' </summary>
    Private Function ActualSaveOfRegistry(ByVal Type As TypeOfRegSave) As Integer
        Dim MyReturn As Integer

        If ((Type = TypeOfRegSave.ALL_REGISTRY) Or (Type = TypeOfRegSave.ONLY_HKEY_CURRENT_USER)) Then
            ' RootKeys values are the predefined root handles, and CType turns each one into the
            ' IntPtr handed to the helper.
            MyReturn = MyReturn Or MHSaveRegistryKey( _
                                            CType(RootKeys.HKEY_CURRENT_USER, IntPtr))
        End If
        If ((Type = TypeOfRegSave.ALL_REGISTRY) Or (Type = TypeOfRegSave.ONLY_HKEY_LOCAL_MACHINE)) Then
            MyReturn = MyReturn Or MHSaveRegistryKey( _
                                            CType(RootKeys.HKEY_LOCAL_MACHINE, IntPtr))
        End If
        If ((Type = TypeOfRegSave.ALL_REGISTRY) Or (Type = TypeOfRegSave.ONLY_HKEY_CLASSES_ROOT)) Then
            MyReturn = MyReturn Or MHSaveRegistryKey( _
                                            CType(RootKeys.HKEY_CLASSES_ROOT, IntPtr))
        End If
        If ((Type = TypeOfRegSave.ALL_REGISTRY) Or (Type = TypeOfRegSave.ONLY_HKEY_USERS)) Then
            MyReturn = MyReturn Or MHSaveRegistryKey( _
                                            CType(RootKeys.HKEY_USERS, IntPtr))
        End If

        Return MyReturn
    End Function

    ''' <summary>
    ''' Reads and writes the Mute value under the current user's ControlPanel\Volume key. The getter
    ''' converts the stored object to Integer, and the setter writes a DWORD.
    ''' </summary>
    Public Shared Property SoundsMute() As Integer
        Get
            Dim CUKey As RegistryKey, OVal As Object

            ' OpenSubKey returns Nothing when the key is absent, and the following GetValue then
            ' throws NullReferenceException.
            CUKey = Registry.CurrentUser.OpenSubKey("ControlPanel\Volume")
            OVal = CUKey.GetValue("Mute")
            CUKey.Close()
            Return CType(OVal, Integer)
        End Get
        Set(ByVal Value As Integer)
            Dim CUKey As RegistryKey

            ' Opened with write access, which SetValue requires.
            CUKey = Registry.CurrentUser.OpenSubKey("ControlPanel\Volume", True)
            CUKey.SetValue("Mute", Value, Microsoft.Win32.RegistryValueKind.DWord)
            CUKey.Close()
        End Set
    End Property

    ''' <summary>
    ''' The two pairs of register writes bracket the power-off call. The first pair runs before it,
    ''' and the second pair runs after it returns, touching the same registers in reverse order.
    ''' </summary>
    Public Shared Sub Suspend()
        ' FIrst we stop BTStack, since it blocks some functions
        BluetoothEx.Stop()

        I2C.WritePIC(111, 4)
        I2C.WritePIC(171, 1)

        GwesPowerOffSystem()

        I2C.WritePIC(171, 0)
        I2C.WritePIC(111, 255)
    End Sub

    ''' <summary>
    ''' Scales a 0 to 100 percentage to the 0 to 65535 wave range and places it in both 16-bit
    ''' halves of the value passed to waveOutSetVolume, where the low word is the left channel and
    ''' the high word the right.
    ''' </summary>
    Public WriteOnly Property MasterVolume() As Int16
        Set(ByVal Value As Int16)
            Dim vol As Int64

            ' The division yields a Double, and CType rounds it to the nearest even whole number:
            ' 50 gives 32767.5, which becomes 32768.
            vol = CType((Value * 65535) / 100, Int64)
            ' Copies the level into the high word: 32768 becomes 32768 + 2147483648 = 2147516416.
            vol = vol + (vol << 16)
            ' 2147450879 equals 32767 * 65537, the largest possible result whose bit 31 is clear.
            ' Setting the upper 32 bits sign-extends any larger value, so CInt receives the same
            ' bit pattern as a negative Integer instead of overflowing. For 100, 65535 * 65537 =
            ' &HFFFFFFFF becomes -1.
            If (vol > 2147450879) Then
                vol = vol Or &HFFFFFFFF00000000L
            End If
            waveOutSetVolume(0, CInt(vol))
        End Set
    End Property

    ''' <summary>
    ''' SND_ASYNC makes PlaySound return immediately while the file plays.
    ''' </summary>
    Public Sub PlaySound(ByVal FileName As String)
        PlSound(FileName, 0, SND_FILENAME Or SND_ASYNC)
    End Sub

    ''' <summary>
    ''' PlaySound called with a null name and zero flags stops any sound currently playing.
    ''' </summary>
    Public Sub StopSound()
        StSound(0, 0, 0)
    End Sub
    'Sound flags
    Private Const SND_ALIAS As Int32 = &H10000
    Private Const SND_FILENAME As Int32 = &H20000
    Private Const SND_RESOURCE As Int32 = &H40004
    Private Const SND_SYNC As Int32 = &H0
    Private Const SND_ASYNC As Int32 = &H1
    Private Const SND_NODEFAULT As Int32 = &H2
    Private Const SND_MEMORY As Int32 = &H4
    Private Const SND_LOOP As Int32 = &H8
    Private Const SND_NOSTOP As Int32 = &H10
    Private Const SND_NOWAIT As Int32 = &H2000

    ''' <summary>
    ''' Two declarations of the same export let one pass a string name and the other pass zero as
    ''' the name.
    ''' </summary>
    Private Declare Sub PlSound Lib "coredll" Alias "PlaySound" _
        (ByVal FileName As String, ByVal HModule As Int32, ByVal Flags As Int32)
    Private Declare Sub StSound Lib "coredll" Alias "PlaySound" _
        (ByVal Dummy As Int32, ByVal HModule As Int32, ByVal Flags As Int32)
    Private Declare Function waveOutSetVolume Lib "coredll" (ByVal hwo As Int32, ByVal Volume As Int32) As Int32
    Private Declare Function waveOutGetVolume Lib "coredll" (ByVal hwo As Int32, ByRef Volume As Int32) As Int32

    Private Const IMAGE_ID_GETUUID_MAXSIZE As Integer = 64

    Private Declare Function RegOpenKeyEx Lib "coredll.dll" Alias "RegOpenKeyEx" _
    (ByVal KeyHandle As IntPtr, ByVal SubKey As String, ByVal Options As Integer, _
    ByVal RegSAM As Integer, ByRef ResultHandle As IntPtr) As Integer
    Private Declare Function RegCloseKey Lib "coredll.dll" _
    (ByVal KeyHandle As IntPtr) As Integer
    Private Declare Function RegCreateKeyExW Lib "coredll.dll" _
    (ByVal KeyHandle As IntPtr, ByVal SubKey As String, ByVal RESERVED As Integer, _
    ByVal ClassName As String, ByVal Options As Integer, ByVal RegSAM As Integer, _
    ByVal SecAttr As IntPtr, ByRef ResultHandle As IntPtr, _
    ByRef Disposition As Integer) As Integer
    Private Declare Function RegEnumKeyExW Lib "coredll.dll" _
    (ByVal KeyHandle As IntPtr, ByVal Index As Integer, ByVal ValName As String, _
    ByRef ValBufSize As Integer, ByRef Reserved As Integer, ByVal ClassName As String, _
    ByRef ClassBufSize As Integer, ByRef WriteTime As Integer) As Integer
    Private Declare Function RegEnumValueW Lib "coredll.dll" _
    (ByVal KeyHandle As IntPtr, ByVal Index As Integer, ByVal ValueName As String, _
    ByRef ValBufSize As Integer, ByRef Reserved As Integer, ByRef DataType As Integer, _
    ByRef Data As Int16, ByRef DataBufSize As Integer) As Integer
    Private Declare Unicode Function RegSetValueExW Lib "coredll.dll" _
    (ByVal KeyHandle As IntPtr, ByVal ValueName As String, ByVal Reserved As Integer, _
    ByVal DataType As Integer, ByVal DataBytes() As Char, _
    ByVal DataBufSize As Integer) As Integer
    ''' <summary>
    ''' Unicode declaration that fills a Char buffer. RegQueryValueLen binds the same export with an
    ''' integer Data argument, so a zero can be passed to ask only for the length.
    ''' </summary>
    Private Declare Unicode Function RegQueryValueEx Lib "CoreDLL.DLL" ( _
        ByVal KeyHandle As IntPtr, ByVal ValueName As String, _
        ByRef Reserved As Integer, ByRef Type As Integer, _
        ByVal Data() As Char, ByRef DataLen As Integer) As Integer
    Private Declare Function RegQueryValueLen Lib "CoreDLL.DLL" Alias "RegQueryValueEx" ( _
        ByVal KeyHandle As IntPtr, ByVal ValueName As String, _
        ByRef Reserved As Integer, ByRef Type As Integer, _
        ByVal Data As Integer, ByRef DataLen As Integer) As Integer
    Private Enum RegDataTypes
        REG_NONE = 0
        REG_SZ = 1
        REG_EXPAND_SZ = 2
        REG_BINARY = 3
        REG_DWORD = 4
        REG_DWORD_LITTLE_ENDIAN = 4
        REG_DWORD_BIG_ENDIAN = 5
        REG_LINK = 6
        REG_MULTI_SZ = 7
        REG_RESOURCE_LIST = 8
        REG_FULL_RESOURCE_DESCRIPTOR = 9
        REG_RESOURCE_REQUIREMENTS_LIST = 10
        REG_QWORD = 11
        REG_QWORD_LITTLE_ENDIAN = 11
    End Enum
    ''' <summary>
    ''' The predefined root handles have their top bit set, so they are negative Integers; CType to
    ''' IntPtr keeps that bit pattern.
    ''' </summary>
    Private Enum RootKeys
        HKEY_CLASSES_ROOT = &H80000000
        HKEY_CURRENT_USER = &H80000001
        HKEY_LOCAL_MACHINE = &H80000002
        HKEY_USERS = &H80000003
    End Enum

    Private Declare Function RegisterWindowMessage Lib "coredll" Alias "RegisterWindowMessage" (ByVal MessageName As String) As Integer
    Private Declare Function CeRunAppAtEvent Lib "coredll" Alias "CeRunAppAtEvent" (ByVal AppName As String, ByVal EventNumber As Integer) As Integer

    Private Const NOTIFICATION_EVENT_NONE As Integer = 0
    Private Const NOTIFICATION_EVENT_TIME_CHANGE As Integer = 1
    Private Const NOTIFICATION_EVENT_SYNC_END As Integer = 2
    Private Const NOTIFICATION_EVENT_ON_AC_POWER As Integer = 3
    Private Const NOTIFICATION_EVENT_OFF_AC_POWER As Integer = 4
    Private Const NOTIFICATION_EVENT_NET_CONNECT As Integer = 5
    Private Const NOTIFICATION_EVENT_NET_DISCONNECT As Integer = 6
    Private Const NOTIFICATION_EVENT_DEVICE_CHANGE As Integer = 7
    Private Const NOTIFICATION_EVENT_IR_DISCOVERED As Integer = 8
    Private Const NOTIFICATION_EVENT_RS232_DETECTED As Integer = 9
    Private Const NOTIFICATION_EVENT_RESTORE_END As Integer = 10
    Private Const NOTIFICATION_EVENT_WAKEUP As Integer = 11
    Private Const NOTIFICATION_EVENT_TZ_CHANGE As Integer = 12
    Private Const NOTIFICATION_EVENT_MACHINE_NAME_CHANGE As Integer = 13

    Private Const EvvelioSection As String = "SOFTWARE\EVVELIO\Pronto"

    Private Declare Function LHVerifyLicense Lib "ProntoHelpers" (ByVal productID As String, ByVal licFile As String) As Int32
    Private Declare Function CreateProcess Lib "coredll" Alias "CreateProcessW" ( _
        ByVal lpApplicationName As String, _
        ByVal lpCommandLine As String, _
        ByVal lpProcessAttributes As IntPtr, _
        ByVal lpThreadAttributes As IntPtr, _
        ByVal bInheritHandles As Int32, _
        ByVal dwCreationFlags As Int32, _
        ByVal lpEnvironment As IntPtr, _
        ByVal lpCurrentDirectory As IntPtr, _
        ByVal lpStartupInfo As IntPtr, _
        ByRef lpProcessInformation As PROCESS_INFORMATION) As Int32

    Private Structure PROCESS_INFORMATION
        Dim hProcess As IntPtr
        Dim hThread As IntPtr
        Dim dwProcessId As Integer
        Dim dwThreadId As Integer
    End Structure
    ''' <summary>
    ''' Receives process information from CreateProcess in StartActiveSync and DialUpConnect.
    ''' Because it is shared, each launch overwrites the previous result.
    ''' </summary>
    Private Shared aspi As PROCESS_INFORMATION
    Private Const WM_CLOSE As Integer = &H10
    Private Shared rnapi As PROCESS_INFORMATION
    Private Declare Function RasEnumConnections Lib "coredll" Alias "RasEnumConnections" ( _
        ByVal lprasconn As RASCONN(), ByRef lpcb As Integer, ByRef lpcConnections As Integer) As Integer
    Private Declare Function RasHangUp Lib "coredll" Alias "RasHangUp" ( _
        ByVal Session As IntPtr) As Integer
    Friend Structure RASCONN
        Dim dwSize As Integer
        Dim hrasconn As IntPtr
        Dim szEntryName_01 As Char
        Dim szEntryName_02 As Char
        Dim szEntryName_03 As Char
        Dim szEntryName_04 As Char
        Dim szEntryName_05 As Char
        Dim szEntryName_06 As Char
        Dim szEntryName_07 As Char
        Dim szEntryName_08 As Char
        Dim szEntryName_09 As Char
        Dim szEntryName_10 As Char
        Dim szEntryName_11 As Char
        Dim szEntryName_12 As Char
        Dim szEntryName_13 As Char
        Dim szEntryName_14 As Char
        Dim szEntryName_15 As Char
        Dim szEntryName_16 As Char
        Dim szEntryName_17 As Char
        Dim szEntryName_18 As Char
        Dim szEntryName_19 As Char
        Dim szEntryName_20 As Char
        Dim szEntryName_21 As Char

    End Structure
    Private Declare Function FindWindowFromClassName Lib "coredll" Alias "FindWindow" (ByVal ClassName As String, ByVal dummy As Int32) As IntPtr
    Private Declare Function GetDeviceID Lib "drvlib_app.dll" Alias "Get_DeviceID" (ByVal devid_type As Int32, ByVal devid() As Byte) As Int32
    Private Declare Function GetKuKDeviceID Lib "drvlib_app.dll" Alias "Get_DeviceID" (ByVal devid_type As Int32, ByRef devid As KUKDEVICE) As Int32

#Region "Device identification support"
    ''' <summary>
    ''' The aliases share values with the named models, so PPC, AT2 and CEQRFWVGA compare equal to
    ''' POCKET_PC, PRONTO_40 and PRONTO_QS.
    ''' </summary>
    Public Enum ProntoDeviceTypes As Integer
        UNKNOWN = 0
        BOOTLOADER = 1
        PRONTO_18 = 2
        PRONTO_QS = 3
        PRONTO_40 = 4
        PRONTO_BS = 5
        POCKET_PC = 6
        PRONTO_18NT = 7
        PPC = POCKET_PC
        AT2 = PRONTO_40
        CEQRFWVGA = PRONTO_QS
        Iris = 8
        Trekker = 9
    End Enum
    Private Const DEVICE_ID_TYPE_MICROSOFT As Integer = 0
    Private Const DEVICE_ID_TYPE_KUK As Integer = 1

    ''' <summary>
    ''' Layout filled by Get_DeviceID with the DEVICE_ID_TYPE_KUK type. The sixteen identifier bytes
    ''' are declared as separate fields, so they sit inline in the marshalled structure.
    ''' </summary>
    Public Structure KUKDEVICE
        Dim dwSize As Integer
        Dim dwPresetIDOffset As Integer
        Dim dwPresetIDBytes As Integer
        Dim dwPlatformIDOffset As Integer
        Dim dwPlatformIDBytes As Integer

        Dim devid_0 As Byte
        Dim devid_1 As Byte
        Dim devid_2 As Byte
        Dim devid_3 As Byte
        Dim devid_4 As Byte
        Dim devid_5 As Byte
        Dim devid_6 As Byte
        Dim devid_7 As Byte
        Dim devid_8 As Byte
        Dim devid_9 As Byte
        Dim devid_A As Byte
        Dim devid_B As Byte
        Dim devid_C As Byte
        Dim devid_D As Byte
        Dim devid_E As Byte
        Dim devid_F As Byte
    End Structure

    Private Declare Function MHGetFlashID Lib "ProntoHelpers" () As Int32

    ''' <summary>
    ''' Not a constant because SetUserDirectoty can replace it. GetUserDirectory and the default
    ''' database file path both read it.
    ''' </summary>
    Private Shared USER_DIR As String = "\Flashdisk\User"
    Private Const PRONTO_DIR As String = "\Flashdisk\Pronto"
    Private Const LICENSE_DIR As String = "\Flashdisk\Pronto\Licenses"

    ''' <summary>
    ''' Selects the connection by writing the Cnct string under ControlPanel\Comm, then launches
    ''' repllog.exe. IrDA leaves Cnct as it was, and only the network mode passes a command-line
    ''' argument.
    ''' </summary>
    Public Shared Sub StartActiveSync(ByVal ConnectionMode As ActiveSyncConnectionMode, _
        Optional ByVal RFCChannel As Integer = 0)
        Dim Param As String = ""

        Dim keyCeSync As RegistryKey = Registry.CurrentUser.OpenSubKey("ControlPanel\Comm", True)

        Select Case ConnectionMode
            Case ActiveSyncConnectionMode.ASCM_USB
                keyCeSync.SetValue("Cnct", "usb", RegistryValueKind.String)
            Case ActiveSyncConnectionMode.ASCM_SerialCable
                keyCeSync.SetValue("Cnct", "com1_115k", RegistryValueKind.String)

            Case ActiveSyncConnectionMode.ASCM_Bluetooth
                keyCeSync.SetValue("Cnct", "BTAS", RegistryValueKind.String)
                ' Port 8 is destroyed before being created again, so each call rebuilds it with
                ' the current channel or service.
                BluetoothEx.DestroyPort(8, "COM")
                ' A positive RFCChannel selects that channel directly; zero or a negative value
                ' falls back to the serial port service type.
                If (RFCChannel > 0) Then
                    BluetoothEx.CreatePort(8, RFCChannel, False, BluetoothEx.ActiveSyncDevice, True, "COM")
                Else
                    BluetoothEx.CreatePort(8, BluetoothEx.ServiceTypes.SerialPort, BluetoothEx.ActiveSyncDevice, True, "COM")
                End If
            Case ActiveSyncConnectionMode.ASCM_IRDA

            Case ActiveSyncConnectionMode.ASCM_Network
                Param = "/remote"
        End Select
        keyCeSync.Close()

        Dim MyReturn As Int32
        MyReturn = CreateProcess("repllog.exe", Param, IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, aspi)

        ' CreateProcess returns zero on failure.
        If (MyReturn = 0) Then
            Throw New Exception("Cannot start ActiveSync")
        End If
    End Sub

    ''' <summary>
    ''' Closes the window of class ReplLog by posting WM_CLOSE. It does nothing if no such window
    ''' exists and does not wait for the window to close.
    ''' </summary>
    Public Shared Sub StopActiveSync()
        Dim hWnd As IntPtr
        Dim msg As Message

        hWnd = FindWindowFromClassName("ReplLog", 0)
        If (hWnd.ToInt32 <> 0) Then
            msg.HWnd = hWnd
            msg.Msg = WM_CLOSE
            MessageWindow.PostMessage(msg)
        End If
    End Sub

    ''' <summary>
    ''' Launches rnaapp.exe for the named connection. For the name BluetoothDUN, it first rebuilds
    ''' Bluetooth port 7.
    ''' </summary>
    Public Shared Sub DialUpConnect(ByVal ConnectoidName As String)
        Dim Param As String
        Dim RetCode As Integer

        If (ConnectoidName = "BluetoothDUN") Then
            BluetoothEx.DestroyPort(7, "COM")
            BluetoothEx.CreatePort(7, BluetoothEx.ServiceTypes.SerialPort, BluetoothEx.DialUpDevice, True, "COM")
        End If

        ' Quotes are removed from the name so it cannot end the quoted argument early: My "Net"
        ' becomes -e"My Net" -n -p -m.
        Param = "-e""" & Replace(ConnectoidName, """", "") & """ -n -p -m"
        RetCode = CreateProcess("rnaapp.exe", Param, IntPtr.Zero, IntPtr.Zero, 0, 0, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero, aspi)

        If (RetCode = 0) Then
            Throw New Exception("Cannot start ActiveSync")
        End If
    End Sub

    Public Shared Sub DialUpDisconnect()
    End Sub
#End Region
#Region "Directories"
    ''' <summary>
    ''' Each directory getter creates its folder on demand, so callers can use the returned path at
    ''' once.
    ''' </summary>
    Public Shared Function GetProntoDirectory() As String
        If System.IO.Directory.Exists(PRONTO_DIR) = False Then
            System.IO.Directory.CreateDirectory(PRONTO_DIR)
        End If

        Return PRONTO_DIR
    End Function

    ''' <summary>
    ''' Replaces the shared path used by GetUserDirectory and the default database file, and creates
    ''' the folder if it is missing.
    ''' </summary>
    Public Shared Sub SetUserDirectoty(ByVal UserDir As String)
        USER_DIR = UserDir

        If System.IO.Directory.Exists(USER_DIR) = False Then
            System.IO.Directory.CreateDirectory(USER_DIR)
        End If
    End Sub

    Public Shared Function GetUserDirectory() As String
        If System.IO.Directory.Exists(USER_DIR) = False Then
            System.IO.Directory.CreateDirectory(USER_DIR)
        End If

        Return USER_DIR
    End Function

    Public Shared Function GetLicensesDirectory() As String
        If System.IO.Directory.Exists(LICENSE_DIR) = False Then
            System.IO.Directory.CreateDirectory(LICENSE_DIR)
        End If

        Return LICENSE_DIR
    End Function
#End Region
#Region "License info class"
    ''' <summary>
    ''' Pairs a product ID with a license file path for VerifyLicense; both start as empty strings.
    ''' </summary>
    Public Class LicenseInfo
        Private licFile As String = ""
        Private pid As String = ""

        Public Property LicenseFile() As String
            Get
                Return licFile
            End Get
            Set(ByVal Value As String)
                licFile = Value
            End Set
        End Property

        Public Property ProductID() As String
            Get
                Return pid
            End Get
            Set(ByVal Value As String)
                pid = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns False when the product ID is null or empty or the file is absent; the file's
        ''' content is not examined here.
        ''' </summary>
        Public Function Exists() As Boolean
            If String.IsNullOrEmpty(pid) OrElse _
                System.IO.File.Exists(licFile) = False Then

                Return False
            End If

            Return True
        End Function

    End Class

    ''' <summary>
    ''' Nothing counts as licensed and returns True. A LicenseInfo whose Exists is False returns
    ''' False. Otherwise the helper decides, and any nonzero result means True.
    ''' </summary>
    Public Shared Function VerifyLicense(ByVal Info As LicenseInfo) As Boolean
        Dim MyReturn As Boolean = False

        If Info Is Nothing Then
            MyReturn = True
        Else
            If Info.Exists Then
                MyReturn = Not (LHVerifyLicense(Info.ProductID, Info.LicenseFile) = 0)
            End If
        End If

        Return MyReturn
    End Function
#End Region
#Region "Pronto Specific hw info"
    ''' <summary>
    ''' Each read calls the driver and copies the sixteen identifier bytes, devid_0 through devid_F
    ''' in order, into a new array.
    ''' </summary>
    Public Shared ReadOnly Property DeviceID() As Byte()
        Get
            Dim keys As KUKDEVICE

            GetKuKDeviceID(DEVICE_ID_TYPE_KUK, keys)
            Return New Byte() {keys.devid_0, keys.devid_1, keys.devid_2, keys.devid_3, _
                                keys.devid_4, keys.devid_5, keys.devid_6, keys.devid_7, _
                                keys.devid_8, keys.devid_9, keys.devid_A, keys.devid_B, _
                                keys.devid_C, keys.devid_D, keys.devid_E, keys.devid_F}
        End Get
    End Property

    Public Shared ReadOnly Property FlashID() As Int32
        Get
            Return MHGetFlashID()
        End Get
    End Property

    ''' <summary>
    ''' The Static local caches the type after the first recognized reading. An UNKNOWN result is
    ''' not cached, so the controller is read again on the next call.
    ''' </summary>
    Public Shared ReadOnly Property DeviceType() As ProntoDeviceTypes
        Get
            Static m_DevType As ProntoDeviceTypes = ProntoDeviceTypes.UNKNOWN

            If m_DevType = ProntoDeviceTypes.UNKNOWN Then
                Dim MyPICType As Byte = I2C.ReadPIC(255)

                ' Several readings map to the same type, and any reading not listed yields
                ' UNKNOWN.
                Select Case MyPICType
                    Case 192, 208               '&HC0, &HD0
                        m_DevType = ProntoDeviceTypes.BOOTLOADER
                    Case 64                '&H40
                        m_DevType = ProntoDeviceTypes.PRONTO_QS
                    Case 80                '&H50
                        m_DevType = ProntoDeviceTypes.PRONTO_40
                    Case 96                '&H60
                        m_DevType = ProntoDeviceTypes.PRONTO_18NT
                    Case 6, 7, 8, 10, 11, 12               '&H6, &H7, &H8, &HA, &HB, &HC
                        m_DevType = ProntoDeviceTypes.PRONTO_18
                    Case Else
                        m_DevType = ProntoDeviceTypes.UNKNOWN
                End Select
            End If

            Return m_DevType
        End Get
    End Property

    ''' <summary>
    ''' Only the three listed types read a revision from the controller; every other type, including
    ''' UNKNOWN, gives 0.
    ''' </summary>
    Public Shared ReadOnly Property HardwareRevision() As Integer
        Get
            Dim MyRet As Integer = 0

            Select Case DeviceType()
                Case ProntoDeviceTypes.PRONTO_QS, _
                    ProntoDeviceTypes.PRONTO_40, _
                    ProntoDeviceTypes.PRONTO_18NT
                    MyRet = I2C.ReadPIC(133)

            End Select

            Return MyRet
        End Get
    End Property

    ''' <summary>
    ''' Types not listed leave the Get without a Return, so the property yields False, the Boolean
    ''' default.
    ''' </summary>
    Public Shared ReadOnly Property HasVolumeControl() As Boolean
        Get
            Select Case DeviceType()
                Case ProntoDeviceTypes.PRONTO_18, ProntoDeviceTypes.PRONTO_18NT
                    Return False
                Case ProntoDeviceTypes.PRONTO_QS, ProntoDeviceTypes.PRONTO_40
                    Return True
            End Select
        End Get
    End Property

    ''' <summary>
    ''' As in HasVolumeControl, types not listed, including UNKNOWN, yield False.
    ''' </summary>
    Public Shared ReadOnly Property HasBrailleKeyboard() As Boolean
        Get
            Select Case DeviceType()
                Case ProntoDeviceTypes.PRONTO_18, ProntoDeviceTypes.PRONTO_18NT
                    Return True
                Case ProntoDeviceTypes.PRONTO_QS
                    Return False
                Case ProntoDeviceTypes.PRONTO_40
                    Return True
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Types not listed yield the Boolean default, False.
    ''' </summary>
    Public Shared ReadOnly Property HasQWERTYKeyboard() As Boolean
        Get
            Select Case DeviceType()
                Case ProntoDeviceTypes.PRONTO_18, ProntoDeviceTypes.PRONTO_18NT
                    Return False
                Case ProntoDeviceTypes.PRONTO_QS
                    Return True
                Case ProntoDeviceTypes.PRONTO_40
                    Return True

            End Select
        End Get
    End Property
#End Region
#Region "Registry Related Functions"
    ''' <summary>
    ''' Writes Value as a REG_SZ named Hive under Key, creating the key if it does not exist. It
    ''' returns True only when the set call returned zero.
    ''' </summary>
    Public Function RegWriteValue(ByVal Key As String, ByVal Hive As String, ByVal Value As String) As Boolean
        Dim ValLen As Integer
        Dim ValChars() As Char
        Dim SubKey As String
        Dim MyReturn As Boolean
        Dim KeyHandle As IntPtr
        Dim RetCode As Integer
        Dim RootHandle As IntPtr

        ' ExtractRootHandle returns the subkey path and supplies the root handle through its ByRef
        ' argument.
        SubKey = ExtractRootHandle(Key, RootHandle)
        RetCode = RegOpenKeyEx(RootHandle, SubKey, 0, 0, KeyHandle)
        ' Code 2 is ERROR_FILE_NOT_FOUND, so a missing key is created here; any other code goes on
        ' with the handle as the open call left it.
        If RetCode = 2 Then
            RetCode = RegCreateKeyExW(RootHandle, SubKey, 0, "", 0, 0, New IntPtr(0), KeyHandle, 0)
        End If

        ValLen = Value.Length
        ' An upper bound of ValLen gives ValLen + 1 elements, and the last one stays Chr(0) as the
        ' terminator.
        ValChars = New Char(ValLen) {}
        Value.CopyTo(0, ValChars, 0, ValLen)
        ' The length is in bytes for UTF-16 with the terminator, as RegReadValue expects. For
        ' example, "abc" is written as 8 bytes.
        RetCode = RegSetValueExW(KeyHandle, Hive, 0, RegDataTypes.REG_SZ, ValChars, (ValLen + 1) * 2)
        MyReturn = (RetCode = 0)
        RetCode = RegCloseKey(KeyHandle)

        Return MyReturn
    End Function

    ''' <summary>
    ''' Returns the string stored in value Hive under Key and reports its registry type through
    ''' Type. It returns an empty string when the key cannot be opened or the size query fails.
    ''' </summary>
    Public Function RegReadValue(ByVal Key As String, ByVal Hive As String, ByRef Type As Integer) As String
        Dim RetCode As Integer
        Dim SubKey As String
        Dim DataLen As Integer
        Dim KeyHandle As IntPtr
        Dim MyReturn As String = ""
        Dim RootHandle As IntPtr

        SubKey = ExtractRootHandle(Key, RootHandle)
        RetCode = RegOpenKeyEx(RootHandle, SubKey, 0, 0, KeyHandle)
        If RetCode = 0 Then
            Dim Data() As Char

            ' Passing zero as the data pointer asks only for the size in bytes, which DataLen
            ' receives.
            RetCode = RegQueryValueLen(KeyHandle, Hive, 0, Type, 0, DataLen)
            If RetCode = 0 Then
                ' Halves the byte count to get UTF-16 characters: for "abc", DataLen is 8, giving
                ' four chars including the terminator.
                Data = New Char(DataLen \ 2 - 1) {}
                RetCode = RegQueryValueEx(KeyHandle, Hive, 0, Type, Data, DataLen)
                ' Drops the terminator, so 8 bytes give a string of 3 characters.
                MyReturn = New String(Data, 0, DataLen \ 2 - 1)
            End If
            RegCloseKey(KeyHandle)
        End If

        Return MyReturn
    End Function
#End Region
#Region "Database stuff"
    ''' <summary>
    ''' Copies a named database from a source volume to a destination volume. Backup and Restore
    ''' call it with those two arguments in opposite order.
    ''' </summary>
    Private Declare Function DBHSaveDatabase Lib "ProntoHelpers" (ByVal DBName As String, _
                                                            ByVal SRC_DBVolume As String, _
                                                            ByVal DST_DBVolume As String) As Int32

    Private Declare Function DBHSaveDatabaseByID Lib "ProntoHelpers" (ByVal ID As Int32, _
                                                                ByVal SRC_DBVolume As String, _
                                                                ByVal DST_DBVolume As String) As Int32
    'Database backup functions; each returns whether the helper copied the database
    Public Function BackupDatabase(ByVal DatabaseName As String, Optional ByVal VolumeName As String = "") As Boolean
        Dim MyRet As Boolean

        ' With no volume given, the database goes to Databases.pdb in the user directory. The
        ' Int32 result converts to Boolean, with any nonzero value giving True.
        If VolumeName = "" Then
            MyRet = DBHSaveDatabase(DatabaseName, "SystemHeap", GetUserDirectory() & "\Databases.pdb")
        Else
            MyRet = DBHSaveDatabase(DatabaseName, "SystemHeap", VolumeName)
        End If
        Return MyRet
    End Function

    ''' <summary>
    ''' Mirrors BackupDatabase with source and destination swapped, so by default it reads back from
    ''' Databases.pdb into SystemHeap.
    ''' </summary>
    Public Function RestoreDatabase(ByVal DatabaseName As String, Optional ByVal VolumeName As String = "") As Boolean
        Dim MyRet As Boolean

        If VolumeName = "" Then
            MyRet = DBHSaveDatabase(DatabaseName, GetUserDirectory() & "\Databases.pdb", "SystemHeap")
        Else
            MyRet = DBHSaveDatabase(DatabaseName, VolumeName, "SystemHeap")
        End If
        Return MyRet
    End Function

    ''' <summary>
    ''' By-ID form of BackupDatabase; the DBID value is passed to the helper as an integer, with the
    ''' same default file.
    ''' </summary>
    Public Function BackupDatabaseByID(ByVal ID As DBID, Optional ByVal VolumeName As String = "") As Boolean
        Dim MyRet As Boolean

        If VolumeName = "" Then
            MyRet = DBHSaveDatabaseByID(ID, "SystemHeap", GetUserDirectory() & "\Databases.pdb")
        Else
            MyRet = DBHSaveDatabaseByID(ID, "SystemHeap", VolumeName)
        End If
        Return MyRet
    End Function

    ''' <summary>
    ''' By-ID form of RestoreDatabase, copying from the file or given volume back into SystemHeap.
    ''' </summary>
    Public Function RestoreDatabaseByID(ByVal ID As DBID, Optional ByVal VolumeName As String = "") As Boolean
        Dim MyRet As Boolean

        If VolumeName = "" Then
            MyRet = DBHSaveDatabaseByID(ID, GetUserDirectory() & "\Databases.pdb", "SystemHeap")
        Else
            MyRet = DBHSaveDatabaseByID(ID, VolumeName, "SystemHeap")
        End If
        Return MyRet
    End Function
#End Region

End Class
