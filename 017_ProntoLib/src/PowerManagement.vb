' Reads and sets battery, charger and calibration values held in device firmware registers, and
' turns a registered window message into .NET events. A shared constructor runs once per process;
' it allocates a physical port and reads the firmware version from register 255. Every
' version-dependent property then uses that version to pick its register layout and value scaling,
' or throws NOT_SUPP_STR. A read or write of the remote battery-manager register runs in two
' steps. BMStartRead or BMStartWrite sends the request and sets BMState. The next battery message
' to WndProc reports the outcome and puts BMState back to Idle.
Imports System.Runtime.InteropServices
Imports ProntoLib.Utilities
Imports System.Threading

Public Class PowerManagement
    Inherits Microsoft.WindowsCE.Forms.MessageWindow

    ''' <summary>
    ''' Message thrown by every member whose Select finds no case for the current firmware version.
    ''' </summary>
    Private Const NOT_SUPP_STR As String = "Not supported in the PIC/ATMEL firmware"
    ''' <summary>
    ''' Tracks the one outstanding battery-manager request. Only Idle lets a new request start.
    ''' </summary>
    Private Enum BMStates
        Idle
        Read
        Write
    End Enum

    Private BMState As BMStates = BMStates.Idle
    Private Shared UserConfig As New XMLCfgFile
    Private disposed As Boolean = False

    Private Declare Function RegisterWindowMessage Lib "coredll" (ByVal MessageName As String) As Integer
    Private Declare Function MHRegisterInputClient Lib "ProntoHelpers" (ByVal Hwnd As Integer) As Integer
    Private Declare Function MHUnregisterInputClient Lib "ProntoHelpers" (ByVal Hwnd As Integer) As Integer
    Private Declare Function PortAllocPhysical Lib "ProntoHelpers" (ByVal PhysBaseAddres As Integer, ByVal Size As Integer) As Integer
    Private Declare Sub PortFree Lib "ProntoHelpers" (ByVal PortHandle As Integer)
    Private Declare Function PortReadByte Lib "ProntoHelpers" (ByVal PortHandle As Integer) As Byte

#Region " P R O N T O _ B A T T E R Y _ M A N A G E M E N T   m e s s a g e "
    Public Event OnBatteryManagement(ByVal Data As Byte, ByVal Status As Byte)
    Public Event OnShutdown()
    Public Event OnBMReadComplete(ByVal Data As Byte)
    Public Event OnBMWriteComplete()
    Public Event OnBMError()
    ''' <summary>
    ''' Message id that RegisterWindowMessage returns for the name. Any process that registers the
    ''' same name gets the same id, so WndProc can compare m.Msg against it.
    ''' </summary>
    Private wm_pronto_battery_management As Integer

    Public Sub New()
        wm_pronto_battery_management = RegisterWindowMessage("WM_PRONTO_BATTERY_MANAGEMENT")
        ' Hands this window's handle to ProntoHelpers. Dispose hands it back through
        ' MHUnregisterInputClient.
        MHRegisterInputClient(Me.Hwnd.ToInt32)
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        If Not Me.disposed Then
            Dim Addr As Byte
            Dim Status As Byte

            Select Case m.Msg
                ' WParam packs two bytes. For example, WParam &H8112 gives Addr &H12 and Status
                ' &H81. Status bit 0 set means the pending request failed, and bit 7 set raises
                ' OnShutdown.
                Case Me.wm_pronto_battery_management
                    Addr = CType((m.WParam.ToInt32 And 255), Byte)
                    Status = CType(((m.WParam.ToInt32 >> 8) And 255), Byte)
                    RaiseEvent OnBatteryManagement(CType((m.WParam.ToInt32 And 255), Byte), CType(((m.WParam.ToInt32 >> 8) And 255), Byte))

                    ' This will repeatedly give us the status of the Big Brother...
                    Select Case BMState
                        Case BMStates.Read
                            If (Status And &H1) = 0 Then
                                RaiseEvent OnBMReadComplete(Addr)
                            Else
                                RaiseEvent OnBMError()
                            End If
                        Case BMStates.Write
                            If (Status And &H1) = 0 Then
                                RaiseEvent OnBMWriteComplete()
                            Else
                                RaiseEvent OnBMError()
                            End If
                    End Select

                    ' Checked on every battery message, whatever BMState holds.
                    If (Status And &H80) <> 0 Then
                        RaiseEvent OnShutdown()
                    End If

                    ' Any battery message ends the pending request, so the next BMStartRead or
                    ' BMStartWrite can proceed.
                    BMState = BMStates.Idle
            End Select
        End If
    End Sub
#End Region

#Region " S H A R E D   c o d e  ( f o r   P o c k e t   P C   a n d   P r o n t o   t o o ) "
    ' The only difference between Pocket PC and original Pronto API is the way for access the BQ not the PIC, so
    ' I do not re-write all the code, but introduce conditional access instead. It is easier for
    ' maintaining this code, un-easy for reading. Sorry about it.
    Private Shared ph As Integer = 0
    Private Shared PICVersion As Byte = 0
    ''' <summary>
    ''' Runs once per process before any shared member is used. PICVersion then stays fixed for
    ''' every later property call.
    ''' </summary>
    Shared Sub New()
        ph = PortAllocPhysical(218103808, 4)
        PICVersion = I2C.ReadPIC(255)
    End Sub

    Public Overloads Sub Dispose()
        ' The guard makes the unregister happen only once, even though Finalize also calls
        ' Dispose. MyBase.Dispose still runs on every call.
        If Me.disposed = False Then
            MHUnregisterInputClient(Me.Hwnd.ToInt32)
            ' ph is shared and made once per process by the shared constructor, so an instance
            ' leaves it to the other instances and to ChargerState.
            Me.disposed = True
        End If

        MyBase.Dispose()
    End Sub

    Protected Overrides Sub Finalize()
        Dispose()
        MyBase.Finalize()
    End Sub

    ''' <summary>
    ''' Ignored unless Idle, so a second call before the completion message is dropped silently.
    ''' Setting bit 7 of the address marks a write. For example, address 5 is sent as 133, and the
    ''' data byte follows after a 5 ms pause.
    ''' </summary>
    Public Sub BMStartWrite(ByVal Address As Byte, ByVal Data As Byte)
        If BMState = PowerManagement.BMStates.Idle Then
            BMState = BMStates.Write
            I2C.WritePIC(70, Address Or 128)
            Thread.Sleep(5)
            I2C.WritePIC(72, Data)
        End If
    End Sub

    ''' <summary>
    ''' Clearing bit 7 of the address marks a read. For example, 133 is sent as 5. The byte read
    ''' arrives later as Addr in OnBMReadComplete.
    ''' </summary>
    Public Sub BMStartRead(ByVal Address As Byte)
        If BMState = PowerManagement.BMStates.Idle Then
            BMState = BMStates.Read
            I2C.WritePIC(70, Address And 127)
        End If
    End Sub

    ''' <summary>
    ''' Lets a new request start when no completion message is expected. A message that arrives
    ''' later is still reported against whatever request is then pending.
    ''' </summary>
    Public Sub BMCancelRW()
        BMState = BMStates.Idle
    End Sub

    Public Shared ReadOnly Property BatteryVoltage() As Double
        ' Measured only while the EL is ON
        Get
            Dim a, b, c As Integer
            ' Versions 6 and 10 give a 10-bit count scaled to 3.3 × 820/620 at full scale. For
            ' example, a count of 620 gives 3.3 × 820/1023 ≈ 2.645. Versions 7 and 11 do the same
            ' with 12 bits, with the low byte in 84. From version 8 on, the pair is a value in
            ' thousandths. For example, low 160 and high 14 give 3744, which returns 3.744. Any
            ' other version leaves the Select without a Return, so the property gives 0.
            Select Case PICVersion
                Case 6, 10
                    a = I2C.ReadPIC(120)
                    b = I2C.ReadPIC(121)
                    c = ((a * 256) + b) And &H3FF
                    Return c * 3.3 * 820 / 620 / &H3FF
                Case 7, 11
                    b = I2C.ReadPIC(84)
                    a = I2C.ReadPIC(85)
                    c = ((a * 256) + b) And &HFFF
                    Return c * 3.3 * 820 / 620 / &HFFF
                Case 8, 12, 64, 80, 96
                    b = I2C.ReadPIC(84)
                    a = I2C.ReadPIC(85)
                    Return ((a * 256) + b) / 1000
            End Select
        End Get
    End Property

    Public Overloads Shared Property ShutDownVoltage() As Double
        Get
            Dim a, b, c As Integer
            Select Case PICVersion
                Case 7, 11
                    b = I2C.ReadPIC(82)
                    a = I2C.ReadPIC(83)
                    c = ((a * 256) + b) And &HFFF
                    Return c * 3.3 * 820 / 620 / &HFFF
                Case 8, 12, 64, 80, 96
                    b = I2C.ReadPIC(82)
                    a = I2C.ReadPIC(83)
                    Return ((a * 256) + b) / 1000
                Case Else
                    Throw New Exception(NOT_SUPP_STR)
            End Select
        End Get

        Set(ByVal Value As Double)
            ' Inverse of the getter's scaling. For version 7 and 4.0, 4 × 620 × 4095/(3.3 × 820) ≈
            ' 3753 = &HEA9, so &HA9 goes to 80 and &H0E to 81. From version 8 on, 3.45 becomes
            ' 3450, so &H7A and &H0D are written. The getter reads registers 82 and 83, not the
            ' pair written here.
            Dim c As Integer
            Select Case PICVersion
                Case 7, 11
                    c = CInt(Value / 3.3 / 820 * 620 * &HFFF) And &HFFF
                    I2C.WritePIC(80, c And &HFF)
                    I2C.WritePIC(81, (c >> 8) And &HFF)
                Case 8, 12, 64, 80, 96 ' Pocket PC
                    c = Value * 1000
                    I2C.WritePIC(80, c And &HFF)
                    I2C.WritePIC(81, (c >> 8) And &HFF)
                Case Else
                    Throw New Exception(NOT_SUPP_STR)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Another name for ShutDownVoltage, so it throws for the same firmware versions.
    ''' </summary>
    Public Shared Property BattEmptyVoltage() As Double
        Get
            Return PowerManagement.ShutDownVoltage
        End Get
        Set(ByVal Value As Double)
            PowerManagement.ShutDownVoltage = Value
        End Set
    End Property

    Public Shared Property ResumeVoltage() As Double
        Get
            Dim a, b, c As Integer
            Select Case PICVersion
                Case 7, 11
                    b = I2C.ReadPIC(92)
                    a = I2C.ReadPIC(93)
                    c = ((a * 256) + b) And &HFFF
                    Return c * 3.3 * 820 / 620 / &HFFF
                Case 8, 12, 64, 80, 96
                    b = I2C.ReadPIC(92)
                    a = I2C.ReadPIC(93)
                    Return ((a * 256) + b) / 1000
                Case Else
                    Throw New Exception(NOT_SUPP_STR)
            End Select
        End Get
        Set(ByVal Value As Double)
            ' Uses the same scaling as ShutDownVoltage's setter. It writes 90 and 91, while the
            ' getter reads 92 and 93.
            Dim c As Integer
            Select Case PICVersion
                Case 7, 11
                    c = CInt(Value / 3.3 / 820 * 620 * &HFFF) And &HFFF
                    I2C.WritePIC(90, c And &HFF)
                    I2C.WritePIC(91, (c >> 8) And &HFF)
                Case 8, 12, 64, 80, 96
                    c = Value * 1000
                    I2C.WritePIC(90, c And &HFF)
                    I2C.WritePIC(91, (c >> 8) And &HFF)
                Case Else
                    Throw New Exception(NOT_SUPP_STR)
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Bit 0 of status register 122. ChargerState reads bits 2 and 3 of the same register.
    ''' </summary>
    Public Shared ReadOnly Property ACPower() As Boolean
        Get
            Return (I2C.ReadPIC(122) And 1) = 1
        End Get
    End Property

    Public Shared ReadOnly Property BattIsEmpty() As Boolean
        Get
            ' True when bit 1 of register 122 is clear.
            Return (I2C.ReadPIC(122) And 2) = 0
        End Get
    End Property

    Public Shared Sub DontShutDown()
        Select Case PICVersion
            Case 7, 11, 8, 12, 64, 80, 96
                ' Writes the value 1 to register 86. This is accepted for the same versions that
                ' support ShutDownVoltage.
                I2C.WritePIC(86, 1)
            Case Else
                Throw New Exception(NOT_SUPP_STR)
        End Select
    End Sub

    ' In mAh
    Public Shared Property BatteryCapacity() As Integer
        Get
            Dim a, b, c As Integer
            Select Case PICVersion
                Case 8, 12, 64, 80, 96
                    a = I2C.ReadPIC(74)
                    b = I2C.ReadPIC(75)
                    ' Low byte in 74, high byte in 75. A raw value of 0 is raised to 1, so
                    ' ChargePercent never divides by zero. The setter writes 76 and 77 instead.
                    c = a + (b * 256)
                    If c <= 0 Then
                        c = 1
                    End If
                    Return c
                Case Else
                    Throw New Exception(NOT_SUPP_STR)
            End Select
        End Get

        Set(ByVal Value As Integer)
            Select Case PICVersion
                Case 8, 12, 64, 80, 96
                    I2C.WritePIC(76, Value And &HFF)
                    I2C.WritePIC(77, (Value >> 8) And &HFF)
                Case Else
                    Throw New Exception(NOT_SUPP_STR)
            End Select
        End Set
    End Property

    Public Shared ReadOnly Property BatteryCharge() As Integer
        Get
            Dim a, b, c As Integer
            Select Case PICVersion
                Case 8, 12, 64, 80, 96
                    a = I2C.ReadPIC(70)
                    b = I2C.ReadPIC(71)
                    ' Read as a signed 16-bit value. For example, low &H10 and high &HFF give
                    ' 65296, which becomes -240.
                    c = a + (b * 256)
                    If c >= &H8000 Then
                        c -= &H10000
                    End If
                    Return c
                Case Else
                    Throw New Exception(NOT_SUPP_STR)
            End Select
        End Get
    End Property

    Public Shared Function ChargePercent() As Integer
        ' Works in tenths of a percent and then rounds. For example, 1234 of 2000 gives 617, and
        ' (617 + 5)\10 = 62. A negative charge truncates toward zero: -617 gives -61. Both
        ' properties throw on firmware versions before 8.
        Dim i As Integer = (1000 * BatteryCharge) \ BatteryCapacity
        Return (i + 5) \ 10
    End Function

    Public Shared ReadOnly Property PassThroughCharge() As Integer
        ' 0.5 mAh units
        Get
            ' Returns twice the raw byte, so the range is 0 to 510. This applies on every firmware
            ' version.
            Dim w As Integer = I2C.ReadPIC(72)
            Return (2 * w)
        End Get
    End Property

    Public Shared ReadOnly Property AverageCurrent() As Integer
        ' In mA, negative while discharging
        Get
            Dim a, b, c As Integer
            Select Case PICVersion
                Case 8, 12, 64, 80, 96
                    a = I2C.ReadPIC(146)
                    b = I2C.ReadPIC(147)
                    c = a + (b * 256)
                    ' The raw value &H7FFF is reported as 0 before the signed 16-bit conversion.
                    ' Other values at or above &H8000 become negative.
                    If c = &H7FFF Then
                        c = 0
                    End If
                    If c >= &H8000 Then
                        c -= &H10000
                    End If
                    Return c
                Case Else
                    Throw New Exception(NOT_SUPP_STR)
            End Select
        End Get
    End Property

    Public Shared ReadOnly Property Current() As Integer
        Get
            Return AverageCurrent
        End Get
    End Property

    Public Enum ChargerStates
        Fault = 0
        Done = 1
        Charge = 2
        Shutdown = 3
    End Enum

    Public Shared ReadOnly Property ChargerState() As ChargerStates
        Get
            ' On the three listed device types, bit 3 of register 122 is checked after bit 2, so
            ' Done wins when both are set. With neither bit set the result is Fault. Other devices
            ' take bits 7 and 6 of the byte at ph, which gives 0 to 3 in ChargerStates order.
            Select Case DeviceType
                Case ProntoDeviceTypes.PRONTO_QS, ProntoDeviceTypes.PRONTO_40, ProntoDeviceTypes.PRONTO_18NT
                    Dim s As ChargerStates = ChargerStates.Fault
                    If (I2C.ReadPIC(122) And &H4) = &H4 Then
                        s = ChargerStates.Charge
                    End If
                    If (I2C.ReadPIC(122) And &H8) = &H8 Then
                        s = ChargerStates.Done
                    End If
                    Return s
                Case Else
                    ' This is an ATMEL version only, PMC access M6000 memory area
                    Return (PortReadByte(ph) >> 6) And 3
            End Select
        End Get
    End Property

    Public Shared ReadOnly Property ChargeDone() As Boolean
        Get
            ' Register 149 holds flag bits. Bit 0 is this flag, bits 1 to 3 back the three
            ' calibration properties below, and BQ_StartCalibration writes to register 148.
            Return (I2C.ReadPIC(149) And 1) = 1
        End Get
    End Property

    Public Shared ReadOnly Property ADC_IsCalibrated() As Boolean
        ' Currently available only for the BQ
        Get
            Return (I2C.ReadPIC(149) And &H2) = &H2
        End Get
    End Property

    Public Shared ReadOnly Property BQ_IsCalibrated() As Boolean
        ' Currently available only for the BQ
        Get
            Return (I2C.ReadPIC(149) And &H4) = &H4
        End Get
    End Property

    Public Shared ReadOnly Property BQ_OffsetCalibrationIsRunning() As Boolean
        ' Currently available only for the BQ
        Get
            Return (I2C.ReadPIC(149) And &H8) = &H8
        End Get
    End Property

    Public Shared Sub BQ_StartCalibration()
        ' Writes 1 to register 148 to start calibration. BQ_OffsetCalibrationIsRunning (bit 3 of
        ' register 149) can then be polled for progress.
        I2C.WritePIC(148, 1)
    End Sub
#End Region
End Class
