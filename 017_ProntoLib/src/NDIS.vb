' Turns NDIS notifications read by a native helper into .NET events raised on the thread that owns
' this message window. The constructor creates an exit event and starts a background worker, which
' opens the helper's handles and then waits on the helper queue and the exit event together. For
' each queued notification, the worker fills one shared record, posts a private message to this
' window and blocks until WndProc has raised the matching event and released it. This means only
' one notification is in flight at a time. Dispose clears the running flag and signals the exit
' event, and the worker then closes that event and the helper handles.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports Microsoft.WindowsCE.Forms


''' <summary>
''' Because the class inherits MessageWindow, WndProc runs on the thread that created the instance,
''' as long as that thread pumps messages, so event handlers run there.
''' </summary>
Public Class NDIS
    Inherits MessageWindow

#Region "NDISUIO IOCTLS"
    Const IOCTL_NDISUIO_OPEN_DEVICE As Integer = &H120800
    Const IOCTL_NDISUIO_QUERY_OID_VALUE As Integer = &H120804
    Const IOCTL_NDISUIO_SET_ETHER_TYPE As Integer = &H120808
    Const IOCTL_NDISUIO_QUERY_BINDING As Integer = &H12080C
    Const IOCTL_NDISUIO_BIND_WAIT As Integer = &H120810
    Const IOCTL_NDISUIO_SET_OID_VALUE As Integer = &H120814
    Const IOCTL_NDISUIO_OPEN_WRITE_DEVICE As Integer = &H120818
    Const IOCTL_NDISUIO_REQUEST_NOTIFICATION As Integer = &H12081C
    Const IOCTL_NDISUIO_CANCEL_NOTIFICATION As Integer = &H120820
    Const IOCTL_NDISUIO_NIC_STATISTICS As Integer = &H120824
    Const IOCTL_CANCEL_READ As Integer = &H120828
    Const IOCTL_NDISUIO_NATIVEWIFI_STATISTICS As Integer = &H12082C
#End Region

#Region "NDIS IOCTLS"
    Const IOCTL_NDIS_POWER_RESUME As Integer = &H170022
    Const IOCTL_NDIS_REGISTER_ADAPTER As Integer = &H170026
    Const IOCTL_NDIS_DEREGISTER_ADAPTER As Integer = &H17002A
    Const IOCTL_NDIS_REBIND_ADAPTER As Integer = &H17002E
    Const IOCTL_NDIS_BIND_ADAPTER As Integer = &H170032
    Const IOCTL_NDIS_UNBIND_ADAPTER As Integer = &H170036
    Const IOCTL_NDIS_GET_ADAPTER_NAMES As Integer = &H17003A
    Const IOCTL_NDIS_GET_PROTOCOL_NAMES As Integer = &H17003E
    Const IOCTL_NDIS_GET_ADAPTER_BINDINGS As Integer = &H170042
    Const IOCTL_NDIS_LOAD_MINIPORT As Integer = &H170046
    Const IOCTL_NDIS_GET_VERSION As Integer = &H17004A
    Const IOCTL_NDIS_LOAD_RETAIL_LOGGER As Integer = &H17004E
    Const IOCTL_NDIS_UNLOAD_RETAIL_LOGGER As Integer = &H170052
#End Region

#Region "WIN32 Enums"
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    ''' <summary>
    ''' EVENT_SET is the EventModify function code that signals an event.
    ''' </summary>
    Private Const EVENT_SET As Integer = 3
    ''' <summary>
    ''' -1 has all bits set, which the wait calls read as "no timeout".
    ''' </summary>
    Private Const INFINITE As Integer = -1
#End Region

#Region "Windows messages"
    ''' <summary>
    ''' &amp;H400 is WM_USER, the first message number free for private use, so it cannot clash with
    ''' system messages sent to this window.
    ''' </summary>
    Private Const UM_NDIS_NOTIFICATIONS_AVAILABLE As Integer = &H400
#End Region

#Region "P/Invokes"

    Private Declare Function NDHInit Lib "ProntoHelpers" (ByRef NDISHandle As System.IntPtr, ByRef MQHandle As System.IntPtr) As Integer
    Private Declare Sub NDHTerminate Lib "ProntoHelpers" (ByVal NDISHandle As System.IntPtr, ByVal MQHandle As System.IntPtr)
    Private Declare Function NDHGetNextNotification Lib "ProntoHelpers" (ByVal MQHandle As System.IntPtr, ByRef NotificationType As Integer, _
                                                                ByVal DeviceName As Char(), ByRef Length As Integer) As Integer

    Private Declare Function CreateEvent Lib "coredll" Alias "CreateEvent" (ByVal lpEventAttributes As Integer, ByVal bManualReset As Integer, _
                                                                            ByVal bInitialState As Integer, ByVal lpName As Integer) As System.IntPtr
    Private Declare Function EventModify Lib "coredll" Alias "EventModify" (ByVal hEvent As System.IntPtr, ByVal func As Integer) As Integer
    Private Declare Function WaitForSingleObject Lib "coredll" Alias "WaitForSingleObject" (ByVal MQHandle As System.IntPtr, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function WaitForMultipleObjects Lib "coredll" (ByVal nCount As Integer, ByVal lpHandles As IntPtr(), ByVal fWaitAll As Integer, ByVal dwMilliseconds As Integer) As Integer
    Private Declare Function CloseHandle Lib "coredll" Alias "CloseHandle" (ByVal Handle As System.IntPtr) As Integer

#End Region


#Region "Private class NDISNotification"
    ''' <summary>
    ''' Each value is a single bit. WndProc matches exact values only, so a type carrying two bits,
    ''' such as &amp;H5, raises no event, though the worker is still released.
    ''' </summary>
    Private Enum NDISUIO_NOTIFICATIONS As Integer
        NDISUIO_NOTIFICATION_RESET_START = &H1
        NDISUIO_NOTIFICATION_RESET_END = &H2
        NDISUIO_NOTIFICATION_MEDIA_CONNECT = &H4
        NDISUIO_NOTIFICATION_MEDIA_DISCONNECT = &H8
        NDISUIO_NOTIFICATION_BIND = &H10
        NDISUIO_NOTIFICATION_UNBIND = &H20
        NDISUIO_NOTIFICATION_MEDIA_SPECIFIC_NOTIFICATION = &H40
        NDISUIO_NOTIFICATION_WW_ASYNC_RESPONSE = &H80
        NDISUIO_NOTIFICATION_WW_INDICATION = &H100
        NDISUIO_NOTIFICATION_DEVICE_POWER_UP = &H200
        NDISUIO_NOTIFICATION_DEVICE_POWER_DOWN = &H400
    End Enum

    ''' <summary>
    ''' One instance is shared by both threads; the worker never rewrites it while WndProc reads it,
    ''' because the worker blocks on mtx between posting and its next write.
    ''' </summary>
    Private Class NDISNotification
        Public NotificationType As NDISUIO_NOTIFICATIONS
        Public AdapterName As String
    End Class
#End Region

#Region "Public Events"
    Public Event OnResetStart(ByVal DeviceName As String)
    Public Event OnResetEnd(ByVal DeviceName As String)
    Public Event OnMediaConnect(ByVal DeviceName As String)
    Public Event OnMediaDisconnect(ByVal DeviceName As String)
    Public Event OnBind(ByVal DeviceName As String)
    Public Event OnUnbind(ByVal DeviceName As String)
    Public Event OnMediaSpecificNotification(ByVal DeviceName As String)
    Public Event OnWWAsyncResponse(ByVal DeviceName As String)
    Public Event OnWWIndication(ByVal DeviceName As String)
    Public Event OnDevicePowerUp(ByVal DeviceName As String)
    Public Event OnDevicePowerDown(ByVal DeviceName As String)
#End Region

#Region "Private members"
    Private NDISHandle As System.IntPtr
    Private MQHandle As System.IntPtr
    ''' <summary>
    ''' Auto-reset Win32 event (manual reset 0, initial state 0) that Dispose signals to wake the
    ''' worker.
    ''' </summary>
    Private evExitNTL As System.IntPtr
    ''' <summary>
    ''' The worker reads this after each wake; once Dispose sets it False, the loop ends even if
    ''' notifications are still queued.
    ''' </summary>
    Private NTRunning As Boolean = True

    Private disposed As Boolean = False
    Private curr_notification As New NDISNotification
    ''' <summary>
    ''' Handshake between the threads: WndProc sets it after raising an event, which lets the worker
    ''' fetch the next notification; being auto-reset, each Set releases exactly one WaitOne.
    ''' </summary>
    Private mtx As New AutoResetEvent(False)

#End Region

#Region "Public methods"

#Region "ProcessNotifications"
    ''' <summary>
    ''' Runs on the worker thread and drains the helper queue until NDHGetNextNotification returns
    ''' 0, handing each notification to the window's thread and waiting for it to be handled before
    ''' reading the next.
    ''' </summary>
    Public Sub ProcessNotifications()

        If disposed Then Return

        ' VB array bounds are inclusive, so this holds 129 chars, while only 128 are offered to
        ' the helper.
        Dim DeviceName(128) As Char
        Dim Length As Integer = 128

        Dim NotificationType As Integer
        ' Length goes in as the buffer capacity and comes back as the name length in chars; if 6
        ' comes back, the first six chars form the name.
        While NDHGetNextNotification(MQHandle, NotificationType, DeviceName, Length) <> 0

            ' Build the adapter name
            If Length > 0 Then
                curr_notification.AdapterName = New [String](DeviceName, 0, Length)
            Else
                curr_notification.AdapterName = ""
            End If

            curr_notification.NotificationType = NotificationType

            Dim m As New Microsoft.WindowsCE.Forms.Message
            m.HWnd = Me.Hwnd
            m.Msg = UM_NDIS_NOTIFICATIONS_AVAILABLE

            ' PostMessage returns at once; the wait below keeps curr_notification from being
            ' overwritten before WndProc has read it.
            PostMessage(m)

            ' Wait for the UI thread to handle the notification
            mtx.WaitOne()
            ' Restores the capacity, since the previous call overwrote Length with the name
            ' length.
            Length = 128

        End While

    End Sub
#End Region

#End Region

#Region "WndProc override"

    ''' <summary>
    ''' Raising events here rather than on the worker means handlers run on the window's thread.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        Select Case m.Msg

            Case UM_NDIS_NOTIFICATIONS_AVAILABLE

                Select Case curr_notification.NotificationType

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_RESET_START
                        RaiseEvent OnResetStart(curr_notification.AdapterName)

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_RESET_END
                        RaiseEvent OnResetEnd(curr_notification.AdapterName)

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_MEDIA_CONNECT
                        RaiseEvent OnMediaConnect(curr_notification.AdapterName)

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_MEDIA_DISCONNECT
                        RaiseEvent OnMediaDisconnect(curr_notification.AdapterName)

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_BIND
                        RaiseEvent OnBind(curr_notification.AdapterName)

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_UNBIND
                        RaiseEvent OnUnbind(curr_notification.AdapterName)

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_MEDIA_SPECIFIC_NOTIFICATION
                        RaiseEvent OnMediaSpecificNotification(curr_notification.AdapterName)

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_WW_ASYNC_RESPONSE
                        RaiseEvent OnWWAsyncResponse(curr_notification.AdapterName)

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_WW_INDICATION
                        RaiseEvent OnWWIndication(curr_notification.AdapterName)

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_DEVICE_POWER_UP
                        RaiseEvent OnDevicePowerUp(curr_notification.AdapterName)

                    Case NDISUIO_NOTIFICATIONS.NDISUIO_NOTIFICATION_DEVICE_POWER_DOWN
                        RaiseEvent OnDevicePowerDown(curr_notification.AdapterName)

                End Select

                ' Set after the Select, so the worker is released for every notification,
                ' including types that match no case.
                mtx.Set()

            Case Else

        End Select

    End Sub
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Worker-thread body started by the constructor; it owns the handles from NDHInit for its
    ''' whole run and releases them itself.
    ''' </summary>
    Public Sub NotificationsProc()

        Dim waitobjects() As IntPtr

        ' Without the helper no notification comes: the worker only waits for Dispose, then
        ' leaves the loop below at once.
        If NDHInit(NDISHandle, MQHandle) = 0 Then WaitForSingleObject(evExitNTL, INFINITE)

        waitobjects = New IntPtr() {MQHandle, evExitNTL}

        While True

            ' Returns when either the queue handle or the exit event is signalled (fWaitAll 0
            ' means any one); the result is not checked, because the flag below decides whether to
            ' stop.
            WaitForMultipleObjects(2, waitobjects, 0, INFINITE)

            If NTRunning = False Then Exit While

            If Not disposed Then ProcessNotifications()

        End While

        ' Cleanup happens here on the worker after the loop, so Dispose itself closes no handle.
        CloseHandle(evExitNTL)

        NDHTerminate(NDISHandle, MQHandle)

        ' Zeroing marks the helper handles as released.
        NDISHandle = IntPtr.Zero
        MQHandle = IntPtr.Zero
    End Sub
#End Region

#Region "Public Constructor and Destructor"

    Public Sub New()

        NTRunning = True

        ' Created before the thread starts, so the worker can wait on it from its first moment.
        evExitNTL = CreateEvent(0, 0, 0, 0)

        Dim t As New Thread(AddressOf NotificationsProc)

        ' As a background thread, it does not keep the process alive if Dispose is never called.
        t.IsBackground = True

        t.Start()

    End Sub


    ''' <summary>
    ''' Only the first call acts. It sets disposed first so ProcessNotifications starts no new
    ''' drain, then clears NTRunning and wakes the worker.
    ''' </summary>
    Public Sub Dispose()

        If Not disposed Then
            disposed = True
            NTRunning = False
            EventModify(evExitNTL, EVENT_SET)
            ' Gives the worker about 100 ms to leave its loop and release handles; the thread
            ' itself is not joined.
            Thread.Sleep(100)
            GC.SuppressFinalize(Me)
        End If
    End Sub

    ''' <summary>
    ''' Runs Dispose when the object is collected without an earlier call; after Dispose,
    ''' SuppressFinalize keeps this from running.
    ''' </summary>
    Protected Overloads Overrides Sub Finalize()
        Dispose()
    End Sub

#End Region

End Class
