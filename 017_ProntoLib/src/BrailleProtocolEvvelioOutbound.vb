Imports System.Text

''' <summary>
''' The host side of the Evvelio braille display protocol, for displays on a serial or Bluetooth
''' link; the mirror of BrailleProtocolEvvelioInbound. Packets are 1B, a command byte and data in
''' which a 1B is sent twice.
''' </summary>
Public Class BrailleProtocolEvvelioOutbound
    Inherits BrailleProtocolOutbound

    Private Model As String
    Private Cmd As Integer = -1
    Private Esc As Boolean
    Private Data As New List(Of Byte)

    Public Sub New(ByVal Model As String)
        Me.Model = Model
    End Sub

    ''' <summary>
    ''' Data bytes that follow each command the display sends.
    ''' </summary>
    Private Shared Function DataLength(ByVal Command As Integer) As Integer
        Select Case Command
            Case &H84 : Return 16   ' device ID
            Case &H8A : Return 8    ' serial number
            Case 1, 5, &H24, &H34, &H27, &H28 : Return 1  ' cell count, version, keys, joystick, sensor, F keys
            Case &H33 : Return 2    ' braille keys, high byte first
            Case Else : Return 0
        End Select
    End Function

    Private Shared Function Escape(ByVal Command As Byte, ByVal Payload() As Byte) As Byte()
        Dim p As New List(Of Byte)(New Byte() {&H1B, Command})
        For Each b As Byte In Payload
            p.Add(b)
            If b = &H1B Then p.Add(b)
        Next
        Return p.ToArray
    End Function

    ''' <summary>
    ''' Switches the display's protocol on; it answers with its ID, cell count and serial number.
    ''' </summary>
    Public Overrides Sub Initialize()
        trconn = False
        CriticalPacketAvailable(Escape(&H15, New Byte() {1}))
    End Sub

    Public Overrides Sub SetDots(ByVal Dots() As Byte)
        PacketAvailable(Escape(1, Dots))
    End Sub

    Public Overrides Sub AddInputStream(ByVal Data() As Byte)
        For Each b As Byte In Data
            InputSM(b)
        Next
    End Sub

    Private Sub InputSM(ByVal b As Byte)
        If Esc Then
            Esc = False
            ' A 1B that is not doubled starts a new packet, also in the middle of one.
            If b <> &H1B OrElse Cmd = -1 Then
                Cmd = If(DataLength(b) > 0, b, -1)
                Me.Data.Clear()
                Exit Sub
            End If
        ElseIf b = &H1B Then
            Esc = True
            Exit Sub
        End If
        If Cmd = -1 Then Exit Sub
        Me.Data.Add(b)
        If Me.Data.Count = DataLength(Cmd) Then
            Dim d() As Byte = Me.Data.ToArray
            Dim c As Integer = Cmd
            Cmd = -1
            Me.Data.Clear()
            Select Case c
                Case &H84
                    DeviceID(Encoding.ASCII.GetString(d))
                Case 1
                    CellCount(d(0))
                    TransportConnected()
                Case &H33
                    BrailleKeys((CInt(d(0)) << 8) Or d(1))
                Case &H24
                    DiplayKeys(d(0))
                Case &H34
                    Joystick(d(0))
                Case &H27
                    Sensor(d(0))
                Case &H28
                    Key(d(0))
            End Select
        End If
    End Sub
End Class
