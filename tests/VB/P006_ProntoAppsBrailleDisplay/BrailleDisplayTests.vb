' Drives the braille display app end to end through its own form. Each test opens the app from the
' shell menu, chooses a connection and a start item by menu item name, and then checks the form's
' status list, the stored user data, the bytes the far end receives, or the cells written to the
' display buffer. Form finds the app's window among the registered app managers, and Click, Listed
' and Focus reach its menu items, list box and focus handlers by name. Tests that start a link
' click MI_Stop in Finally, so a failed assertion leaves no link running.
Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports ProntoAppsBrailleDisplay

''' <summary>The braille display app's jobs, through the shell's menu item "braille display" and the form the Loader built.</summary>
Public Class BrailleDisplayTests

    ''' <summary>What the app sends when it starts or a host asks (1B 15 01): its identity and its 40 cells.</summary>
    Private Shared ReadOnly Identity() As Byte = New Byte() {&H1B, &H84}.Concat(Text.Encoding.ASCII.GetBytes("Evvelio Pronto 4")).Concat(New Byte() {&H1B, 1, 40}).ToArray()

    Private Shared Function Form() As clsAppTFBrailleDisp
        ' Looks the form up among the registered app managers on every call, so it works only
        ' after the app has been opened.
        Return DirectCast(Pronto.AppManager.Registered.Find(Function(m) TypeOf m.Owner Is clsAppTFBrailleDisp).Owner, clsAppTFBrailleDisp)
    End Function

    Private Shared Sub Click(ByVal item As String)
        Ui.Run(Sub() Cal.Click(Form(), item))
    End Sub

    ''' <summary>The status and error list, newest first.</summary>
    Private Shared Function Listed() As String
        ' Joining the entries with "|" lets a single Contains or StartsWith check an adjacent
        ' pair, such as the connection line followed by its status line.
        Return Ui.Run(Function() String.Join("|", DirectCast(Cal.Member(Form(), "ListBox1"), ListBox).Items.Cast(Of String)()))
    End Function

    Private Shared Function Contains(ByVal bytes() As Byte, ByVal part() As Byte) As Boolean
        ' Tries every start where part still fits: for 10 bytes and a 3-byte part, that is starts
        ' 0 to 7. When part is longer than bytes, Math.Max makes the range empty and the result
        ' False.
        Return Enumerable.Range(0, Math.Max(0, bytes.Length - part.Length + 1)).Any(Function(i) bytes.Skip(i).Take(part.Length).SequenceEqual(part))
    End Function

    ''' <summary>Opens the app with this connection chosen.</summary>
    Private Shared Sub OpenWith(ByVal conn As String)
        Ui.Open("braille display")
        ' The connection is chosen after opening, so each test starts from the connection it names
        ' rather than the one an earlier test stored.
        Click("MI_Conn" & conn)
    End Sub

    <Fact>
    Public Sub ChoosingAConnectionKeepsItAndEnablesOnlyItsStart()
        OpenWith("ActiveSync")
        Assert.Equal("ACTIVESYNC", Pronto.FormReader.ReadUserData("BRDISPLANGUSER.XML", "", "LastConnection", ""))
        Click("MI_ConnSER")
        Assert.Equal("SERIAL", Pronto.FormReader.ReadUserData("BRDISPLANGUSER.XML", "", "LastConnection", ""))
        ' Any second enabled start item, or a missing one, changes the joined names and fails the
        ' equality below.
        Dim enabled As String = Ui.Run(Function() String.Join(",", {"MI_StartBluetooth", "MI_StartSerial", "MI_StartActiveSync", "MI_StartHID"}.Where(Function(m) DirectCast(Cal.Member(Form(), m), MenuItem).Enabled)))
        Assert.Equal("MI_StartSerial", enabled)
        Assert.True(Ui.Run(Function() DirectCast(Cal.Member(Form(), "MI_ConnSER"), MenuItem).Checked))
    End Sub

    <Fact>
    Public Sub RunsOverSerialShowsTheHostsDotsAndGrabsTheKeys()
        Using host As New Pty(1)
            OpenWith("SER")
            Click("MI_StartSerial")
            Try
                Assert.Contains("SERIAL True|Status:RUNNING", Listed())
                ' The identity arrives unasked when the link starts. The read allows 10 bytes
                ' beyond its length, and Contains finds it anywhere in what came.
                Assert.True(Contains(host.Receive(Identity.Length + 10), Identity))
                ' The host's identity request must bring the same identity again.
                host.Send({&H1B, &H15, 1})
                Assert.True(Contains(host.Receive(Identity.Length + 10), Identity))
                ' The cell values are 2, 4 and so on up to 80, a different byte per cell, so a
                ' shifted or cut-short write fails the comparison.
                Dim dots() As Byte = Enumerable.Range(1, 40).Select(Function(i) CByte(2 * i)).ToArray()
                host.Send(New Byte() {&H1B, 1}.Concat(dots).ToArray())
                ' The cells reach the buffer only after the app handles the host's bytes, so the
                ' test waits until the 40 bytes read back equal the dots.
                Assert.True(Ui.WaitFor(Function() ProntoLib.I2C.ReadPICBuffer(1, 40).SequenceEqual(dots)))
                ' A device key goes through the shell, and its name must become the newest list
                ' entry.
                Ui.Run(Sub() ProntoShell.Shell.DeviceKeys("B13"))
                Assert.StartsWith("B13|", Listed())
            Finally
                Click("MI_Stop")
            End Try
            Assert.Contains("Stopped|Status:IDLE", Listed())
        End Using
    End Sub

    <Fact>
    Public Sub RunsOverActiveSyncToTheListenerOfTheSetting()
        ' The listener exists before the app starts, and the environment variable points the
        ' ActiveSync link at it.
        Dim listener As New TcpListener(IPAddress.Loopback, 10700)
        listener.Start()
        Environment.SetEnvironmentVariable("PRONTO_ACTIVESYNC", "127.0.0.1:10700")
        Try
            OpenWith("ActiveSync")
            Click("MI_StartActiveSync")
            Using peer As TcpClient = listener.AcceptTcpClient()
                Dim got(99) As Byte
                ' The read waits at most 3000 ms for the app's first bytes, which must include the
                ' identity.
                peer.ReceiveTimeout = 3000
                Dim n As Integer = peer.GetStream().Read(got, 0, got.Length)
                Assert.True(Contains(got.Take(n).ToArray(), Identity))
                Assert.Contains("ACTIVESYNC True|Status:RUNNING", Listed())
            End Using
        Finally
            Click("MI_Stop")
            listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ListsTheErrorWhenThePortCannotBeOpened()
        ' COM1 is pointed at a path that does not exist, so opening the serial link fails and the
        ' error is listed right after the connection line.
        Environment.SetEnvironmentVariable("PRONTO_COM1", "/dev/no-such-port")
        OpenWith("SER")
        Click("MI_StartSerial")
        Click("MI_Stop")
        Assert.Contains("SERIAL True|Error:ERR_CANNOT_OPEN", Listed())
    End Sub

    ''' <summary>The window system tells the form that it lost or got the focus (Xvfb has no window manager to do it).</summary>
    Private Shared Sub Focus(ByVal handler As String)
        ' Calls the protected focus handler of Form by name through reflection, so the app's
        ' override runs as if the window system had sent the event.
        Ui.Run(Sub() GetType(Form).GetMethod(handler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Form(), {EventArgs.Empty}))
    End Sub

    <Fact>
    Public Sub PausesWithoutTheFocusAndResumesWithIt()
        Using host As New Pty(1)
            OpenWith("SER")
            Click("MI_StartSerial")
            Try
                Focus("OnDeactivate")
                ' Newest first: the paused status sits above the two lines written as the focus
                ' went.
                Assert.StartsWith("Status:PAUSED|Braille Paused|Deactivated", Listed())
                Focus("OnActivated")
                Assert.StartsWith("Braille Resumed|Status:RUNNING", Listed())
            Finally
                Click("MI_Stop")
            End Try
        End Using
    End Sub

End Class
