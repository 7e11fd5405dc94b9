' Drives a serial port against a Pty standing in for its device, checking text both ways, the
' receive event, and that received bytes are read only once.
Imports System.Linq
Imports System.Threading
Imports ProntoLib

Public Class SerialPortTests
    <Fact>
    Public Sub BytesAndTextGoBothWaysAndRaiseCommEvent()
        ' The Pty must exist before Open, since its constructor sets the environment variable for
        ' port 7.
        Using pty As New Pty(7)
            Dim port As New SerialPort
            Dim events As New List(Of SerialPort.CommEvents)
            AddHandler port.OnCommEvent, Sub(e) events.Add(e)
            port.Open(7, SerialPort.BaudRates.CBR_9600, 8, SerialPort.StopBits.ONESTOPBIT, SerialPort.Parities.NOPARITY, 0, 512, 512, "COM")
            port.SendText("AT" & vbCr)
            Assert.Equal("AT" & vbCr, Text.Encoding.ASCII.GetString(pty.Receive(3)))
            pty.Send(New Byte() {&H4F, &H4B, &H1B, &HD})
            Assert.True(SpinWait.SpinUntil(Function() events.Count > 0, 2000))
            Assert.Equal(SerialPort.CommEvents.EV_RXCHAR, events(0))
            Assert.Equal(New Byte() {&H4F, &H4B, &H1B, &HD}, port.ReceiveBytes())
            ' ReceiveBytes already took everything, so the text read gets nothing.
            Assert.Equal("", port.ReceiveText())
            port.Close()
        End Using
    End Sub
End Class
