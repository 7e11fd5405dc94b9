''' <summary>
''' Base for outbound translators that decode device input into timestamped key, sensor and joystick
''' events and emit packets for the transport. Subclasses call the protected helpers, which raise
''' the matching events. BrailleKeys and Key drop repeated values, while the other input helpers
''' fire on every call.
''' </summary>
Public MustInherit Class BrailleProtocolOutbound
    Event OnPacketAvailable(ByVal Data() As Byte)
    Event OnCriticalPacketAvailable(ByVal Data() As Byte)
    Event OnTransportConnected()

    Event OnBrailleKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Event OnDisplayKeys(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Event OnSensor(ByVal Sensor As Short, ByVal TimeStamp As Long)
    Event OnJoystick(ByVal Value As Short, ByVal TimeStamp As Long)
    Event OnKey(ByVal Keys As Integer, ByVal TimeStamp As Long)
    Event OnCellCount(ByVal Value As Short)
    Event OnDeviceID(ByVal ID As String)

    Protected trconn As Boolean = False

    Protected Sub PacketAvailable(ByVal Data() As Byte)
        RaiseEvent OnPacketAvailable(Data)
    End Sub
    Protected Sub CriticalPacketAvailable(ByVal Data() As Byte)
        RaiseEvent OnCriticalPacketAvailable(Data)
    End Sub
    Protected Sub TransportConnected()
        ' trconn makes OnTransportConnected fire only once; nothing here clears it, so later
        ' connections raise no event.
        If Not trconn Then
            RaiseEvent OnTransportConnected()
            trconn = True
        End If
    End Sub

    Protected Sub BrailleKeys(ByVal Keys As Integer)
        ' Static per instance and starting at 0, so a first call with Keys = 0 raises nothing;
        ' only changes are reported.
        Static OldKeys As Integer = 0
        If Keys = OldKeys Then Exit Sub
        ' The timestamp is the platform's millisecond tick count from GetTickCount.
        RaiseEvent OnBrailleKeys(Keys, GetTickCount())
        OldKeys = Keys
    End Sub
    Protected Sub Key(ByVal Keys As Integer)
        Static OldKeys As Integer = 0
        If Keys = OldKeys Then Exit Sub
        RaiseEvent OnKey(Keys, GetTickCount())
        OldKeys = Keys
    End Sub
    Protected Sub DiplayKeys(ByVal Keys As Integer)
        ' No change filter here: every call raises the event.
        RaiseEvent OnDisplayKeys(Keys, GetTickCount())
    End Sub
    Protected Sub Sensor(ByVal Sensor As Short)
        RaiseEvent OnSensor(Sensor, GetTickCount())
    End Sub
    Protected Sub Joystick(ByVal Value As Short)
        RaiseEvent OnJoystick(Value, GetTickCount())
    End Sub
    Protected Sub CellCount(ByVal Value As Short)
        RaiseEvent OnCellCount(Value)
    End Sub
    Protected Sub DeviceID(ByVal ID As String)
        RaiseEvent OnDeviceID(ID)
    End Sub

    Public Overridable Sub Initialize()
    End Sub
    Public Overridable Sub SetDots(ByVal Dots() As Byte)
    End Sub
    Public Overridable Sub AddInputStream(ByVal Data() As Byte)
    End Sub

    ''' <summary>
    ''' Declared as UInteger, so tick counts past 2^31 ms stay positive when widened to
    ''' Long.
    ''' </summary>
    Private Declare Function GetTickCount Lib "coredll" () As UInteger
End Class
