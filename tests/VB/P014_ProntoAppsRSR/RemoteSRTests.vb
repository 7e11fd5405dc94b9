Imports System.Linq
Imports ProntoAppsRSR
Imports ProntoLib

''' <summary>The remote screen reader, opened from the shell's item, against the PC stand-in.</summary>
Public Class RemoteSRTests
    Implements IClassFixture(Of RsrPeer)

    Private ReadOnly Peer As RsrPeer

    Public Sub New(ByVal peer As RsrPeer)
        Me.Peer = peer
    End Sub

    <Fact>
    Public Sub KeepsTheGeneralSettings()
        Ui.Open("Remote Screen Reader")
        Ui.Run(Sub()
                   Click(RsrForm(), "MIGeneralSettings")
                   Dim dlg As Object = Member(RsrForm(), "formSettings")
                   DirectCast(Member(dlg, "lstControlType"), ListBox).SelectedIndex = 1
                   Click(dlg, "btnOK")
               End Sub)
        ' A fresh clsRSROptions is built after OK, so the value checked is the one the dialog
        ' saved, not the dialog's own state.
        Assert.Equal(1, New clsRSROptions().GeneralOptions.ControlType)
        Ui.Run(Sub()
                   Click(RsrForm(), "MIGeneralSettings")
                   Dim dlg As Object = Member(RsrForm(), "formSettings")
                   Assert.Equal("Speech", DirectCast(Member(dlg, "lstControlType"), ListBox).Text)
                   ' Reopening shows saved index 1 as "Speech"; the test then saves index 2, so
                   ' the stored control type no longer matches what it set above.
                   DirectCast(Member(dlg, "lstControlType"), ListBox).SelectedIndex = 2
                   Click(dlg, "btnOK")
               End Sub)
    End Sub

    <Fact>
    Public Sub KeepsTheConnectionSettingsAndRefusesAnInvalidAddress()
        Ui.Open("Remote Screen Reader")
        ' The host cannot be resolved, but OK saves it anyway; the refusal only comes on connect.
        Ui.Run(Sub() SetTcpIp("no such host", "10801", "secret"))
        Dim options As New clsRSROptions
        ' ConnectionType is stored as a number, so it is cast to the enum before comparing.
        Assert.Equal(eConnectionType.TCPIP, CType(options.GeneralOptions.ConnectionType, eConnectionType))
        Assert.Equal("no such host", options.TCPIPOptions.IPAddress)
        Assert.Equal(10801, options.TCPIPOptions.Port)
        Assert.Equal("secret", options.TCPIPOptions.Password)
        ' Drains earlier speech so the assertion below sees only the connect attempt's output.
        Ui.TakeOutput()
        ' Posted rather than run: the click shows a message that waits until Ui.Answer presses OK,
        ' and the spoken error is read after that.
        Ui.Post(Sub() Click(RsrForm(), "MIConnect"))
        Ui.Answer("OK")
        Assert.Contains("Error: Invalid connection data.", Ui.TakeOutput())
    End Sub

    ''' <summary>An empty or non-numeric port field keeps the earlier port; OK still saves the rest.</summary>
    <Fact>
    Public Sub KeepsThePortWhereThePortFieldIsEmptyOrNotANumber()
        Ui.Open("Remote Screen Reader")
        Ui.Run(Sub() SetTcpIp("127.0.0.1", "10802", "secret"))
        ' An empty port field keeps the 10802 saved just before, while host and password still
        ' change.
        Ui.Run(Sub() SetTcpIp("localhost", "", "other"))
        Dim options As New clsRSROptions
        Assert.Equal(10802, options.TCPIPOptions.Port)
        Assert.Equal("localhost", options.TCPIPOptions.IPAddress)
        Assert.Equal("other", options.TCPIPOptions.Password)
        Ui.Run(Sub() SetTcpIp("127.0.0.1", "port", "secret"))
        options = New clsRSROptions
        Assert.Equal(10802, options.TCPIPOptions.Port)
        Assert.Equal("127.0.0.1", options.TCPIPOptions.IPAddress)
        ' OK closes the dialog even with a non-numeric port.
        Assert.False(Ui.Run(Function() DirectCast(Member(RsrForm(), "formConnectionSettings"), Form).Visible))
    End Sub

    <Fact>
    Public Sub ConnectsAndAnswersThePasswordRequest()
        Ui.TakeOutput()
        Connect(Peer)
        Try
            Assert.True(Ui.WaitFor(Function() Ui.TakeOutput().Contains("speech: Connected")))
            ' Connected but not yet authenticated, so remote mode stays off until the PC accepts
            ' the password.
            Assert.False(Ui.Run(Function() InRemoteMode()))
            Peer.Send("auth ask")
            ' The device answers the request with the password Connect stored.
            Peer.Expect("password pc-secret")
            Peer.Send("auth ok")
            Assert.True(Ui.WaitFor(Function() Ui.TakeOutput().Contains("speech: Authentication successfull")))
            Assert.True(Ui.Run(Function() InRemoteMode()))
        Finally
            Disconnect(Peer)
        End Try
    End Sub

    <Fact>
    Public Sub DisconnectsWhenTheAuthenticationFails()
        ' No Finally here: the failed authentication drops the link itself, which the peer reports
        ' below.
        Connect(Peer)
        Ui.TakeOutput()
        Peer.Send("auth fail")
        Peer.Expect("disconnected")
        Assert.Contains("speech: Error: Authentication failed!", Ui.TakeOutput())
        Assert.True(Ui.Run(Function() DirectCast(Member(RsrForm(), "MIConnect"), MenuItem).Enabled))
    End Sub

    <Fact>
    Public Sub SpeaksWhatThePCSendsAndReportsTheEnd()
        Connect(Peer)
        Try
            Authenticate(Peer)
            Ui.TakeOutput()
            ' The number sent with the text comes back in the end report, tying the report to this
            ' request.
            Peer.Send("say 7 Hello from the PC")
            Peer.Expect("speech end 7")
            Assert.Contains("speech: Hello from the PC", Ui.TakeOutput())
        Finally
            Disconnect(Peer)
        End Try
    End Sub

    ''' <summary>The PC answers the parameter request with (current voice, voice ID, value) for volume, rate and pitch.</summary>
    <Fact>
    Public Sub TakesTheVolumeRateAndPitchThePCSends()
        ' Primed before connecting, the peer gives these values as its answer to the "speech
        ' params" request that Connect waits for.
        Peer.Send("params 70 2 6")
        Connect(Peer)
        Try
            Authenticate(Peer)
            Assert.True(Ui.WaitFor(Function() Pronto.Audio.SpeakerContent.volume = 70 AndAlso Pronto.Audio.SpeakerContent.rate = 60 AndAlso Pronto.Audio.SpeakerContent.pitch = 80))
        Finally
            Disconnect(Peer)
            ' Puts back the answer the other tests get, after this test's disconnect.
            Peer.Send("params 80 0 0")
        End Try
    End Sub

    <Fact>
    Public Sub ShowsThePCsDotsAndSendsTheDeviceKeys()
        Connect(Peer)
        Try
            Authenticate(Peer)
            Peer.Send("braille on")
            ' The device answers "braille on" with its identity and its cell count.
            Peer.Expect("braille id Evvelio Pronto")
            Peer.Expect("braille cells 40")
            ' Three set cells plus 37 empty ones make 40, the cell count the device reported.
            Peer.Send("dots 01 03 1b" & String.Concat(Enumerable.Repeat(" 00", 37)))
            ' Compares the first four bytes of the buffer: the three cells sent and the first
            ' empty one.
            Assert.True(Ui.WaitFor(Function() I2C.ReadPICBuffer(1, 4).SequenceEqual(New Byte() {1, 3, &H1B, 0})))
            ' A device key goes to the app's form reader; the peer then sees a braille and a
            ' display key report, each later followed by a report of 0.
            Ui.Run(Sub() DirectCast(Member(RsrForm(), "oFR"), Pronto.FormReader).DeviceKey(New Pronto.Keyboard.clsDeviceKeys("B13D2")))
            Peer.Expect("braille keys 5")
            Peer.Expect("display keys 2")
            Peer.Expect("display keys 0")
            Peer.Expect("braille keys 0")
        Finally
            Disconnect(Peer)
        End Try
    End Sub

    <Fact>
    Public Sub ConnectsAgainAfterADisconnect()
        Connect(Peer)
        Disconnect(Peer)
        Assert.True(Ui.Run(Function() DirectCast(Member(RsrForm(), "MIConnect"), MenuItem).Enabled))
        Connect(Peer)
        Disconnect(Peer)
    End Sub

    <Fact>
    Public Sub SpeaksTheLostConnection()
        Connect(Peer)
        Ui.TakeOutput()
        ' The peer closes its side on this command.
        Peer.Send("close")
        Peer.Expect("disconnected")
        Assert.True(Ui.WaitFor(Function() Ui.TakeOutput().Contains("speech: Connection to the PC was lost. Please reconnect.")))
        Assert.True(Ui.Run(Function() DirectCast(Member(RsrForm(), "MIConnect"), MenuItem).Enabled))

        ' A PC that resets the connection, so that the receive fails, is lost as well.
        Dim pc As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, RsrPeer.Port + 2)
        pc.Start()
        Try
            Ui.Run(Sub()
                       ' Points the device at the second listener; later connects set the address
                       ' back through SetTcpIp.
                       SetTcpIp("127.0.0.1", (RsrPeer.Port + 2).ToString(), "pc-secret")
                       Click(RsrForm(), "MIConnect")
                   End Sub)
            Using c As Net.Sockets.Socket = pc.AcceptSocket()
                ' reset once the device has taken the connection, not while it still connects
                Assert.True(Ui.WaitFor(Function() DirectCast(Member(RsrForm(), "MIDisconnect"), MenuItem).Enabled))
                ' Linger on with a zero timeout makes the close at the end of Using send a reset
                ' instead of an orderly close, so the device's receive fails.
                c.LingerState = New Net.Sockets.LingerOption(True, 0)
            End Using
            Assert.True(Ui.WaitFor(Function() Ui.TakeOutput().Contains("speech: Connection to the PC was lost. Please reconnect.")))
            Assert.True(Ui.Run(Function() DirectCast(Member(RsrForm(), "MIConnect"), MenuItem).Enabled))
        Finally
            pc.Stop()
        End Try
    End Sub

    ''' <summary>ActiveSync reaches the host of the machine's setting PRONTO_ACTIVESYNC at the port the user set.</summary>
    <Fact>
    Public Sub ConnectsOverActiveSyncToTheHostOfTheSetting()
        ' The earlier value, possibly Nothing, is set back in the Finally, and setting Nothing
        ' removes the variable.
        Dim before As String = Environment.GetEnvironmentVariable("PRONTO_ACTIVESYNC")
        Environment.SetEnvironmentVariable("PRONTO_ACTIVESYNC", "127.0.0.1:45312")
        Try
            Ui.Open("Remote Screen Reader")
            Ui.Run(Sub()
                       Click(RsrForm(), "MIConnectionSettings")
                       Dim dlg As Object = Member(RsrForm(), "formConnectionSettings")
                       ' Index 0 chooses ActiveSync; SetTcpIp uses index 3 for TCP/IP.
                       DirectCast(Member(dlg, "lstConnectionType"), ListBox).SelectedIndex = 0
                       ' The setting names port 45312 but the field holds the peer's port, so the
                       ' peer seeing the connection shows that the host comes from the setting and
                       ' the port from the dialog.
                       DirectCast(Member(dlg, "txtPort"), Control).Text = RsrPeer.Port.ToString()
                       Click(dlg, "btnOK")
                       Click(RsrForm(), "MIConnect")
                   End Sub)
            Peer.Expect("connected")
            Peer.Expect("speech params")
            Disconnect(Peer)
        Finally
            Environment.SetEnvironmentVariable("PRONTO_ACTIVESYNC", before)
        End Try
    End Sub

End Class
