Imports Microsoft.WindowsCE.Forms
Imports OpenNETCF.WindowsCE.Messaging
Imports System.Threading

''' <summary>Implements the Braille device device class</summary>
Public Class HIDBrailleDevice
    Inherits MessageWindow

    ''' <summary>
    ''' This is a different mutex from HIDDataChannel's, shared by all braille device instances.
    ''' </summary>
    Private Shared mtx As New Mutex()
    ''' Data available event (gets called during pump of message loop)
    Public Event OnPacket(ByVal Data() As Byte)

    Private Const HBD_MAX_RX_BLOCK_SIZE As Integer = 128
    ''' <summary>
    ''' SendPacket accepts only 1 to 32 bytes, matching the transmit queue's message size.
    ''' </summary>
    Private Const HBD_MAX_TX_BLOCK_SIZE As Integer = 32
    Private Const WM_USER As Integer = &H400
    Private Const UM_PACKETS_AVAILABLE As Integer = 1

    Private mqOut As P2PMessageQueue
    Private mqIn As P2PMessageQueue
    Private Packets As New Queue(Of Byte())
    Private RxThreadRunning As Boolean
    Private thRx As Thread

    Private disposed As Boolean = False

    ''' <summary>Handles window messages pass or post to this class</summary>
    ''' <param name="m">Message structure</param>
    ''' <remarks>this es4entially runs on the main thread of the application
    ''' perviding a sort of background delegation mechanism</remarks>
    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        Dim data() As Byte
        Select Case m.Msg

            Case WM_USER + UM_PACKETS_AVAILABLE
                ' The lock is released before each event, so the rx thread can enqueue while
                ' handlers run.
                While Packets.Count > 0
                    mtx.WaitOne()
                    data = Packets.Dequeue()
                    mtx.ReleaseMutex()
                    RaiseEvent OnPacket(data)
                End While

        End Select
    End Sub

    ''' <summary>Thread entry point serving as message queue to capture all data read
    ''' and send a message to the main application thread for event dispatching</summary>
    ''' <remarks>this thread runs as long as it is not stopped and calls READ on the pipe
    ''' binding to this side of the message channel with a timeout of 500 ms</remarks>
    Private Sub RxThread()

        'read loop
        Dim data(HBD_MAX_RX_BLOCK_SIZE - 1) As Byte
        Dim msgIn As New OpenNETCF.WindowsCE.Messaging.Message
        While RxThreadRunning

            Dim res As ReadWriteResult = ReadWriteResult.Aborted

            ' pass reference to byte array to underlaying pipe
            Do
                ' The 500 ms timeout lets the loop see RxThreadRunning go false, which bounds the
                ' wait in Dispose.
                res = mqIn.Receive(msgIn, New TimeSpan(0, 0, 0, 0, 500))
            Loop While (res = ReadWriteResult.Timeout) And RxThreadRunning

            ' notify main thread of packet arrival
            If (RxThreadRunning) AndAlso (res <> ReadWriteResult.Aborted) Then
                If res = ReadWriteResult.Success Then
                    mtx.WaitOne()
                    Packets.Enqueue(msgIn.MessageBytes)
                    mtx.ReleaseMutex()
                End If
                ' receive remaining messages first (with no OnPacket)
                If (mqIn.MessagesInQueueNow > 0 And RxThreadRunning) Then Continue While
            End If

            If Not RxThreadRunning Then Exit While

            ' send an asynchronous message to the main thread
            If res = ReadWriteResult.Success Then
                Dim m As New Microsoft.WindowsCE.Forms.Message
                m.HWnd = Hwnd
                m.Msg = WM_USER + UM_PACKETS_AVAILABLE
                'no IP message delivery here, because running in other thread!
                MessageWindow.PostMessage(m)
            End If

        End While

    End Sub

    ''' <summary>Try to transmit a data packet. This method does not wait if the queue is full
    ''' or no active reader thread is found. Shall the method
    ''' return False the packet may be sent again by the caller sometime later.</summary>
    ''' <param name="Data">Binary data to be written into the transmit queue</param>
    ''' <returns>True if packet was transferred completely, False otherwise</returns>
    Public Function SendPacket(ByVal Data As Byte()) As Boolean

        SendPacket = True

        'precheck packet length
        If ((Data.Length > 0) And (Data.Length <= HBD_MAX_TX_BLOCK_SIZE)) Then

            ' try to send a packet, but quit if message bus isn't present
            Dim result As ReadWriteResult = mqOut.Send(New OpenNETCF.WindowsCE.Messaging.Message(Data, False), 0)
            System.Threading.Thread.Sleep(0)
            If (result <> ReadWriteResult.Success) Then SendPacket = False

        Else
            SendPacket = False  'incorrect packet size
        End If

    End Function

    ''' <summary>Init new instance of the message channel connection</summary>
    Public Sub New()

        'init receive Queue
        mqIn = New P2PMessageQueue(True, "HIDBrailleDeviceIn", HBD_MAX_RX_BLOCK_SIZE, 8)

        'init transmit Queue
        mqOut = New P2PMessageQueue(False, "HIDBrailleDeviceOut", HBD_MAX_TX_BLOCK_SIZE, 8)

        'start transmission thread
        thRx = New Thread(AddressOf Me.RxThread)
        thRx.IsBackground = True
        ' Raised priority keeps incoming data drained ahead of normal-priority work.
        thRx.Priority = ThreadPriority.AboveNormal
        RxThreadRunning = True
        thRx.Start()

    End Sub

    ''' <summary>Release resources held by this instance</summary>
    Public Sub Dispose()
        If Not disposed Then
            'stop the rx thread and wait for termination
            RxThreadRunning = False
            ' Joins before the queues close, so the thread is not inside Receive when they shut.
            ' This can take up to one 500 ms timeout.
            thRx.Join()

            'close/deallocate message queues
            mqOut.Close()
            mqIn.Close()

            'clean up resources
            mqIn = Nothing
            mqOut = Nothing
            disposed = True
            MyBase.Dispose()
            ' Cleanup has already run, so the finalizer is skipped.
            GC.SuppressFinalize(Me)
        End If
    End Sub

End Class
