' Tests the two braille protocol codecs on raw byte streams. The inbound codec answers a host's
' commands and turns dot frames into cell arrays. The outbound codec builds frames from dots and
' parses identity, cell count and key packets. Frames start with escape &H1B, an &H1B in the data
' is doubled, and a lone escape starts a new frame. A frame split across AddInputStream calls is
' held until complete. All results come out through events that the tests collect into lists.
Imports System.Linq
Imports System.Threading
Imports ProntoLib

''' <summary>The braille protocol codecs: the notetaker as a display (inbound) and as a host (outbound).</summary>
Public Class ProtocolTests
    Private Shared Function Inbound(ByVal packets As List(Of Byte())) As BrailleProtocolEvvelioInbound
        Dim p As BrailleProtocolEvvelioInbound = Nothing
        Ui.Run(Sub() p = New BrailleProtocolEvvelioInbound(New Braille()))
        AddHandler p.OnPacketAvailable, Sub(b) packets.Add(b)
        Return p
    End Function

    <Fact>
    Public Sub ProtocolOnAnswersIdentityCellCountAndSerial()
        Dim packets As New List(Of Byte())
        ' ESC &H15 1 is answered with the identity (&H84 and 16 ASCII characters from byte 2), the
        ' cell count ESC 1 40 and the serial number (&H8A).
        Inbound(packets).AddInputStream(New Byte() {&H1B, &H15, 1})
        Assert.Equal(3, packets.Count)
        Assert.Equal(New Byte() {&H1B, &H84}, packets(0).Take(2))
        Assert.Equal("Evvelio Pronto 4", Text.Encoding.ASCII.GetString(packets(0), 2, 16))
        Assert.Equal(New Byte() {&H1B, 1, 40}, packets(1))
        Assert.Equal(New Byte() {&H1B, &H8A}, packets(2).Take(2))
    End Sub

    <Fact>
    Public Sub DotsFrameWithDoubledEscapeGivesTheDots()
        Dim p = Inbound(New List(Of Byte()))
        Dim dots As Byte() = Nothing
        AddHandler p.OnDotsAvailable, Sub(d) dots = d.Take(40).ToArray
        ' The doubled escape is one data byte, so with 7 and the 37 threes only 39 of 40 cells
        ' have come and no event fires until the 9.
        Dim frame As New List(Of Byte)({&H1B, 1, &H1B, &H1B, 7})
        frame.AddRange(Enumerable.Repeat(CByte(3), 37))
        p.AddInputStream(frame.ToArray)
        Assert.Null(dots)
        p.AddInputStream(New Byte() {9})
        Assert.Equal(New Byte() {&H1B, 7, 3}, dots.Take(3))
        Assert.Equal(9, dots(39))
    End Sub

    <Fact>
    Public Sub KeysGoOutAsPacketsWithEscapeDoubled()
        Dim packets As New List(Of Byte())
        Dim p = Inbound(packets)
        p.OnBrailleKeys(&H2C5)
        p.OnDisplayKeys(&H1B)
        ' &H2C5 goes out high byte first as 2, &HC5; the display key &H1B is doubled after ESC
        ' &H24.
        Assert.Equal(New Byte() {&H1B, &H33, 2, &HC5}, packets(0))
        Assert.Equal(New Byte() {&H1B, &H24, &H1B, &H1B}, packets(1))
    End Sub

    <Fact>
    Public Sub DisplayRepliesGiveIdCellCountAndConnection()
        Dim p As New BrailleProtocolEvvelioOutbound("VARIO")
        Dim log As New List(Of String)
        AddHandler p.OnCriticalPacketAvailable, Sub(b) log.Add("send " & BitConverter.ToString(b))
        AddHandler p.OnDeviceID, Sub(id) log.Add("id " & id)
        AddHandler p.OnCellCount, Sub(n) log.Add("cells " & n)
        AddHandler p.OnTransportConnected, Sub() log.Add("connected")
        p.Initialize()
        ' Initialize sends ESC &H15 1 as a critical packet; the 16 identity characters keep their
        ' trailing spaces, and the ESC ending this chunk begins the cell-count frame completed by
        ' the next call.
        p.AddInputStream(New Byte() {&H1B, &H84, 66, 65, 85, 77, 32, 86, 65, 82, 73, 79, 32, 52, 48, 32, 32, 32, &H1B})
        p.AddInputStream(New Byte() {1, 40})
        Assert.Equal({"send 1B-15-01", "id BAUM VARIO 40   ", "cells 40", "connected"}, log)
    End Sub

    <Fact>
    Public Sub HostSideDoublesEscapeAndResyncsOnALoneEscape()
        Dim p As New BrailleProtocolEvvelioOutbound("VARIO")
        Dim sent As Byte() = Nothing
        Dim keys As New List(Of String)
        AddHandler p.OnPacketAvailable, Sub(b) sent = b
        AddHandler p.OnBrailleKeys, Sub(k, t) keys.Add("braille " & k)
        AddHandler p.OnDisplayKeys, Sub(k, t) keys.Add("display " & k)
        p.SetDots(New Byte() {&H1B, 5})
        Assert.Equal(New Byte() {&H1B, 1, &H1B, &H1B, 5}, sent)
        ' A lone escape inside the braille-keys packet starts the display-keys packet.
        p.AddInputStream(New Byte() {&H1B, &H33, 1, &H1B, &H24, 7, &H1B, &H33, &H1B, &H1B, 2})
        ' ESC &H33 1 is cut off by the lone ESC, so display 7 comes first; the next braille-keys
        ' frame carries &H1B (doubled) and 2, read as &H1B02 = 6914.
        Assert.Equal({"display 7", "braille " & (&H1B02)}, keys)
    End Sub
End Class

''' <summary>The notetaker as a PC's braille display over the ActiveSync link (the PC of the setting PRONTO_ACTIVESYNC).</summary>
Public Class RemoteBrailleTests
    <Fact>
    Public Sub ActiveSyncLinkIsMadeAgainAfterThePcClosesIt()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim before As String = Environment.GetEnvironmentVariable("PRONTO_ACTIVESYNC")
        ' RemoteBraille connects to the address in PRONTO_ACTIVESYNC, here the listener on
        ' loopback; the earlier value is put back in Finally.
        Environment.SetEnvironmentVariable("PRONTO_ACTIVESYNC", "127.0.0.1:" & DirectCast(listener.LocalEndpoint, Net.IPEndPoint).Port)
        Dim rb As RemoteBraille = Nothing
        Try
            Ui.Run(Sub() rb = New RemoteBraille())
            Assert.True(Ui.WaitFor(Function() rb.DeviceReady))
            Ui.Run(Sub() rb.Start("ACTIVESYNC"))
            ' The PC reads the display's identity, cell count and serial number (31 bytes), then its screen reader ends.
            Using pc As Net.Sockets.TcpClient = listener.AcceptTcpClient()
                pc.ReceiveTimeout = 3000
                ' Read may return fewer bytes than asked, so the loop fills all 31; 0 means the
                ' link closed early, and the 3-second timeout makes a silent link throw instead of
                ' hanging.
                Dim got(30) As Byte, n As Integer
                Do
                    Dim r As Integer = pc.GetStream().Read(got, n, got.Length - n)
                    Assert.True(r > 0)
                    n += r
                Loop While n < got.Length
                Assert.Equal(New Byte() {&H1B, &H84}, got.Take(2))
            End Using
            ' Leaving the Using block closes the PC's end; RemoteBraille must connect again within
            ' 5 seconds and still report RUNNING.
            Dim again As Tasks.Task(Of Net.Sockets.TcpClient) = listener.AcceptTcpClientAsync()
            Assert.True(again.Wait(5000))
            again.Result.Close()
            Assert.Equal(RemoteBraille.REMOTE_BRAILLE_STATUS.RUNNING, rb.Status)
        Finally
            Ui.Run(Sub() rb.Stopp())
            listener.Stop()
            Environment.SetEnvironmentVariable("PRONTO_ACTIVESYNC", before)
        End Try
    End Sub
End Class
