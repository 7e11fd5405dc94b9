' Wraps an asynchronous TCP client socket in a Windows CE message window so that connection, data
' and error notifications arrive as events on the window's own thread. Socket callbacks run on
' other threads, so they send or post private messages to the window's handle, and WndProc turns
' each message into OnStatusChange, OnError or OnDataReceived. Received chunks travel through a
' synchronized list, one posted message per chunk. Callers connect with Start, write with
' SendData, and close with Stopp, ResetConnection or DisposeSVR, while bSocketShutDown and
' bTCPClientCanStart decide which of these steps may run.
Imports Microsoft.WindowsCE.Forms
Public Class STCPClient
    Inherits MessageWindow

    Dim MyQueue As New Collection
    Dim RecData As New ArrayList
    ''' <summary>
    ''' The receive callback appends copied chunks and WndProc removes them from index 0; the two
    ''' run on different threads, so both go through this synchronized wrapper.
    ''' </summary>
    Dim syncArray As ArrayList = ArrayList.Synchronized(RecData)

    Dim WHandle As System.IntPtr = Me.Hwnd

    Enum eConnectionStatus
        NOTCONNECTED
        CONNECTED
    End Enum

    ''' <summary>
    ''' This is the start of the Windows range for private application messages, so the codes below,
    ''' counting up from WM_APP + 1, do not clash with system messages.
    ''' </summary>
    Const WM_APP As Integer = &H8000

    Private Enum eMyMsgs
        UM_CONNECTED = WM_APP + 1
        UM_DISCONNECTED
        UM_DATARECEIVED
        UM_ERR_CANNOT_CONNECT
        UM_ERR_INVALID_CONNECTION_DATA
    End Enum

    Event OnStatusChange(ByVal connectionStatus As eConnectionStatus)
    Event OnError(ByVal ErorCode As modUtils.eConnectionErrorCodes)
    Event OnDataReceived(ByRef DataBuff() As Byte, ByVal iBuffLen As Integer)

    Dim strIPAddressOrURL As String
    Dim iIPPort As Integer

    ''' <summary>
    ''' Every BeginReceive reuses this buffer, and an upper bound of 1024 gives it 1025 bytes.
    ''' </summary>
    Dim recvData(1024) As Byte
    Dim bBufferCopied As Boolean = True

    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        Select Case m.Msg
            Case eMyMsgs.UM_CONNECTED
                connectionStatus = eConnectionStatus.CONNECTED
                RaiseEvent OnStatusChange(connectionStatus)
                ' Clearing the flag lets OnNetDataReceived process reads, and it makes Start
                ' refuse a second connection until Stopp or an error sets the flag again.
                bSocketShutDown = False
            Case eMyMsgs.UM_DISCONNECTED
                Stopp()
            Case eMyMsgs.UM_DATARECEIVED
                Dim lDataLen As Integer = m.WParam.ToInt32 - 1
                Dim byData() As Byte

                ' Each message is posted right after its chunk is added, so taking index 0 hands
                ' chunks out in arrival order.
                byData = syncArray(0)
                syncArray.RemoveAt(0)

                RaiseEvent OnDataReceived(byData, byData.Length)
            Case eMyMsgs.UM_ERR_CANNOT_CONNECT
                RaiseEvent OnError(modUtils.eConnectionErrorCodes.ERR_CANNOT_CONNECT)
                bSocketShutDown = True
            Case eMyMsgs.UM_ERR_INVALID_CONNECTION_DATA
                RaiseEvent OnError(modUtils.eConnectionErrorCodes.ERR_INVALID_CONNECTION_DATA)
                bSocketShutDown = True
        End Select
    End Sub

    Dim sClientSocket As System.Net.Sockets.Socket
    Dim sConnectSocket As System.Net.Sockets.Socket

    Private bSocketShutDown As Boolean
    Private bTCPClientCanStart As Boolean = True

    Private connectionStatus As eConnectionStatus = Nothing

    Public Sub New()
        WHandle = Me.Hwnd
        bSocketShutDown = True
        connectionStatus = eConnectionStatus.NOTCONNECTED
    End Sub

    Public Sub DisposeSVR()
        If connectionStatus = eConnectionStatus.CONNECTED Then
            Stopp()
        End If
    End Sub

    Public Function GetStatus() As eConnectionStatus
        Return connectionStatus
    End Function

    Public Sub Start(ByVal strServerIPAddrOrURL As String, ByVal iServerPort As Integer)

        Dim objConnectHost As System.Net.IPHostEntry
        Dim objConnectEndPoint As System.Net.IPEndPoint

        strIPAddressOrURL = strServerIPAddrOrURL
        iIPPort = iServerPort
        Try
            ' bSocketShutDown is False only between a successful connect and the next Stopp or
            ' error, so a connected client ignores Start.
            If Not bSocketShutDown Then Exit Sub

            ' Either a host name or an address string is accepted, and only the first resolved
            ' address is used.
            objConnectHost = System.Net.Dns.GetHostEntry(strServerIPAddrOrURL)
            If objConnectHost.AddressList.Length <= 0 Then
                Dim m As New Message
                m.HWnd = WHandle
                m.Msg = eMyMsgs.UM_ERR_INVALID_CONNECTION_DATA
                PostMessage(m)
                Exit Sub
            End If

            objConnectEndPoint = New System.Net.IPEndPoint( _
                objConnectHost.AddressList(0), _
                iIPPort _
            )

            ' bTCPClientCanStart stays False while a BeginConnect is pending, so repeated Start
            ' calls made before ConnectCallback runs do not open a second socket.
            If _
                connectionStatus = eConnectionStatus.NOTCONNECTED And _
                bTCPClientCanStart _
            Then
                sConnectSocket = New System.Net.Sockets.Socket( _
                    objConnectEndPoint.AddressFamily, _
                    Net.Sockets.SocketType.Stream, _
                    Net.Sockets.ProtocolType.Tcp)
                sConnectSocket.BeginConnect(objConnectEndPoint, AddressOf ConnectCallback, sConnectSocket)
                bTCPClientCanStart = False
            End If

        Catch ex As Exception
            ' A failure in name resolution or socket creation is reported with the same message as
            ' an empty address list, and WndProc then raises OnError and marks the socket shut
            ' down.
            Dim m As New Message
            m.HWnd = WHandle
            m.Msg = eMyMsgs.UM_ERR_INVALID_CONNECTION_DATA
            PostMessage(m)
            Return
        End Try
    End Sub

    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        Try

            bTCPClientCanStart = True
            If Not bSocketShutDown Then Return

            sClientSocket = CType(ar.AsyncState, System.Net.Sockets.Socket)
            If sClientSocket Is Nothing Then Exit Sub
            If sClientSocket.Connected Then
                sClientSocket.EndConnect(ar)
                Dim m As New Message
                m.HWnd = WHandle
                m.Msg = eMyMsgs.UM_CONNECTED
                ' SendMessage is synchronous, so WndProc has already set CONNECTED and cleared
                ' bSocketShutDown before BeginReceive is issued. A posted message could let the
                ' first read complete while the flag was still True, and OnNetDataReceived would
                ' then return without re-arming.
                SendMessage(m)
                sClientSocket.BeginReceive(recvData, 0, recvData.Length, 0, AddressOf OnNetDataReceived, Nothing)
            Else
                Dim m As New Message
                m.HWnd = WHandle
                m.Msg = eMyMsgs.UM_ERR_CANNOT_CONNECT
                PostMessage(m)
            End If

        Catch ex As Exception
            Dim m As New Message
            m.HWnd = WHandle
            m.Msg = eMyMsgs.UM_ERR_CANNOT_CONNECT
            SendMessage(m)
        End Try
    End Sub

    ''' <summary>
    ''' Can be called when not connected. OnStatusChange is raised only if the connection was up,
    ''' also when a failed receive has already marked the socket as not connected.
    ''' </summary>
    Public Sub Stopp()
        If Not sClientSocket Is Nothing Then
            If sClientSocket.Connected Or connectionStatus = eConnectionStatus.CONNECTED Then
                Try
                    sClientSocket.Shutdown(Net.Sockets.SocketShutdown.Both)
                Catch ex As Exception
                End Try
                sClientSocket.Close()
                connectionStatus = eConnectionStatus.NOTCONNECTED
                RaiseEvent OnStatusChange(connectionStatus)
            End If
            sClientSocket = Nothing
        End If
        ' Setting the flag makes any receive callback still in flight return without touching the
        ' dropped socket, and it lets Start connect again.
        bSocketShutDown = True
    End Sub

    ''' <summary>
    ''' Stopp sets bSocketShutDown, which lets Start pass its guard; Start then reuses the host and
    ''' port stored by the last Start call.
    ''' </summary>
    Public Sub ResetConnection()
        Stopp()
        Start(strIPAddressOrURL, iIPPort)
    End Sub

    Private Sub OnNetDataReceived(ByVal ar As IAsyncResult)
        ' Once Stopp or an error has marked the socket shut down, the callback returns without
        ' calling EndReceive or re-arming, and that ends the receive loop.
        If bSocketShutDown Then Return
        Try
            Dim iDataLen As Integer = sClientSocket.EndReceive(ar)
            If iDataLen > 0 Then

                Dim i As Integer
                ' Only the bytes read are copied out, because the next BeginReceive overwrites
                ' recvData. For a 10-byte read, data has upper bound 9 (ten elements) and WParam
                ' carries 10.
                Dim data(iDataLen - 1) As Byte
                For i = 0 To iDataLen - 1
                    data(i) = recvData(i)
                Next

                syncArray.Add(data)

                Dim m As New Message
                m.HWnd = WHandle
                m.Msg = eMyMsgs.UM_DATARECEIVED
                m.WParam = New IntPtr(iDataLen)
                PostMessage(m)

                sClientSocket.BeginReceive(recvData, 0, recvData.Length, 0, AddressOf OnNetDataReceived, Nothing)

            ElseIf iDataLen = 0 Then
                ' A zero-byte read means the peer closed the connection, and WndProc answers
                ' UM_DISCONNECTED by calling Stopp.
                Dim m As New Message
                m.HWnd = WHandle
                m.Msg = eMyMsgs.UM_DISCONNECTED
                PostMessage(m)
            End If
        Catch ex As Exception
            Dim m As New Message
            m.HWnd = WHandle
            m.Msg = eMyMsgs.UM_DISCONNECTED
            PostMessage(m)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the whole buffer synchronously on the caller's thread and returns the count from
    ''' Socket.Send. It returns 0 when there is no socket, when the socket is not connected or when
    ''' Send throws, and it raises no event in those cases.
    ''' </summary>
    Public Function SendData(ByRef DataBuff() As Byte) As Integer
        Dim iSentDataLen As Integer = 0

        If Not (sClientSocket Is Nothing) Then
            If sClientSocket.Connected Then
                Try
                    iSentDataLen = sClientSocket.Send(DataBuff, 0, DataBuff.Length, 0)
                Catch ex As Exception
                    Dim m As New Message
                    m.HWnd = WHandle
                    m.Msg = eMyMsgs.UM_DISCONNECTED
                    SendData = 0
                    Exit Function
                End Try
            End If
        End If

        If iSentDataLen <= 0 Then
            Dim m As New Message
            m.HWnd = WHandle
            m.Msg = eMyMsgs.UM_DISCONNECTED
        End If
        Return iSentDataLen
    End Function
End Class
