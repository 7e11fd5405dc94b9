' Exercises ProntoLib's BluetoothEx module: discovery, pairing and virtual serial ports; an RFCOMM
' channel run over a loopback TCP socket; a Bluetooth end point's socket-address round trip;
' deleting PAN associations in the registry; and HID connect and disconnect events. The tests hook
' BluetoothEx's shared events and create objects inside Ui.Run. They then poll locals captured by
' the handlers with Ui.WaitFor. Private members are reached by reflection where the test has to
' stand in for the link or watch internal state.
Imports System.Linq
Imports ProntoLib

Public Class BluetoothTests
    <Fact>
    Public Sub DiscoveryFindsThePeersThatPairAndTakeAPort()
        ' found starts at -1 so the wait can tell "no report yet" from a report of zero devices.
        Dim found As Integer = -1, paired As Boolean
        Ui.Run(Sub()
                   AddHandler BluetoothEx.OnDiscoverDevicesEnd, Sub(n) found = n
                   AddHandler BluetoothEx.OnPairingResult, Sub(d, ok) paired = ok
                   BluetoothEx.DiscoverDevices()
               End Sub)
        Assert.True(Ui.WaitFor(Function() found >= 0))
        Assert.Equal(3, found)
        Dim phone As BluetoothEx.BluetoothDevice = Nothing
        Assert.True(Ui.WaitFor(Function()
                                   phone = BluetoothEx.Devices.Values.FirstOrDefault(Function(d) d.Name = "Phone")
                                   Return phone IsNot Nothing
                               End Function))
        Assert.Equal("00803789a1b2", phone.Address.ToString)
        ' Pairing uses PIN 1234; the outcome arrives as OnPairingResult's second argument.
        Ui.Run(Sub() phone.Pair("1234"))
        Assert.True(Ui.WaitFor(Function() paired))
        ' A port made at index 8 with prefix COM must appear in IsPort and vanish after
        ' DestroyPort with the same index and prefix.
        Assert.True(BluetoothEx.CreatePort(8, BluetoothEx.ServiceTypes.Serial, phone, True, "COM"))
        Assert.True(BluetoothEx.IsPort(8))
        Assert.True(BluetoothEx.DestroyPort(8, "COM"))
        Assert.False(BluetoothEx.IsPort(8))
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub RfcommChannelReportsTheLinkLostWhenThePeerClosesOrDrops(ByVal drops As Boolean)
        Dim chan As BluetoothEx.RfcommChannel = Nothing
        Dim connected, lost As Boolean, data As Integer
        Ui.Run(Sub()
                   chan = New BluetoothEx.RfcommChannel(New BluetoothEx.BluetoothDevice(New BluetoothEx.BT_ADDR("00803789a1b2")), BluetoothEx.ServiceTypes.SerialPort)
                   AddHandler chan.OnDeviceConnected, Sub() connected = True
                   AddHandler chan.OnConnectionLost, Sub() lost = True
                   AddHandler chan.OnData, Sub(d) data += d.Length
               End Sub)
        ' The stand-in has no RFCOMM sockets: a loopback TCP socket is the channel's link, connected as Open does.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim sock As New Net.Sockets.Socket(Net.Sockets.AddressFamily.InterNetwork, Net.Sockets.SocketType.Stream, Net.Sockets.ProtocolType.Tcp)
            ' The channel's private sock field is set and the callback is bound by name to its
            ' private SocketConnected method; CreateDelegate fails if that method does not fit
            ' AsyncCallback.
            GetType(BluetoothEx.RfcommChannel).GetField("sock", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(chan, sock)
            sock.BeginConnect(listener.LocalEndpoint, DirectCast([Delegate].CreateDelegate(GetType(AsyncCallback), chan, "SocketConnected"), AsyncCallback), Nothing)
            Using peer As Net.Sockets.Socket = listener.AcceptSocket()
                Assert.True(Ui.WaitFor(Function() connected))
                ' the first keep-alive byte, then the device ends the link, or the link drops (a reset, so
                ' ending the receive throws)
                Dim ping(0) As Byte
                Assert.Equal(1, peer.Receive(ping))
                ' A zero linger time makes Close reset the connection, while Shutdown(Send) ends
                ' it in order so the channel's receive sees end of stream; both must raise
                ' OnConnectionLost.
                If drops Then
                    peer.LingerState = New Net.Sockets.LingerOption(True, 0)
                    peer.Close()
                Else
                    peer.Shutdown(Net.Sockets.SocketShutdown.Send)
                End If
                Assert.True(Ui.WaitFor(Function() lost))
            End Using
            ' Neither the end nor the reset may come out of OnData as received bytes.
            Assert.Equal(0, data)
        Finally
            Ui.Run(Sub()
                       chan.Close()
                       chan.Dispose()
                   End Sub)
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EndPointKeepsItsChannelInItsSocketAddress()
        Dim ep As New BluetoothEx.BluetoothEndPoint(New BluetoothEx.BT_ADDR("00803789a1b2").ToBytes(), New Guid("00001101-0000-1000-8000-00805f9b34fb"), 11)
        ' Serialize then Create must carry channel 11 through the SocketAddress; the GUID is the
        ' Serial Port Profile service UUID.
        Dim back As BluetoothEx.BluetoothEndPoint = DirectCast(ep.Create(ep.Serialize()), BluetoothEx.BluetoothEndPoint)
        Assert.Equal(11, back.Port)
    End Sub

    <Fact>
    Public Sub PanAssociationsAreDeleted()
        Const Key As String = "Comm\BTPAN1\Associations"
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Key & "\00803789a1b2").Close()
        Try
            Ui.Run(Sub() BluetoothEx.PANDeleteAssociations())
            ' The call must remove the whole Associations key, not only the device's subkey.
            Assert.Null(Microsoft.Win32.Registry.LocalMachine.OpenSubKey(Key))
        Finally
            ' the device's key, which the start makes, without associations
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(Key, False)
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Key).Close()
        End Try
    End Sub
End Class

Public Class BluetoothHidTests
    ''' <summary>Whether HIDConnect's work on the pool thread has ended: it reports CONNECTED a moment before,
    ''' and a disconnect in between is refused (the link stays up).</summary>
    Friend Shared Function HidConnectEnded() As Boolean
        ' Reads BluetoothEx's private shared field hid_connecting; ended means that flag is False.
        Return Not CBool(GetType(BluetoothEx).GetField("hid_connecting", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing))
    End Function

    <Fact>
    Public Sub HidConnectReportsConnectedThenDisconnected()
        Dim states As New List(Of BluetoothEx.HID_STATE)
        Dim kb As BluetoothEx.BluetoothDevice = Nothing
        Ui.Run(Sub()
                   kb = New BluetoothEx.BluetoothDevice(New BluetoothEx.BT_ADDR("001b1c2d3e4f"))
                   AddHandler BluetoothEx.OnHIDStatusChanged, Sub(s, r) states.Add(s)
                   BluetoothEx.HIDConnect(kb, True, True)
               End Sub)
        ' Waiting for both the first state and the end of the connect work keeps the disconnect
        ' from being refused.
        Assert.True(Ui.WaitFor(Function() states.Count > 0 AndAlso HidConnectEnded()))
        Ui.Run(Sub() BluetoothEx.HIDDisconnect(kb, True))
        Assert.True(Ui.WaitFor(Function() states.Count > 1))
        ' Exactly two states, in this order: no repeated CONNECTED and nothing in between.
        Assert.Equal(New BluetoothEx.HID_STATE() {BluetoothEx.HID_STATE.CONNECTED, BluetoothEx.HID_STATE.DISCONNECTED}, states.ToArray)
    End Sub
End Class
