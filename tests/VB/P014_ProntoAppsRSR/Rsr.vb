Imports System.Collections.Concurrent
Imports ProntoAppsRSR

''' <summary>Runs the PC's screen-reader stand-in (stubs/servers/rsr-peer) on 127.0.0.1:10800.</summary>
Public Class RsrPeer
    Implements IDisposable

    Public Const Port As Integer = 10800
    Private ReadOnly Proc As Process
    Private ReadOnly Lines As New BlockingCollection(Of String)

    Public Sub New()
        Dim script As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(RsrPeer).Assembly.Location), "..", "stubs", "servers", "rsr-peer", "rsr_peer.py")
        Dim info As New ProcessStartInfo("python3", """" & IO.Path.GetFullPath(script) & """ " & Port)
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardInput = True
        Proc = Process.Start(info)
        AddHandler Proc.OutputDataReceived, Sub(s, e) If e.Data IsNot Nothing Then Lines.Add(e.Data)
        Proc.BeginOutputReadLine()
        Expect("listening")
    End Sub

    ''' <summary>Gives the peer a line of its input (say, braille on, dots, auth, close).</summary>
    Public Sub Send(ByVal line As String)
        Proc.StandardInput.WriteLine(line)
        Proc.StandardInput.Flush()
    End Sub

    ''' <summary>Waits for the line the peer prints next that starts so; the lines before it are skipped.</summary>
    Public Sub Expect(ByVal start As String)
        Dim line As String = Nothing
        Do
            Assert.True(Lines.TryTake(line, 10000), "peer: " & start)
        Loop Until line.StartsWith(start)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Proc.Kill()
        Proc.WaitForExit()
    End Sub

End Class

''' <summary>
''' Reaches the remote screen reader as the shell built it: its form, and its dialogs and controls by
''' their names in the code (Cal.Member, Cal.Click). Call these on the interface thread (Ui.Run).
''' </summary>
Public Module Rsr

    Public Function RsrForm() As frmRemoteSR
        For Each m As Pronto.AppManager In Pronto.AppManager.Registered
            If TypeOf m.Owner Is frmRemoteSR Then Return DirectCast(m.Owner, frmRemoteSR)
        Next
        Throw New InvalidOperationException("no remote screen reader registered")
    End Function

    ''' <summary>Connection settings: TCP/IP to this address, port and password, OK.</summary>
    Public Sub SetTcpIp(ByVal ip As String, ByVal port As String, ByVal password As String)
        Click(RsrForm(), "MIConnectionSettings")
        Dim dlg As Object = Member(RsrForm(), "formConnectionSettings")
        DirectCast(Member(dlg, "lstConnectionType"), ListBox).SelectedIndex = 3
        DirectCast(Member(dlg, "txtIP"), Control).Text = ip
        DirectCast(Member(dlg, "txtPort"), Control).Text = port
        DirectCast(Member(dlg, "txtPassword"), Control).Text = password
        Click(dlg, "btnOK")
    End Sub

    ''' <summary>Opens the app, points it at the peer and connects.</summary>
    Public Sub Connect(ByVal peer As RsrPeer)
        Ui.Open("Remote Screen Reader")
        Ui.Run(Sub()
                   SetTcpIp("127.0.0.1", RsrPeer.Port.ToString(), "pc-secret")
                   Click(RsrForm(), "MIConnect")
               End Sub)
        peer.Expect("connected")
        peer.Expect("speech params")
    End Sub

    ''' <summary>The PC asks for the password and accepts it; the remote mode starts.</summary>
    Public Sub Authenticate(ByVal peer As RsrPeer)
        peer.Send("auth ask")
        peer.Expect("password pc-secret")
        peer.Send("auth ok")
        Assert.True(Ui.WaitFor(Function() InRemoteMode()))
    End Sub

    Public Function InRemoteMode() As Boolean
        Return DirectCast(Member(RsrForm(), "RemoteSR"), clsRemoteSR).RemoteMode
    End Function

    Public Sub Disconnect(ByVal peer As RsrPeer)
        Ui.Run(Sub() If DirectCast(Member(RsrForm(), "MIDisconnect"), MenuItem).Enabled Then Click(RsrForm(), "MIDisconnect"))
        peer.Expect("disconnected")
    End Sub

End Module
