''' <summary>
''' Base for the inbound translators: a subclass turns host bytes into dot arrays and device events
''' into reply packets, and both leave through the OnDotsAvailable and OnPacketAvailable events.
''' </summary>
Public MustInherit Class BrailleProtocolInbound
    Public Const REVISION As Byte = 4

    Event OnDotsAvailable(ByVal Dots() As Byte)
    Event OnPacketAvailable(ByVal Packet() As Byte)
    Protected Dots() As Byte, ZeroDots() As Byte
    Public Device As Braille

    Public Sub New(ByVal BrailleObject As Braille)
        ' Set BrailleDevice
        Device = BrailleObject

        ' Initialize dots
        ReDim Dots(Device.CellCount)
        ' Both arrays hold CellCount + 1 bytes; ZeroDots is never written, so ClearDots always
        ' raises all-zero cells.
        ReDim ZeroDots(Device.CellCount)
    End Sub
    Public MustOverride Sub AddInputStream(ByVal Data() As Byte)

    Public Overridable Sub Start()
        ' Do nothing for most translators
    End Sub

    Public Sub UpdateDots()
        ' Raises the shared Dots buffer itself, so a handler that keeps the array will see later
        ' input overwrite it.
        RaiseEvent OnDotsAvailable(Dots)
    End Sub
    Public Sub ClearDots()
        RaiseEvent OnDotsAvailable(ZeroDots)
    End Sub

    Protected Sub PacketAvailable(ByVal Packet() As Byte, Optional ByVal RealInput As Boolean = True)
        RaiseEvent OnPacketAvailable(Packet)
    End Sub

    Public Overridable Sub OnBrailleKeys(ByVal Keys As Integer)
    End Sub
    Public Overridable Sub OnDisplayKeys(ByVal Keys As Integer)
    End Sub
    Public Overridable Sub OnJoystick(ByVal Direction As Integer)
    End Sub
    Public Overridable Sub OnKey(ByVal Keys As Integer)
    End Sub
    Public Overridable Sub OnSensor(ByVal Sensor As Short)
    End Sub
End Class
