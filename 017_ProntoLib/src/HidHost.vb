' Tracks HID devices reported by a device manager and gives access to each device's reports.
' HidHost writes 16-byte requests to a named point-to-point queue. It receives device-change
' notifications as a registered window message and device descriptions as WM_COPYDATA, keeps
' attached devices in a dictionary keyed by device handle, and raises attach and detach events.
' Each HidDevice copies its description out of the driver buffer, and Open attaches it to the
' driver's input, output and feature queues by handle. A background thread moves input reports
' into a locked queue and posts a window message, so OnInput is raised on the window's own thread.
Imports OpenNETCF.WindowsCE.Messaging
Imports System.Runtime.InteropServices

''' <summary>
''' Derives from MessageWindow so that its Hwnd can be sent to the device manager in every request
''' as the address for notifications and WM_COPYDATA replies.
''' </summary>
Public Class HidHost
    Inherits Microsoft.WindowsCE.Forms.MessageWindow

    Private disposed As Boolean = False
    ' HidHost.DLL private definitions
    Const HID_DEV_MANAGER_MSG_QUEUE As String = "HID_DEV_MANAGER_MQ"
    ''' <summary>
    ''' Write end of the device manager's request queue; every outgoing request goes through
    ''' PostClientMsg.
    ''' </summary>
    Dim mqDevMan As P2PMessageQueue
    Const HM_DEV_CHANGE_STR As String = "HM_DEVICE_CHANGE"
    ''' <summary>
    ''' A registered message gets the same value in every process that registers the same string, so
    ''' WndProc can recognise the manager's notifications; it is an instance field because the value
    ''' is only known at run time.
    ''' </summary>
    Dim HM_DEV_CHANGE As Integer = RegisterWindowMessage(HM_DEV_CHANGE_STR)
    ''' <summary>
    ''' HM_DEV_ARRIVAL and HM_DEV_REMOVAL are the WParam values of HM_DEV_CHANGE; LParam carries the
    ''' device handle.
    ''' </summary>
    Const HM_DEV_ARRIVAL As Integer = &H1
    Const HM_DEV_REMOVAL As Integer = &H0
    ''' <summary>
    ''' Request codes written into ClientMsg.Msg.
    ''' </summary>
    Const HM_REQ_ALL_DEVICES As Integer = &H1
    Const HM_REQ_DEVICE_INFO As Integer = &H2
    Private Declare Function RegisterWindowMessage Lib "coredll" (ByVal MessageName As String) As Integer
    Private Class ClientMsg
        Public ClientHandle As Integer
        Public Msg As Integer
        Public Param1 As Integer
        Public Param2 As Integer

        ''' <summary>
        ''' Lays the four fields out back to back in BitConverter's byte order: handle at offset 0,
        ''' Msg at 4, Param1 at 8, Param2 at 12. These 16 bytes equal the maximum message length the
        ''' queue is created with in New.
        ''' </summary>
        Public Function ToBytes() As Byte()
            Dim Bytes(15) As Byte
            Array.Copy(BitConverter.GetBytes(ClientHandle), 0, Bytes, 0, 4)
            Array.Copy(BitConverter.GetBytes(Msg), 0, Bytes, 4, 4)
            Array.Copy(BitConverter.GetBytes(Param1), 0, Bytes, 8, 4)
            Array.Copy(BitConverter.GetBytes(Param2), 0, Bytes, 12, 4)
            Return Bytes
        End Function
    End Class
    ' HidHost.DLL exported definitions
    Const WM_COPYDATA As Integer = &H4A
    Const HM_DEVICE_INFO As Integer = &H101
    ''' <summary>
    ''' Mirrors the native COPYDATASTRUCT; field order and sizes must stay as they are for
    ''' PtrToStructure to read it.
    ''' </summary>
    Private Structure COPYDATASTRUCT
        Dim dwData As Integer
        Dim cbData As Integer
        Dim lpData As IntPtr
    End Structure

    ''' <summary>
    ''' Keyed by HidDevice.Handle, which is the same value the manager sends as LParam when a device
    ''' is removed.
    ''' </summary>
    Private iDevices As Dictionary(Of IntPtr, HidDevice)

    Private Sub ProcessDriverMsg(ByVal Msg As Integer, ByVal Size As Integer, ByVal Data As IntPtr)
        Select Case Msg
            Case HM_DEVICE_INFO
                ' The device is built before anything else so that it copies its fields while the
                ' WM_COPYDATA buffer is still valid.
                Dim Device As HidDevice = New HidDevice(Data)
                ' If a device with the same handle is already present, Add throws, the exception
                ' is swallowed and no second attach event is raised.
                Try
                    iDevices.Add(Device.Handle, Device)
                    RaiseEvent OnDeviceAttach(Device)
                Catch err As Exception
                End Try
        End Select
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        Select Case m.Msg
            Case HM_DEV_CHANGE
                Select Case m.WParam.ToInt32
                    Case HM_DEV_ARRIVAL
                        ' An arrival does not carry the description, so the manager is asked for
                        ' it by handle; the answer comes back later as WM_COPYDATA.
                        PostClientMsg(HM_REQ_DEVICE_INFO, m.LParam.ToInt32, 0)
                    Case HM_DEV_REMOVAL
                        ' A handle that is not in the dictionary throws KeyNotFoundException,
                        ' which is swallowed, so no detach event is raised.
                        Try
                            Dim Device As HidDevice = iDevices(m.LParam)
                            iDevices.Remove(m.LParam)
                            RaiseEvent OnDeviceDetach(Device)
                        Catch err As Exception
                        End Try
                End Select
            Case WM_COPYDATA
                ' LParam points to a COPYDATASTRUCT that is only valid while this message is being
                ' handled.
                Dim CopyData As COPYDATASTRUCT = Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT))
                ProcessDriverMsg(CopyData.dwData, CopyData.cbData, CopyData.lpData)
        End Select
    End Sub

    Private Sub PostClientMsg(ByVal Msg As Integer, ByVal Param1 As Integer, ByVal Param2 As Integer)
        ' The queue holds at most 8 messages. When it is full, or when nobody has it open for
        ' reading, the request is dropped instead of waiting.
        If Me.mqDevMan.MessagesInQueueNow < 8 Then
            Dim ClientMsg As New ClientMsg
            ' Tells the manager which window should receive the reply.
            ClientMsg.ClientHandle = Hwnd.ToInt32
            ClientMsg.Msg = Msg
            ClientMsg.Param1 = Param1
            ClientMsg.Param2 = Param2
            If Me.mqDevMan.CurrentReaders > 0 Then
                mqDevMan.Send(New Message(ClientMsg.ToBytes, False))
            End If
        End If
    End Sub

    Public Event OnDeviceAttach(ByVal Device As HidDevice)
    Public Event OnDeviceDetach(ByVal Device As HidDevice)

    Public ReadOnly Property Devices() As HidDevice()
        Get
            ' With no devices the upper bound is -1, which gives an empty array. The result is a
            ' snapshot in dictionary enumeration order and does not follow later attaches or
            ' detaches.
            Dim iDeviceList(iDevices.Count - 1) As HidDevice
            Dim Index As Integer = 0
            For Each Item As HidDevice In iDevices.Values
                iDeviceList(Index) = Item
                Index += 1
            Next
            Return iDeviceList
        End Get
    End Property

    Sub New()
        MyBase.New()
        Dim Created As Boolean = False
        ' Opens or creates the queue for writing, with 16-byte messages and room for 8 of them;
        ' whether it was newly created is not used.
        mqDevMan = New P2PMessageQueue(False, HID_DEV_MANAGER_MSG_QUEUE, 16, 8, Created)
        iDevices = New Dictionary(Of IntPtr, HidDevice)
        ' Asks for every current device; any replies are handled by WndProc like single-device
        ' answers.
        PostClientMsg(HM_REQ_ALL_DEVICES, 0, 0)
    End Sub

    ''' <summary>
    ''' Because this Shadows the base method, it only runs when called through a HidHost reference.
    ''' The flag makes repeated calls do nothing. Devices are closed but remain in the dictionary.
    ''' </summary>
    Public Shadows Sub Dispose()
        If Not Me.disposed Then
            ' Close all attacched Hid devices
            For Each Item As HidDevice In Devices
                Item.Close()
            Next
            mqDevMan.Close()
            MyBase.Dispose()
            Me.disposed = True
        End If
        GC.SuppressFinalize(Me)
    End Sub

    Public Class HidHostException
        Inherits Exception

        Friend Sub New(ByVal ErrorCode As Integer, ByVal Message As String)
            MyBase.New(Message)
            ' The HResult is built as &H87000000 Or n, where n (1 to 7) identifies the failing
            ' check.
            HResult = ErrorCode
        End Sub
    End Class

    ''' <summary>
    ''' Also a MessageWindow, so the reader thread can post to it and OnInput runs on the thread
    ''' that owns the window.
    ''' </summary>
    Public Class HidDevice
        Inherits Microsoft.WindowsCE.Forms.MessageWindow
        ' HidDevice private declarations
        Private opened As Boolean = False
        Private iHandle As Integer
        Private iManufacturer As String
        Private iProduct As String
        Private iSerialNumber As String
        Private iUsagePage As Integer
        Private iUsage As Integer
        Private InputReportByteLength As Integer
        Private OutputReportByteLength As Integer
        Private FeatureReportByteLength As Integer
        ''' <summary>
        ''' dwOwner is the owning process handle, and hmqIn, hmqOut and hmqFIn are queue handles in
        ''' that process, all taken from the driver's description and used by Open.
        ''' </summary>
        Private dwOwner As Integer
        Private hmqIn As Integer
        Private hmqOut As Integer
        Private hmqFIn As Integer
        Private mqIn As P2PMessageQueue
        Private mqOut As P2PMessageQueue
        Private mqFIn As P2PMessageQueue
        Private mqFeatIn As P2PMessageQueue
        Private thIn As Threading.Thread
        Private evInTerminate As IntPtr
        Const WM_USER As Integer = &H400
        Const UM_INPUT_AVAILABLE As Integer = 1
        ''' <summary>
        ''' Shared by InProc and WndProc; every access locks on the queue object itself.
        ''' </summary>
        Private input_queue As Queue(Of Byte())
        ''' <summary>
        ''' The first byte of every message written to mqOut selects the request type.
        ''' </summary>
        Private Enum OutMsgType As Byte
            OMT_RESERVED
            OMT_OUTPUT
            OMT_SET_FEATURE
            OMT_GET_FEATURE
        End Enum
        Sub InProc()
            Dim Message As New Message
            Dim [Handles](1) As Integer
            Dim pHandles As Integer()
            Dim Result As ReadWriteResult
            ' Index 0 is the input queue and index 1 is the terminate event, so the wait result
            ' minus WAIT_OBJECT_0 tells which one fired.
            [Handles](0) = mqIn.Handle.ToInt32
            [Handles](1) = evInTerminate.ToInt32
            pHandles = [Handles]
            While True
                ' bWaitAll is 0, so the wait returns as soon as either handle is signalled.
                Select Case WaitForMultipleObjects(2, pHandles, 0, INFINITE)
                    Case WAIT_OBJECT_0 + 0
                        ' mqIn signaled
                        Result = mqIn.Receive(Message, 0)
                        Select Case Result
                            Case ReadWriteResult.Success
                                SyncLock input_queue
                                    input_queue.Enqueue(Message.MessageBytes)
                                End SyncLock
                                Dim Msg As Microsoft.WindowsCE.Forms.Message
                                Msg.HWnd = Hwnd
                                Msg.Msg = WM_USER + UM_INPUT_AVAILABLE
                                ' Posting rather than raising OnInput here moves the event onto
                                ' the window's thread.
                                PostMessage(Msg)
                            ' A BufferFail result keeps the loop running and goes back to waiting.
                            Case ReadWriteResult.BufferFail
                            Case Else
                                Exit While
                        End Select
                    Case WAIT_OBJECT_0 + 1
                        ' evInTerminate signaled -> terminate
                        Exit While
                    Case Else
                        ' the wait failed: Close has closed the handles already -> terminate
                        Exit While
                End Select
            End While
        End Sub

        ' HidDevice exported declarations
        Public Event OnInput(ByVal ReportID As Byte, ByVal Report As Byte())

        ''' <summary>
        ''' When the values are equal, Value2 is returned.
        ''' </summary>
        Private Function Max(Of T As IComparable)(ByVal Value1 As T, ByVal Value2 As T) As T
            ' Returns maximal value from values
            If Value1.CompareTo(Value2) > 0 Then
                Return Value1
            Else
                Return Value2
            End If
        End Function

        Public Sub SendOutput(ByVal ReportID As Byte, ByVal Report As Byte())
            Const HeaderSize As Integer = 1
            Const hidHostEBase As Integer = &H87000000
            If opened Then
                ' The length limit counts the report ID byte. For example, OutputReportByteLength
                ' 9 allows 8 data bytes, giving a 10-byte message: type, ID, then the data.
                If Report.Length > OutputReportByteLength - HeaderSize Then Throw New HidHostException(&H3 Or hidHostEBase, "Invalid report length")
                Dim DataMsg As Message
                ' When mqOut was not opened, the call returns without sending and without an
                ' error.
                If mqOut IsNot Nothing Then
                    Dim ReadWriteResult As ReadWriteResult
                    Dim ByteMsg(Report.Length + HeaderSize) As Byte
                    ByteMsg(0) = OutMsgType.OMT_OUTPUT
                    ByteMsg(1) = ReportID
                    Array.Copy(Report, 0, ByteMsg, 2, Report.Length)
                    DataMsg = New Message(ByteMsg)
                    ' A zero timeout makes a full queue fail at once, with code 4.
                    ReadWriteResult = mqOut.Send(DataMsg, 0)
                    If ReadWriteResult <> ReadWriteResult.Success Then
                        Throw New HidHostException(&H4 Or hidHostEBase, "Cannot write report")
                    End If
                End If
            Else
                Throw New HidHostException(&H2 Or hidHostEBase, "Device not opened")
            End If
        End Sub

        Public Sub SetFeature(ByVal ReportID As Byte, ByVal Report As Byte())
            Const HeaderSize As Integer = 1
            Const hidHostEBase As Integer = &H87000000
            If opened Then
                ' Same layout and limit as SendOutput, measured against FeatureReportByteLength.
                If Report.Length > FeatureReportByteLength - HeaderSize Then Throw New HidHostException(&H3 Or hidHostEBase, "Invalid report length")
                Dim DataMsg As Message
                If mqOut IsNot Nothing Then
                    Dim ReadWriteResult As ReadWriteResult
                    Dim ByteMsg(Report.Length + HeaderSize) As Byte
                    ByteMsg(0) = OutMsgType.OMT_SET_FEATURE
                    ByteMsg(1) = ReportID
                    Array.Copy(Report, 0, ByteMsg, 2, Report.Length)
                    DataMsg = New Message(ByteMsg)
                    ReadWriteResult = mqOut.Send(DataMsg, 0)
                    If ReadWriteResult <> ReadWriteResult.Success Then
                        Throw New HidHostException(&H5 Or hidHostEBase, "Cannot set feature")
                    End If
                End If
            Else
                Throw New HidHostException(&H2 Or hidHostEBase, "Device not opened")
            End If
        End Sub

        Public Function GetFeature(ByVal ReportID As Byte) As Byte()
            Const HeaderSize As Integer = 2
            Const hidHostEBase As Integer = &H87000000
            If opened Then
                Dim Report(-1) As Byte
                If mqOut IsNot Nothing Then
                    ' The request is the full feature length; bytes after the type and ID stay
                    ' zero.
                    Dim ByteMsg(FeatureReportByteLength - 1) As Byte
                    ByteMsg(0) = OutMsgType.OMT_GET_FEATURE
                    ByteMsg(1) = ReportID
                    Dim DataMsg As New Message(ByteMsg)
                    Dim ReadWriteResult As ReadWriteResult
                    ' Discards replies left over from earlier requests that timed out, so the next
                    ' receive belongs to this request.
                    mqFIn.Purge()
                    ReadWriteResult = mqOut.Send(DataMsg)
                    If ReadWriteResult = ReadWriteResult.Success Then
                        ' Waits at most 100 ms for the driver's reply before throwing code 7.
                        ReadWriteResult = mqFIn.Receive(DataMsg, 100)
                        If ReadWriteResult = ReadWriteResult.Success Then
                            ByteMsg = DataMsg.MessageBytes
                            ReDim Report(ByteMsg.Length - HeaderSize)
                            Array.Copy(ByteMsg, 1, Report, 0, ByteMsg.Length - HeaderSize)
                        Else
                            Throw New HidHostException(&H7 Or hidHostEBase, "Cannot retreive feature report")
                        End If
                    Else
                        Throw New HidHostException(&H6 Or hidHostEBase, "Cannot request feature report")
                    End If
                End If
                ' When mqOut was not opened, the empty array is returned.
                Return Report
            Else
                Throw New HidHostException(&H2 Or hidHostEBase, "Device not opened")
            End If
        End Function

        Public ReadOnly Property Manufacturer() As String
            Get
                Return iManufacturer
            End Get
        End Property
        Public ReadOnly Property Product() As String
            Get
                Return iProduct
            End Get
        End Property
        Public ReadOnly Property SerialNumber() As String
            Get
                Return iSerialNumber
            End Get
        End Property
        Public ReadOnly Property UsagePage() As Integer
            Get
                Return iUsagePage
            End Get
        End Property
        Public ReadOnly Property Usage() As Integer
            Get
                Return iUsage
            End Get
        End Property
        Public ReadOnly Property Handle() As IntPtr
            Get
                ' Gives the same value that HidHost uses as its dictionary key.
                Dim Result As New IntPtr(iHandle)
                Return Result
            End Get
        End Property

        Public Overrides Function ToString() As String
            ' Usage page and usage are shown in unpadded uppercase hex; for example, a usage page
            ' of 12 becomes "C".
            Return iManufacturer + "," + iProduct + "," + iSerialNumber + "," + iUsagePage.ToString("X") + "," + iUsage.ToString("X")
        End Function

        Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
            Select Case m.Msg
                ' Each posted message drains every queued buffer, so later posts may find the
                ' queue empty. Handlers run while the lock is held, so InProc's Enqueue waits
                ' until they return. Byte 0 is the report ID and the rest is the report; a 1-byte
                ' buffer gives an empty report.
                Case WM_USER + UM_INPUT_AVAILABLE
                    SyncLock input_queue
                        Do While input_queue.Count > 0
                            Dim InBuffer As Byte() = input_queue.Dequeue
                            Dim Report(InBuffer.Length - 2) As Byte
                            Array.Copy(InBuffer, 1, Report, 0, Report.Length)
                            RaiseEvent OnInput(InBuffer(0), Report)
                        Loop
                    End SyncLock
            End Select
        End Sub

        ''' <summary>
        ''' As an Integer this is -1, which the wait call receives as 0xFFFFFFFF, meaning no
        ''' timeout.
        ''' </summary>
        Private Const INFINITE As Integer = &HFFFFFFFF
        Private Const WAIT_OBJECT_0 As Integer = 0

        Private Const EVENT_PULSE As Integer = 1
        Private Const EVENT_RESET As Integer = 2
        Private Const EVENT_SET As Integer = 3
        Private Declare Function WaitForSingleObject Lib "coredll" (ByVal hHandle As IntPtr, ByVal dwMilliseconds As Integer) As Integer
        Private Declare Function WaitForMultipleObjects Lib "coredll" (ByVal nCount As Integer, ByVal lpHandles() As Integer, ByVal bWaitAll As Integer, ByVal dwMilliseconds As Integer) As Integer
        Private Declare Function CreateEvent Lib "coredll" (ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As Integer) As IntPtr
        Private Declare Function EventModify Lib "coredll" (ByVal hEvent As IntPtr, ByVal func As Integer) As Integer
        Private Declare Function CloseHandle Lib "coredll" (ByVal Handle As IntPtr) As Integer
        ''' <summary>
        ''' The input queue is opened with read access and the output queue with write access.
        ''' </summary>
        Public Sub Open()
            If Not opened Then
                'Open IO
                If (hmqIn <> 0) AndAlso (InputReportByteLength > 0) Then
                    mqIn = P2PMessageQueue.OpenExisting(True, New IntPtr(dwOwner), New IntPtr(hmqIn))
                    ' The count includes this handle, so more than one reader means another client
                    ' already holds the device.
                    If mqIn.CurrentReaders > 1 Then
                        mqIn.Close()
                        Throw New HidHostException(&H1 Or &H87000000, "Device in use")
                    End If
                    input_queue = New Queue(Of Byte())
                    ' Auto-reset, initially unsignaled, unnamed. Setting it is the only way
                    ' InProc ends other than a receive or wait failure.
                    evInTerminate = CreateEvent(0, 0, 0, 0)
                    thIn = New Threading.Thread(AddressOf InProc)
                    thIn.IsBackground = True ' Terminate in background when application exited
                    thIn.Priority = Threading.ThreadPriority.Highest
                    ' mqOut carries output reports and feature requests alike, so it is opened if
                    ' either length is non-zero.
                    If Max(OutputReportByteLength, FeatureReportByteLength) > 0 Then mqOut = P2PMessageQueue.OpenExisting(False, New IntPtr(dwOwner), New IntPtr(hmqOut))
                    If (FeatureReportByteLength > 0) Then mqFIn = P2PMessageQueue.OpenExisting(True, New IntPtr(dwOwner), New IntPtr(hmqFIn))
                End If
                'Start threads
                If thIn IsNot Nothing Then
                    thIn.Start()
                    opened = True
                End If
            End If
        End Sub
        Public Sub Close()
            If opened Then
                ' Closing the queue before setting the event lets either action end InProc's wait;
                ' clearing input_queue drops reports not yet delivered.
                mqIn.Close()
                EventModify(evInTerminate, EVENT_SET)
                CloseHandle(evInTerminate)
                input_queue.Clear()
                opened = False
            End If
        End Sub
        ''' <summary>
        ''' Reads the description at fixed offsets. The three strings are null-terminated UTF-16 at
        ''' 0x50-byte spacing, followed by 16-bit fields from 0xF4 and 32-bit handles from 0x100.
        ''' </summary>
        Friend Sub New(ByVal HidDevInfo As IntPtr)
            MyBase.New()
            Dim Ptr As Long
            Ptr = HidDevInfo.ToInt64
            iHandle = Marshal.ReadInt32(New IntPtr(Ptr), 0)
            iManufacturer = Marshal.PtrToStringUni(New IntPtr(Ptr + &H4))
            iProduct = Marshal.PtrToStringUni(New IntPtr(Ptr + &H54))
            iSerialNumber = Marshal.PtrToStringUni(New IntPtr(Ptr + &HA4))
            ' The mask turns the sign-extended short into its unsigned value; for example, 0x8000
            ' is read as -32768 and becomes 32768.
            iUsagePage = Marshal.ReadInt16(New IntPtr(Ptr + &HF4)) And &HFFFF
            iUsage = Marshal.ReadInt16(New IntPtr(Ptr + &HF6)) And &HFFFF
            InputReportByteLength = Marshal.ReadInt16(New IntPtr(Ptr + &HF8)) And &HFFFF
            OutputReportByteLength = Marshal.ReadInt16(New IntPtr(Ptr + &HFA)) And &HFFFF
            FeatureReportByteLength = Marshal.ReadInt16(New IntPtr(Ptr + &HFC)) And &HFFFF
            ' Inputs & outputs
            dwOwner = Marshal.ReadInt32(New IntPtr(Ptr + &H100))
            hmqIn = Marshal.ReadInt32(New IntPtr(Ptr + &H104))
            hmqOut = Marshal.ReadInt32(New IntPtr(Ptr + &H108))
            hmqFIn = Marshal.ReadInt32(New IntPtr(Ptr + &H10C))
        End Sub
    End Class
End Class
