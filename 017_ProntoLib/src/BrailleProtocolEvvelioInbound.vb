' Emulates a braille display's escape-framed serial protocol. Host bytes are parsed one at a time
' by a small state machine, and device events and identification replies go back as packets
' through the base class's PacketAvailable. Every outgoing packet starts with 0x1B and a command
' byte, and FormatPayload doubles any 0x1B in the bytes after that header. The constructor builds
' the identification packets from Utilities.DeviceType and the stored serial bytes, so they are
' ready before Start or the parser sends them. Incoming dot data is unescaped by CheckEsc and
' collected into Dots until the display's cell count is reached.
Imports System.Text

Public Class BrailleProtocolEvvelioInbound
    Inherits BrailleProtocolInbound

    Private DeviceId As String = "Evvelio Pronto     "
    ''' <summary>
    ''' The third byte holds the cell count and is rewritten in the constructor; QS and unrecognised
    ''' models report 0.
    ''' </summary>
    Private CellCountIB() As Byte = {&H1B, 1, 18}
    Private VersionIB() As Byte = {&H1B, 5, 4}
    ''' <summary>
    ''' Upper bound 17 gives 18 bytes: the escape, command 0x84, then 16 ID characters.
    ''' </summary>
    Private DeviceIdIB(17) As Byte
    ''' <summary>
    ''' Ten bytes: the escape, command 0x8A, then eight serial bytes.
    ''' </summary>
    Private SerialNumberIB(9) As Byte
    Private KeysIB() As Byte = {&H1B, &H24, 0}
    Private SensorIB() As Byte = {&H1B, &H27, 0}
    Private BrailleKeysIB() As Byte = {&H1B, &H33, 0, 0}
    Private JoystickIB() As Byte = {&H1B, &H34, 0}
    Private FKeysIB() As Byte = {&H1B, &H28, 0}

    Private State As INPUT_STATES = INPUT_STATES.IDLE

    Public Sub New(ByVal BrailleDevice As Braille)
        MyBase.New(BrailleDevice)

        Dim ASCIIEnc As New ASCIIEncoding
        DeviceIdIB(0) = &H1B
        DeviceIdIB(1) = &H84
        Select Case Utilities.DeviceType
            Case Utilities.ProntoDeviceTypes.PRONTO_18, Utilities.ProntoDeviceTypes.PRONTO_18NT
                CellCountIB(2) = 18
                DeviceId = "Evvelio Pronto     "
            Case Utilities.ProntoDeviceTypes.PRONTO_40
                CellCountIB(2) = 40
                DeviceId = "Evvelio Pronto 40  "
            Case Utilities.ProntoDeviceTypes.PRONTO_QS
                CellCountIB(2) = 0
                DeviceId = "Evvelio Pronto QS  "
            Case Else
                CellCountIB(2) = 0
                DeviceId = "Evvelio Pronto     "
        End Select
        ' Only the first 16 encoded characters are copied, so the trailing characters of each
        ' 19-character ID string are dropped.
        Array.Copy(ASCIIEnc.GetBytes(DeviceId), 0, DeviceIdIB, 2, 16)

        SerialNumberIB(0) = &H1B
        SerialNumberIB(1) = &H8A
        Array.Copy(I2C.ReadEEP(0, 8), 0, SerialNumberIB, 2, 8)
    End Sub

    Private Function FormatPayload(ByVal Packet() As Byte) As Byte()
        Dim i, j As Integer
        Dim DataOut() As Byte
        ' Sized for the worst case where every byte is doubled, then trimmed to the used length;
        ' for example {0x1B, 0x24, 0x1B} becomes {0x1B, 0x24, 0x1B, 0x1B}.
        ReDim DataOut(2 * (Packet.Length) + 1 - 1)

        ' The header escape and command byte are copied once, without doubling.
        DataOut(0) = Packet(0)
        DataOut(1) = Packet(1)
        j = 2
        For i = 2 To Packet.Length - 1
            DataOut(j) = Packet(i)
            j += 1
            If Packet(i) = &H1B Then
                DataOut(j) = Packet(i)
                j += 1
            End If
        Next
        ReDim Preserve DataOut(j - 1)

        Return DataOut
    End Function
    Public Overrides Sub Start()
        PacketAvailable(FormatPayload(DeviceIdIB), False)
        PacketAvailable(FormatPayload(CellCountIB), False)
        PacketAvailable(FormatPayload(SerialNumberIB), False)
    End Sub

    Public Overrides Sub OnBrailleKeys(ByVal Keys As Integer)
        ' The top two bits of a 10-bit key mask go in byte 2 and the low eight in byte 3, so Keys
        ' = &H2A5 gives 0x02, 0xA5.
        BrailleKeysIB(2) = (Keys >> 8) And &H3
        BrailleKeysIB(3) = Keys And &HFF
        PacketAvailable(FormatPayload(BrailleKeysIB))
    End Sub
    Public Overrides Sub OnDisplayKeys(ByVal Keys As Integer)
        KeysIB(2) = Keys And &HFF
        PacketAvailable(FormatPayload(KeysIB))
    End Sub
    Public Overrides Sub OnJoystick(ByVal Direction As Integer)
        JoystickIB(2) = Direction And &HFF
        PacketAvailable(FormatPayload(JoystickIB))
    End Sub
    Public Overrides Sub OnKey(ByVal Keys As Integer)
        FKeysIB(2) = Keys And &HFF
        PacketAvailable(FormatPayload(FKeysIB))
    End Sub
    Public Overrides Sub OnSensor(ByVal Sensor As Short)
        SensorIB(2) = CByte(Sensor And &HFF)
        PacketAvailable(FormatPayload(SensorIB))
    End Sub

    Private Sub ResetSTM()
        State = INPUT_STATES.IDLE
    End Sub
    Private Function CheckEsc(ByVal b As Byte) As Boolean
        Static Esc As Boolean = False

        Dim ShouldProcessValue As Boolean = False

        ' A doubled 0x1B yields one data byte; 0x1B followed by any other byte aborts the dots
        ' transfer and that byte is dropped.
        If Esc Then
            If b = &H1B Then
                ' Read byte = 0x1B; must be reported normally
                ShouldProcessValue = True
            Else
                ' Protocol error
                ResetSTM()
            End If
            Esc = False
        Else
            If b = &H1B Then
                ' We have 0x1B
                Esc = True
            Else
                ShouldProcessValue = True
                Esc = False
            End If
        End If

        CheckEsc = ShouldProcessValue
    End Function

    Private Sub InputSM(ByVal b As Byte)
        ' Static per instance; counts the dot bytes received since the last command 1.
        Static Ndx As Integer

        Select Case State
            Case INPUT_STATES.IDLE
                ' Bytes outside a command are ignored until an escape starts one.
                If b = &H1B Then State = INPUT_STATES.EXPECT_CMD_ID
            Case INPUT_STATES.EXPECT_CMD_ID
                Select Case b
                    Case 1
                        State = INPUT_STATES.EXPECT_DOTS
                        Ndx = 0
                    Case 5
                        PacketAvailable(FormatPayload(VersionIB), False)
                        State = INPUT_STATES.IDLE
                    Case &H84
                        PacketAvailable(FormatPayload(DeviceIdIB), False)
                        State = INPUT_STATES.IDLE
                    Case &H8A
                        PacketAvailable(FormatPayload(SerialNumberIB), False)
                        State = INPUT_STATES.IDLE
                    Case &H15   ' Protocol on/off
                        State = INPUT_STATES.EXPECT_PROT_ON_OFF
                    Case Else   ' We don't recognise this command
                        State = INPUT_STATES.IDLE
                End Select
            Case INPUT_STATES.EXPECT_PROT_ON_OFF
                ' Any nonzero argument triggers the same identification burst that Start sends.
                If b Then
                    PacketAvailable(FormatPayload(DeviceIdIB), False)
                    PacketAvailable(FormatPayload(CellCountIB), False)
                    PacketAvailable(FormatPayload(SerialNumberIB), False)
                End If
                State = INPUT_STATES.IDLE
            Case INPUT_STATES.EXPECT_DOTS
                ' Escape bytes are consumed here, so only data bytes reach Dots; the transfer ends
                ' after exactly Device.CellCount data bytes.
                If CheckEsc(b) Then
                    Dots(Ndx) = b
                    Ndx += 1
                    If Ndx = Device.CellCount Then
                        UpdateDots()
                        State = INPUT_STATES.IDLE
                    End If
                End If
        End Select
    End Sub
    Private Enum INPUT_STATES
        IDLE
        EXPECT_CMD_ID
        EXPECT_DOTS
        EXPECT_PROT_ON_OFF
    End Enum
    Public Overrides Sub AddInputStream(ByVal Data() As Byte)
        For Each b As Byte In Data
            InputSM(b)
        Next b
    End Sub
End Class
