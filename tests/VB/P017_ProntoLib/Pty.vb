Imports System.Linq
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' A pseudo-terminal that stands for the device at the other end of a serial port: the port
''' (PRONTO_COMn) opens its slave, the test reads and writes its master.
''' </summary>
Public Class Pty
    Implements IDisposable
    Private Declare Function posix_openpt Lib "libc" (ByVal flags As Integer) As Integer
    Private Declare Function grantpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function unlockpt Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function ptsname Lib "libc" (ByVal fd As Integer) As IntPtr
    Private Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buf As Byte(), ByVal n As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buf As Byte(), ByVal n As IntPtr) As IntPtr
    Private Declare Function close Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function fcntl Lib "libc" (ByVal fd As Integer, ByVal cmd As Integer, ByVal arg As Integer) As Integer
    Private ReadOnly fd As Integer

    ''' <summary>Maps COM&lt;port&gt; to a new pseudo-terminal.</summary>
    Public Sub New(ByVal port As Integer)
        fd = posix_openpt(&H102)    ' O_RDWR | O_NOCTTY
        grantpt(fd)
        unlockpt(fd)
        fcntl(fd, 4, &H800)         ' F_SETFL O_NONBLOCK
        Environment.SetEnvironmentVariable("PRONTO_COM" & port, Marshal.PtrToStringAnsi(ptsname(fd)))
    End Sub

    Public Sub Send(ByVal bytes() As Byte)
        write(fd, bytes, New IntPtr(bytes.Length))
    End Sub

    ''' <summary>Collects what the port sent until it holds n bytes or a second has passed.</summary>
    Public Function Receive(ByVal n As Integer) As Byte()
        Dim got As New List(Of Byte), buf(4095) As Byte
        Dim until As Date = Now.AddSeconds(1)
        While got.Count < n AndAlso Now < until
            Dim r As Integer = read(fd, buf, New IntPtr(buf.Length)).ToInt32
            If r > 0 Then got.AddRange(buf.Take(r)) Else Threading.Thread.Sleep(10)
        End While
        Return got.ToArray
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        close(fd)
    End Sub
End Class
