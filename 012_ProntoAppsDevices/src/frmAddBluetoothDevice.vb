' A dialog that runs a Bluetooth device search and lets the user pick one in-range device whose
' PIN is empty or unreadable, reporting the choice through Event_Done. MyInit stores the owning
' frmBluetoothDevices and starts discovery, asking that owner to start Bluetooth first if it is
' not running. While the search runs, a timer rewrites the list box with the elapsed seconds. When
' BluetoothEx signals that device data updating has ended, or that discovery ended with zero
' devices, the timer stops and the list is refilled from BluetoothEx.Devices. Select and Cancel
' both raise Event_Done and then hide the form rather than close it.
Imports Pronto
Imports ProntoLib

Public Class frmAddBluetoothDevice
    Inherits System.Windows.Forms.Form
    Private WithEvents m_FormReader As FormReader
    Public Event Event_Done(ByVal boOK As Boolean, ByVal strBTAddress As String)

    ''' <summary>
    ''' These defaults are overwritten with localized text by LocalizeStrings in MyNew.
    ''' </summary>
    Private Class clsAddBluetoothDevicesStrings
        Public txt_SearchingBluetoothDevices As String = "searching"
        Public txt_Seconds As String = "seconds"
        Public txt_NoBluetoothDevicesFound As String = "No Bluetooth devices found"
        Public txt_Error_AutomaticBluetoothStart As String = "automatic Bluetooth start failed"
    End Class
    Private Strings As clsAddBluetoothDevicesStrings

    Private btd As BluetoothEx.BluetoothDevice

    ''' <summary>
    ''' True while this form is the active window; the list rebuild only brings the form to front
    ''' when it is set.
    ''' </summary>
    Public boStatusDlgActivate As Boolean = False
    ''' <summary>
    ''' Set when a search starts, and cleared when it ends or when starting it throws.
    ''' </summary>
    Public boDoingDiscoverDevices As Boolean = False
    ''' <summary>
    ''' Ticks since the current search began; reset to zero on each start so the seconds shown
    ''' restart from zero.
    ''' </summary>
    Private m_intTimerTicks As Integer = 0

    Private objfrmBluetoothDevices As frmBluetoothDevices


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        MyNew()
    End Sub

    Private Sub MyNew()
        m_FormReader = New FormReader(Me, False)
        Strings = New clsAddBluetoothDevicesStrings
        AddHandler Me.Deactivate, AddressOf OnMyDeactivate
        AddHandler BluetoothEx.OnBluetoothStatus, AddressOf OnBluetoothStatus
        AddHandler BluetoothEx.OnDiscoverDevicesEnd, AddressOf OnDiscoverDevicesEnd
        AddHandler BluetoothEx.OnBeginUpdateDeviceData, AddressOf OnBeginUpdateDeviceData
        AddHandler BluetoothEx.OnDeviceDataUpdated, AddressOf OnDeviceDataUpdated
        AddHandler BluetoothEx.OnUpdateDeviceDataEnd, AddressOf OnUpdateDeviceDataEnd

        With m_FormReader
            .LocalizeControls("BLUETOOTHDEVICESMANAGER_LANG.XML", Nothing)
            .LocalizeStrings(Strings, "BLUETOOTHDEVICESMANAGER_LANG.XML", "")
            .SetDefaultButton(BT_Select)
            .SetCancelButton(BT_Cancel)
        End With
        LB_BTDevicesInRange.Focus()
    End Sub

    ''' <summary>
    ''' Must run before any discovery, because OnDiscoverDevicesStart calls the stored owner when
    ''' Bluetooth is not running.
    ''' </summary>
    Public Sub MyInit(ByRef objfrmBluetoothDevicesPara As frmBluetoothDevices)
        LB_BTDevicesInRange.Focus()

        objfrmBluetoothDevices = objfrmBluetoothDevicesPara
        OnDiscoverDevicesStart()
    End Sub

    Private Sub BT_DiscoverDevices_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_DiscoverDevices.Click
        OnDiscoverDevicesStart()
    End Sub

    Private Sub BT_Select_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Select.Click
        OnSelect()
    End Sub

    Private Sub OnSelect()
        Try
            Dim strBTAddress As String
            Dim EndPoint As BluetoothEx.BT_ADDR

            ' The list can hold only a placeholder string (searching, error or none found);
            ' selecting one yields an empty address, yet Event_Done is still raised with True.
            If LB_BTDevicesInRange.SelectedIndex < 0 OrElse Not TypeOf LB_BTDevicesInRange.SelectedItem Is BluetoothEx.BluetoothDevice Then
                strBTAddress = ""
            Else
                EndPoint = CType(LB_BTDevicesInRange.SelectedItem, BluetoothEx.BluetoothDevice).Address
                strBTAddress = EndPoint.ToString
            End If
            RaiseEvent Event_Done(True, strBTAddress)

            Me.Hide()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        OnCancel()
    End Sub

    Private Sub OnCancel()
        RaiseEvent Event_Done(False, "")

        Me.Hide()
    End Sub


    Private Sub OnDiscoverDevicesStart()
        Try
            ' If the owner cannot start Bluetooth, the error text becomes the only list item and
            ' no search is made.
            If Not BluetoothEx.IsBluetoothRunning() Then
                If Not objfrmBluetoothDevices.AutomaticBluetoothStart() Then
                    LB_BTDevicesInRange.Items.Clear()
                    LB_BTDevicesInRange.Items.Add(Strings.txt_Error_AutomaticBluetoothStart)
                    LB_BTDevicesInRange.SelectedIndex = 0
                    LB_BTDevicesInRange.Focus()
                    Exit Sub
                End If
            End If
            boDoingDiscoverDevices = True
            LB_BTDevicesInRange.Items.Clear()
            LB_BTDevicesInRange.Items.Add(Strings.txt_SearchingBluetoothDevices)
            LB_BTDevicesInRange.SelectedIndex = 0
            LB_BTDevicesInRange.Focus()
            m_intTimerTicks = 0
            ' The timer is enabled before DiscoverDevices so progress shows at once; results
            ' arrive later through the BluetoothEx events.
            Timer_DiscoverDevices.Enabled = True
            BluetoothEx.DiscoverDevices()

            ' Events will be raised to update the listbox
        Catch ex As Exception
            boDoingDiscoverDevices = False
        End Try
    End Sub

    Private Sub OnBluetoothStatus(ByVal Running As Boolean)
        Dim bp As Integer
        bp = 1
    End Sub
    Private Sub OnDiscoverDevicesEnd(ByVal DeviceCount As Integer)
        Dim bp As Integer
        bp = 1
        ' With zero devices, the list is rebuilt here directly; otherwise the rebuild waits for
        ' OnUpdateDeviceDataEnd.
        If DeviceCount = 0 Then
            OnUpdateDeviceDataEnd()
        End If
    End Sub
    Private Sub OnBeginUpdateDeviceData()
        Dim bp As Integer
        bp = 1
    End Sub
    Private Sub OnDeviceDataUpdated(ByVal Device As BluetoothEx.BluetoothDevice)
        Dim bp As Integer
        bp = 1
    End Sub
    Private Sub OnUpdateDeviceDataEnd()
        Try
            Dim bp As Integer
            bp = 1
            boDoingDiscoverDevices = False
            ' Stopping the timer first keeps a late tick from replacing the rebuilt list with the
            ' searching text.
            Timer_DiscoverDevices.Enabled = False
            LB_BTDevicesInRange.Items.Clear()
            ' Walks every device in BluetoothEx.Devices, keeping only those in range whose PIN is
            ' empty; a PIN getter that throws counts as empty, and the per-device Try keeps one
            ' failing device from stopping the loop.
            For Each btd As BluetoothEx.BluetoothDevice In BluetoothEx.Devices.Values
                Try
                    If btd.InRange Then
                        Dim strPIN As String
                        Try
                            strPIN = btd.PIN
                        Catch excCheckRegistered As Exception
                            strPIN = ""
                        End Try
                        If strPIN.Length = 0 Then
                            LB_BTDevicesInRange.Items.Add(btd)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next

            ' When no device qualified, the list is never left empty: the not-found text is added
            ' and selected.
            If LB_BTDevicesInRange.Items.Count > 0 Then
                LB_BTDevicesInRange.SelectedIndex = 0
            Else
                LB_BTDevicesInRange.Items.Add(Strings.txt_NoBluetoothDevicesFound)
                LB_BTDevicesInRange.SelectedIndex = 0
            End If
            If boStatusDlgActivate Then
                ' Make sure we are in front if we are invoked by a Thread event
                ' else we will be in back (at least for Mobile 2003?)
                Me.BringToFront()
                LB_BTDevicesInRange.Focus()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub frmAddBluetoothDevice_Activated(ByVal sender As Object, _
                    ByVal e As System.EventArgs) Handles MyBase.Activated
        boStatusDlgActivate = True
    End Sub

    Private Sub OnMyDeactivate(ByVal sender As Object, _
                     ByVal e As System.EventArgs)
        boStatusDlgActivate = False
    End Sub


    Private Sub Timer_DiscoverDevices_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_DiscoverDevices.Tick
        Try
            Dim seconds As Decimal
            m_intTimerTicks += 1
            ' Elapsed time is ticks times Interval in ms over 1000; with Interval 500 and 3 ticks
            ' this gives 1.5, which CType to Integer then rounds to even, so 2 is shown.
            seconds = CDec(m_intTimerTicks * Timer_DiscoverDevices.Interval) / 1000

            ' Each tick replaces the whole list with one status line.
            LB_BTDevicesInRange.Items.Clear()
            LB_BTDevicesInRange.Items.Add(Strings.txt_SearchingBluetoothDevices & " " & CType(seconds, Integer).ToString & " " & Strings.txt_Seconds)
            LB_BTDevicesInRange.SelectedIndex = 0
        Catch ex As Exception
        End Try
    End Sub

End Class
