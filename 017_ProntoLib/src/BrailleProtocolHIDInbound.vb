' Emulates the same display over HID reports. Outgoing packets begin with a report or parameter
' byte and are never escaped, and incoming output reports either set dots or request device
' parameters. The constructor fills in the cell count, a 16-character ID and eight serial bytes
' according to Utilities.DeviceType. Start and parameter requests then send these prepared arrays
' through PacketAvailable.
Imports System.Text

Public Class BrailleProtocolHIDInbound
    Inherits BrailleProtocolInbound

    Public Enum ReportIDs As Byte
        RID_SET_DOTS = 1        'Output only
        RID_REQ_DEV_PARAM = 2   'Output only
        RID_SET_DEV_PARAM = 3   'Feature, returned by OS
    End Enum
    Public Enum DevParams As Byte
        IR_ALL = 0
        IR_CELL_COUNT = 1
        IR_SERIAL_NUMBER = &H8A
        IR_DEVICE_ID = &H84
        IR_FIRMWARE_VERSION = 5
    End Enum

    ''' <summary>
    ''' Byte 1 is replaced in the constructor, so 40 is only the initial value.
    ''' </summary>
    Private CellCountIB() As Byte = {DevParams.IR_CELL_COUNT, 40}
    Private FirmwareVersionIB() As Byte = {DevParams.IR_FIRMWARE_VERSION, &H4}
    ''' <summary>
    ''' A parameter byte followed by 16 ASCII spaces, which the constructor overwrites with the
    ''' model ID.
    ''' </summary>
    Private DeviceIdIB() As Byte = {DevParams.IR_DEVICE_ID, &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20, _
        &H20, &H20, &H20, &H20, &H20, &H20, &H20, &H20}
    Private SerialNumberIB() As Byte = {DevParams.IR_SERIAL_NUMBER, 0, 0, 0, 0, 0, 0, 0, 0}
    Private KeysIB() As Byte = {&H24, 0}
    Private SensorIB() As Byte = {&H27, 0}
    Private FKeysIB() As Byte = {&H28, 0}
    Private BrailleKeysIB() As Byte = {&H33, 0, 0}
    Private JoystickIB() As Byte = {&H34, 0}

    Public Sub New(ByVal BrailleDevice As Braille)
        MyBase.New(BrailleDevice)

        Dim ASCIIEnc As New ASCIIEncoding
        Select Case Utilities.DeviceType
            Case Utilities.ProntoDeviceTypes.PRONTO_18
                CellCountIB(1) = 18
                Array.Copy(ASCIIEnc.GetBytes("Evvelio Pronto!18  "), 0, DeviceIdIB, 1, 16)
            Case Utilities.ProntoDeviceTypes.PRONTO_18NT
                CellCountIB(1) = 18
                Array.Copy(ASCIIEnc.GetBytes("Evvelio Pronto!18V3"), 0, DeviceIdIB, 1, 16)
            Case Utilities.ProntoDeviceTypes.PRONTO_40
                CellCountIB(1) = 40
                Array.Copy(ASCIIEnc.GetBytes("Evvelio Pronto! 40 "), 0, DeviceIdIB, 1, 16)
            Case Utilities.ProntoDeviceTypes.PRONTO_QS
                ' QS and unrecognised models report the cell count the Braille object was built
                ' with, narrowed to a byte.
                CellCountIB(1) = Device.CellCount
                Array.Copy(ASCIIEnc.GetBytes("Evvelio Pronto! QS "), 0, DeviceIdIB, 1, 16)
            Case Else
                CellCountIB(1) = Device.CellCount
                Array.Copy(ASCIIEnc.GetBytes("Evvelio Pronto!    "), 0, DeviceIdIB, 1, 16)
        End Select

        Array.Copy(I2C.ReadEEP(0, 8), 0, SerialNumberIB, 1, 8)
    End Sub

    Public Overrides Sub Start()
        PacketAvailable(DeviceIdIB, False)
        PacketAvailable(CellCountIB, False)
        PacketAvailable(SerialNumberIB, False)
    End Sub

    Public Overrides Sub OnBrailleKeys(ByVal Keys As Integer)
        ' Same key split as the escaped protocol: Keys = &H2A5 gives 0x02, 0xA5.
        BrailleKeysIB(1) = (Keys >> 8) And &H3
        BrailleKeysIB(2) = Keys And &HFF
        PacketAvailable(BrailleKeysIB)
    End Sub
    Public Overrides Sub OnDisplayKeys(ByVal Keys As Integer)
        KeysIB(1) = Keys And &HFF
        PacketAvailable(KeysIB)
    End Sub
    Public Overrides Sub OnJoystick(ByVal Direction As Integer)
        JoystickIB(1) = Direction And &HFF
        PacketAvailable(JoystickIB)
    End Sub
    Public Overrides Sub OnKey(ByVal Keys As Integer)
        FKeysIB(1) = Keys And &HFF
        PacketAvailable(FKeysIB)
    End Sub
    Public Overrides Sub OnSensor(ByVal Sensor As Short)
        SensorIB(1) = CByte(Sensor And &HFF)
        PacketAvailable(SensorIB)
    End Sub

    Public Overrides Sub AddInputStream(ByVal Data() As Byte)
        ' An empty report carries no report ID and is dropped.
        If Data.Length() < 1 Then Exit Sub

        Select Case Data(0)
            Case ReportIDs.RID_SET_DOTS
                ' Copies at most Dots.Length bytes after the report ID, so a short report leaves
                ' the remaining cells at their previous values; with 40 cells Dots holds 41 bytes,
                ' and a 41-byte report fills 40.
                Array.Copy(Data, 1, Dots, 0, Math.Min(Data.Length() - 1, Dots.Length))
                UpdateDots()
            Case ReportIDs.RID_REQ_DEV_PARAM
                ' A request without a parameter byte is ignored.
                If Data.Length() < 2 Then Exit Sub
                Select Case Data(1)
                    Case DevParams.IR_CELL_COUNT
                        PacketAvailable(CellCountIB, False)
                    Case DevParams.IR_DEVICE_ID
                        PacketAvailable(DeviceIdIB, False)
                    Case DevParams.IR_FIRMWARE_VERSION
                        PacketAvailable(FirmwareVersionIB, False)
                    Case DevParams.IR_SERIAL_NUMBER
                        PacketAvailable(SerialNumberIB, False)
                    ' IR_ALL and any unrecognised parameter send all four parameter packets.
                    Case Else
                        PacketAvailable(DeviceIdIB, False)
                        PacketAvailable(SerialNumberIB, False)
                        PacketAvailable(CellCountIB, False)
                        PacketAvailable(FirmwareVersionIB, False)
                End Select
        End Select
    End Sub
End Class
