Imports Microsoft.WindowsCE.Forms
Imports OpenNETCF.WindowsCE.Messaging
Imports System.Threading
Imports System.Text

Public Class USB

    Private Declare Sub USBHInitialize Lib "ProntoHelpers.dll" ()
    Private Declare Sub USBHTerminate Lib "ProntoHelpers.dll" ()
    Private Declare Function USBHChangeCurrentClient Lib "ProntoHelpers.dll" (ByVal NewClient As String) As Integer
    Private Declare Function USBHChangeCurrentClientEx Lib "ProntoHelpers.dll" (ByVal NewClient As String, ByVal ForceChange As Integer) As Integer
    Private Declare Function USBHGetCurrentClient Lib "ProntoHelpers.dll" (ByVal ClientName As StringBuilder, ByVal ClientNameMaxLen As Integer) As Integer

    Private Shared disposed As Boolean = False

    Public Shared Function ChangeFunction(ByVal Name As String, Optional ByVal ForceChange As Boolean = False) As Boolean
        ' True reaches the DLL as -1 and False as 0. Any nonzero result counts as success.
        Return USBHChangeCurrentClientEx(Name, ForceChange) <> 0
    End Function

    Public Shared Function GetCurrentClient(ByRef ClientName As String) As Boolean
        ' The native call may write at most the buffer's capacity of 500 characters, so longer
        ' names come back cut short.
        Dim sb As New StringBuilder(500)
        Dim result As Boolean
        result = USBHGetCurrentClient(sb, sb.Capacity) <> 0
        ClientName = sb.ToString()
        Return result
    End Function

    ''' <summary>
    ''' Runs once, before the first use of any shared member, so the DLL is set up before any call
    ''' into it.
    ''' </summary>
    Shared Sub New()
        'setup USB function manager
        USBHInitialize()
    End Sub

    ''' <summary>
    ''' Dispose is shared, so once it has run the DLL stays terminated for the whole process. The
    ''' shared constructor never runs again.
    ''' </summary>
    Public Shared Sub Dispose()
        If Not disposed Then
            'Release resources held by USB function manager DLL
            USBHTerminate()
            disposed = True
        End If
    End Sub

    Protected Overrides Sub Finalize()
        Dispose()
        MyBase.Finalize()
    End Sub

End Class

''' <summary>
''' Implements the HID communication class for the HID device classes
''' </summary>
''' <remarks>this class implements a higher level of abstraction for
''' anonymous piped used by the HID device implementation
''' </remarks>
Public Class HIDDataChannel
    Inherits MessageWindow

    ''' Data available event
    Public Event OnPacket(ByVal Data() As Byte)
    ''' IO error event
    Public Event OnError(ByVal ErrorCode As Integer)

    ''' <summary>
    ''' Block layout: byte 0 is the used length, bytes 1-4 are the little-endian packet length,
    ''' bytes 5-63 are payload.
    ''' </summary>
    Private Const BLOCK_SIZE As Integer = 64
    ''' <summary>
    ''' 64 minus 1 length byte minus 4 packet-length bytes leaves 59 payload bytes.
    ''' </summary>
    Private Const PAYLOAD_SIZE As Integer = 59
    Private Const WM_USER As Integer = &H400
    Private Const UM_PACKET_AVAILABLE As Integer = 1

    ' Transmit members
    Private DataOut(BLOCK_SIZE - 1) As Byte
    Private mqOut As P2PMessageQueue
    Private msgOut As OpenNETCF.WindowsCE.Messaging.Message

    ' Receive members
    Private DataIn(BLOCK_SIZE - 1) As Byte
    Private mqIn As P2PMessageQueue
    Private msgIn As OpenNETCF.WindowsCE.Messaging.Message
    Private Packets As New Queue(Of Byte())
    ''' <summary>
    ''' Shared, so the packet queues of all channels lock on this one mutex.
    ''' </summary>
    Private Shared mtx As New Mutex()
    Private RxThreadRunning As Boolean
    Private disposed As Boolean = False

    Private Declare Sub wprintf Lib "coredll" (ByVal BSTR As String)

    ''' <summary>Handles window messages pass or post to this class</summary>
    ''' <param name="m">Message structure</param>
    ''' <remarks>this es4entially runs on the main thread of the application
    ''' perviding a sort of background delegation mechanism</remarks>
    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        Select Case m.Msg

            Case WM_USER + UM_PACKET_AVAILABLE
                ' The mutex stays held while handlers run, so the rx thread blocks on its next
                ' enqueue until every queued packet is handled.
                mtx.WaitOne()
                While Packets.Count > 0
                    Dim data() As Byte = Packets.Dequeue()
                    RaiseEvent OnPacket(data)
                End While
                mtx.ReleaseMutex()

        End Select
    End Sub

    ''' <summary>Convert a Int32 value into a byte array</summary>
    ''' <param name="Value">The value to be converted</param>
    ''' <returns>Four bytes in LE format standing for the Int32 value</returns>
    Private Function Int32ToByteArray(ByVal Value As Int32) As Byte()
        ' Static, so each call overwrites and returns the same array. Callers must copy it before
        ' calling again.
        Static bb(3) As Byte
        bb(0) = CByte(Value And &HFF)
        bb(1) = CByte((Value >> 8) And &HFF)
        bb(2) = CByte((Value >> 16) And &HFF)
        bb(3) = CByte((Value >> 24) And &HFF)
        Return bb
    End Function

    ''' <summary>Send the given data asynchronously</summary>
    ''' <param name="Data">The data to be sent</param>
    ''' <returns>True if the data could be transmitted completely correct, False otherwise</returns>
    ''' <remarks>the Cal transport sends data in blocks of 64 bytes (padded) with the first
    ''' block containing the number of payload bytes in the packet</remarks>
    Public Function Send(ByVal Data() As Byte) As Boolean

        Send = True

        'calculate the number of blocks required for payload
        If (Data.Length > 0) Then

            ' Integer division, with one extra loop pass for the remainder. 120 bytes gives 2 and
            ' sends 59+59+2. 118 bytes also gives 2, and the third pass exits on RemainingData.
            Dim NumBlocks As Integer = Data.Length \ PAYLOAD_SIZE
            Dim RemainingData As Integer = Data.Length

            ' With no reader attached nothing is sent.
            If (mqOut.CurrentReaders > 0) Then

                Dim i As Integer
                For i = 0 To NumBlocks

                    ' trim output block size
                    If RemainingData <= 0 Then Exit For

                    ' for the first block, place packet length in front
                    If i = 0 Then
                        ' Only the first block carries the total length. The receiver takes a
                        ' nonzero length as the start of a new packet.
                        Array.Copy(Int32ToByteArray(RemainingData), 0, DataOut, 1, 4)
                    Else
                        ' Zero marks a continuation block.
                        Array.Copy(Int32ToByteArray(0), 0, DataOut, 1, 4)
                    End If

                    ' create padded blocks for bulk transmission
                    If RemainingData <= PAYLOAD_SIZE Then
                        ' Bytes past the payload keep the previous block's contents. The receiver
                        ' reads only as many bytes as byte 0 allows.
                        Array.Copy(Data, i * PAYLOAD_SIZE, DataOut, 5, RemainingData)
                        ' Counts the 4 length bytes as well. A 2-byte tail gives 6, and a full
                        ' block gives 59+4 = 63.
                        DataOut(0) = CByte(RemainingData + 4)
                        RemainingData = 0
                    Else
                        Array.Copy(Data, i * PAYLOAD_SIZE, DataOut, 5, PAYLOAD_SIZE)
                        DataOut(0) = BLOCK_SIZE - 1
                        RemainingData = RemainingData - PAYLOAD_SIZE
                    End If

                    ' try to send a packet, waiting for room while the reader drains the queue
                    ' (infinite timeout), but quit if message bus isn't present
                    Dim result As ReadWriteResult = mqOut.Send(msgOut, -1)
                    System.Threading.Thread.Sleep(0)

                    ' check for error condition when packet incomplete and stop any further transfers
                    If result <> ReadWriteResult.Success Then

                        ' so report and quit
                        RaiseEvent OnError(result)
                        ' Blocks sent earlier are not recalled, so the peer holds a partial packet
                        ' until the next header block arrives.
                        Send = False
                        Exit For

                    End If

                Next

            Else
                Send = False    'bus is not present
            End If
        Else
            Send = False        'nothing to send
        End If

    End Function

    ''' <summary>Thread entry point that acts as an fifo buffer for received bytes for this side of the
    ''' bus. This method may perform blocking I/O operations without delaying the main application. Received
    ''' data shall be signalled using window messaging and the main application thread shall be able to pick
    ''' up the reveived data with no further messaging activity and shall be signalized to do so.</summary>
    ''' <remarks>the Cal transport sends data in blocks of 64 bytes (padded) with the first
    ''' block containing the number of payload bytes in the packet</remarks>
    Private Sub RxThread()

        Dim Data(0) As Byte
        Dim RemainingData As Integer
        Dim PacketLength As Integer

        'as long as the rx thread is supposed to run
        While (RxThreadRunning)

            'wait for a packet to arrive (infinite timeout)
            Dim res As ReadWriteResult = mqIn.Receive(msgIn, -1)
            ' Leaves the loop without checking RxThreadRunning.
            If (res = ReadWriteResult.Aborted) Then
                Exit While
            ElseIf ((res = ReadWriteResult.Success) AndAlso (msgIn.MessageBytes(0) >= 5)) Then
                'process received data and check for header (first packet entry)
                Dim PLen As Integer = CInt(msgIn.MessageBytes(1)) And &HFF Or _
                    (CInt(msgIn.MessageBytes(2)) << 8) And &HFF00 Or _
                    (CInt(msgIn.MessageBytes(3)) << 16) And &HFF0000 Or _
                    (CInt(msgIn.MessageBytes(4)) << 24) And &HFF000000
                ' A positive length starts a new packet and drops any partial one.
                If (PLen > 0) Then
                    PacketLength = PLen
                    RemainingData = 0
                    Try
                        ' A new array is made per packet, so an array already enqueued is never
                        ' overwritten.
                        ReDim Data(PacketLength - 1)
                    Catch ex As OutOfMemoryException
                        ' If the packet is too large to allocate, it is dropped.
                        PacketLength = 0
                    End Try
                ElseIf (PLen < 0) Then
                    PacketLength = 0
                End If

                'handle content (payload not equal zero is required)
                If PacketLength <> 0 Then
                    ' Payload bytes in this block, for example 63 - 4 = 59.
                    Dim BlockLength As Integer = CInt(msgIn.MessageBytes(0)) - 4
                    ' Rejects a block that claims more than the message holds or more than the
                    ' packet has room for.
                    If (BlockLength <= msgIn.MessageBytes.Length - 5) AndAlso _
                        (BlockLength <= PacketLength - RemainingData) Then
                        Array.Copy(msgIn.MessageBytes, 5, Data, RemainingData, BlockLength)
                        RemainingData += BlockLength
                    Else
                        ' After an overrun, the following continuation blocks are ignored until
                        ' the next header.
                        PacketLength = 0
                    End If
                End If

                'finally check for completed packet and enqueue
                If (RemainingData = PacketLength) AndAlso (PacketLength <> 0) Then
                    mtx.WaitOne()
                    Packets.Enqueue(Data)
                    PacketLength = 0
                    mtx.ReleaseMutex()
                    Dim m As New Microsoft.WindowsCE.Forms.Message
                    m.HWnd = Hwnd
                    m.Msg = WM_USER + UM_PACKET_AVAILABLE
                    ' One post may cover several packets, since WndProc drains the whole queue.
                    MessageWindow.PostMessage(m)
                End If
            End If

        End While

    End Sub

    ''' <summary>Init new instance of the message channel connection</summary>
    Public Sub New()

        'init receive Queue
        mqIn = New P2PMessageQueue(True, "HIDDataChannelIn", BLOCK_SIZE, 16)
        msgIn = New OpenNETCF.WindowsCE.Messaging.Message(DataIn, False)

        'init transmit Queue
        mqOut = New P2PMessageQueue(False, "HIDDataChannelOut", BLOCK_SIZE, 16)
        msgOut = New OpenNETCF.WindowsCE.Messaging.Message(DataOut, False)

        'start transmission thread
        Dim RxThread As Thread = New Thread(AddressOf Me.RxThread)
        RxThread.IsBackground = True
        ' Set before Start so the loop does not exit at once.
        RxThreadRunning = True
        RxThread.Start()

    End Sub

    ''' <summary>Release resources held by this instance</summary>
    Public Sub Dispose()
        If Not disposed Then
            'stop the rx thread
            RxThreadRunning = False
            ' Dispose does not wait for the rx thread to end.
            msgOut = Nothing

            'close/deallocate message queues
            mqOut.Close()
            mqIn.Close()

            'clean up resources
            mqIn = Nothing
            disposed = True
            MyBase.Dispose()
        End If
    End Sub

    ''' <summary>Free resources before the instance is garbage collected</summary>
    Protected Overrides Sub Finalize()
        Dispose()
        MyBase.Finalize()
    End Sub

End Class
