Imports System.Linq
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports ProntoLib

''' <summary>The notetaker as the braille display of a PC screen reader, over ActiveSync (TCP) and a serial line.</summary>
Public Class RemoteBrailleTests
    Private Shared Function Read(ByVal s As IO.Stream, ByVal n As Integer) As Byte()
        Dim got As New List(Of Byte), buf(255) As Byte
        s.ReadTimeout = 3000
        While got.Count < n
            Dim r As Integer = s.Read(buf, 0, Math.Min(buf.Length, n - got.Count))
            If r <= 0 Then Exit While
            got.AddRange(buf.Take(r))
        End While
        Return got.ToArray
    End Function

    Private Shared Function Started(ByVal port As String) As RemoteBraille
        Dim rb As RemoteBraille = Nothing
        Ui.Run(Sub()
                   rb = New RemoteBraille()
                   rb.Start(port, "EVVELIO")
               End Sub)
        Assert.True(Ui.WaitFor(Function() rb.DeviceReady))
        Assert.Equal(RemoteBraille.REMOTE_BRAILLE_STATUS.Working, rb.Status)
        Return rb
    End Function

    <Fact>
    Public Sub ActiveSyncLinkAnswersTheHostAndShowsItsDots()
        Dim listener As New TcpListener(IPAddress.Loopback, 20301)
        listener.Start()
        Environment.SetEnvironmentVariable("PRONTO_ACTIVESYNC", "127.0.0.1:20301")
        Dim rb As RemoteBraille = Started("ACTIVESYNC")
        Using pc As TcpClient = listener.AcceptTcpClient()
            Dim s As NetworkStream = pc.GetStream()
            s.Write(New Byte() {&H1B, &H15, 1}, 0, 3)
            Dim reply() As Byte = Read(s, 18 + 3 + 10)
            Assert.Equal("Evvelio Pronto 4", Text.Encoding.ASCII.GetString(reply, 2, 16))
            Assert.Equal(New Byte() {&H1B, 1, 40}, reply.Skip(18).Take(3))
            Dim frame As New List(Of Byte)({&H1B, 1, 7, &H1B, &H1B})
            frame.AddRange(Enumerable.Repeat(CByte(0), 38))
            s.Write(frame.ToArray, 0, frame.Count)
            Assert.True(Ui.WaitFor(Function() I2C.ReadPICBuffer(1, 2)(1) = &H1B))
            Assert.Equal(7, I2C.ReadPICBuffer(1, 1)(0))
        End Using
        Ui.Run(Sub() rb.Stopp())
        listener.Stop()
        Assert.Equal(RemoteBraille.REMOTE_BRAILLE_STATUS.IDLE, rb.Status)
    End Sub

    <Fact>
    Public Sub SerialLinkAnswersTheHost()
        Using pc As New Pty(1)
            Dim rb As RemoteBraille = Started("SERIAL")
            pc.Send(New Byte() {&H1B, &H5})
            Assert.Equal(New Byte() {&H1B, 5, 4}, pc.Receive(3))
            Ui.Run(Sub() rb.Stopp())
        End Using
    End Sub
End Class
