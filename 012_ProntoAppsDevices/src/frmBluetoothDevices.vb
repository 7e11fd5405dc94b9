' Manages the registered Bluetooth devices on a Windows Forms dialog and switches the Bluetooth
' stack on or off. The list shows every known device that has a PIN; Remove and Property act on
' the selected entry, and the Add, Property, Identity, Settings and Running-connections child
' forms report back through their Event_Done events, which bring this form forward again.
' Switching goes through the Shared SwitchBluetooth path: a StatusBox runs the start or stop work,
' polls the stack state, then calls the caller's delegate. Two timers run beside it: one stops
' Bluetooth again after an automatic start once no child dialog is busy, and one retries the
' master/slave role switch that a device's user data asks for after it connects. When marker files
' exist in the user folder, library events are also written to a dump file or spoken.
Imports ProntoLib.BluetoothEx
Imports Pronto.Audio
Imports Pronto.Strings
Imports Pronto.StandardDialogs


Partial Public Class frmBluetoothDevices
    Inherits System.Windows.Forms.Form

#Region " common Dim, events and so on in NEW, NEW_CE and NEW_DESKTOP"

    ''' <summary>
    ''' Holds one integer setting with a default of 0; nothing in this form reads or writes it.
    ''' </summary>
    Public Class clsWLANPreSettings
        Public intStartWLANApplicationWithoutWirelessAdapter As Integer = 0
    End Class

    ''' <summary>
    ''' Public so other code can reach the settings object; this form never assigns it, so it stays
    ''' Nothing unless set from outside.
    ''' </summary>
    Public objclsWLANPreSettings As clsWLANPreSettings

    ''' <summary>
    ''' Created once in MyNew if still Nothing and then hidden straight away.
    ''' </summary>
    Public objBluetoothAuthenticationRequest As BluetoothAuthenticationRequest

    ''' <summary>
    ''' List box entry for one registered device; the list box shows the text from ToString, and the
    ''' address string is what the other handlers use to look the device up again.
    ''' </summary>
    Public Class clsBluetoothDeviceDisplay
        Public Name As String
        Public UserName As String
        Public PIN As String
        Public BTAddress As String

        ''' <summary>
        ''' Parameters are stored as given, with no checks; UserNamePara may be Nothing when the
        ''' device has no user name in its user data.
        ''' </summary>
        Public Sub New(ByVal NamePara As String, ByVal PINPara As String, ByVal BTAddressPara As String, ByVal UserNamePara As String)
            Name = NamePara
            PIN = PINPara
            BTAddress = BTAddressPara
            UserName = UserNamePara
        End Sub

        ''' <summary>
        ''' Returns the user name when it has at least one character, otherwise the device name. A
        ''' Nothing user name makes .Length throw; the empty Catch swallows that, and the code falls
        ''' through to Name, so entry ("Dev1", "", addr, Nothing) shows "Dev1".
        ''' </summary>
        Public Overrides Function ToString() As String
            Try
                If UserName.Length > 0 Then
                    Return UserName
                End If
            Catch ex As Exception

            End Try
            Return Name
        End Function

    End Class

#End Region

#Region "development environment"

#Region "common Dim, events and so on in NEW, NEW_CE and NEW_DESKTOP"

    ''' <summary>
    ''' Raised with the address text after a device has been unpaired through the Remove button, so
    ''' listeners can drop their own data for that device.
    ''' </summary>
    Public Event Event_RemoveRegisteredBluetoothDevice(ByVal strBTAddress As String)

    ''' <summary>
    ''' Completion delegate for SwitchBluetooth; success is True when the stack reached the
    ''' requested state.
    ''' </summary>
    Friend Delegate Sub SwitchBT_Ready(ByVal success As Boolean)

    ''' <summary>
    ''' Default English texts. The instance fields are replaced through FormReader.LocalizeStrings
    ''' in MyNew.
    ''' </summary>
    Private Class clsBluetoothDevicesStrings
        Public txt_RemoveBluetoothDevice As String = "Do you want to remove the bluetooth device"
        Public txt_CantStopBluetoothWhileDeviceConnected As String = "Please cut Bluetooth connections before switching off Bluetooth!"

        ''' <summary>
        ''' Shared because they are read from the Shared switching code, which has no form instance
        ''' and so no Strings object to use.
        ''' </summary>
        Public Shared txt_StartingBluetooth As String = "Bluetooth is being started"
        Public Shared txt_StoppingBluetooth As String = "Bluetooth is being stopped"
        Public Shared txt_ErrSwitchingBluetooth As String = "Bluetooth could not be switched."
    End Class

    ''' <summary>
    ''' WithEvents so the handlers below can attach to its events; it localizes the controls and
    ''' sets the default and cancel buttons.
    ''' </summary>
    Private WithEvents m_FormReader As Pronto.FormReader
    Private WithEvents m_AppManager As Pronto.AppManager

    ''' <summary>
    ''' Per-form instance of the texts, created in MyNew before LocalizeStrings fills it.
    ''' </summary>
    Dim Strings As clsBluetoothDevicesStrings

    ''' <summary>
    ''' The child forms are created once in MyNew and then reused: each call hides or shows the same
    ''' object and re-initializes it through MyInit.
    ''' </summary>
    Private WithEvents objfrmAddBluetoothDevice As frmAddBluetoothDevice
    Private WithEvents objfrmBluetoothDeviceProperty As frmBluetoothDeviceProperty
    Private WithEvents objfrmBluetoothIdentity As frmBluetoothIdentity
    Private WithEvents objfrmBluetoothConnectionsRunning As frmBluetoothConnectionsRunning
    Private WithEvents objfrmBluetoothSettings As frmBluetoothSettings

    ''' <summary>
    ''' Only read by the automatic-stop timer, where True keeps Bluetooth from being stopped; this
    ''' file never changes it from False.
    ''' </summary>
    Private boIsBluetoothRunnig As Boolean = False
    Private boAutomaticBluetoothStart As Boolean = False
    ''' <summary>
    ''' Idle-tick counter for the automatic stop. AutomaticBluetoothStart sets it to 1, and the
    ''' timer stops Bluetooth once it is above 1. Code that lowers it postpones the stop.
    ''' </summary>
    Public intCheckAutomaticBluetoothStop As Integer = 0
    ''' <summary>
    ''' Remembers which list row was selected when Remove was pressed, because the confirmation is
    ''' answered later in a callback.
    ''' </summary>
    Private m_intIndexOfRemovedDevice As Integer = 0
    ''' <summary>
    ''' True while this form is the active window; set by the Activated and Deactivate handlers.
    ''' </summary>
    Public boStatusDlgActivate As Boolean = False
    ''' <summary>
    ''' Queue of device address strings still waiting for a role switch; filled by OnConnection and
    ''' drained by OnTryChangeBTRole.
    ''' </summary>
    Private m_aryLiChangeRoleDevices As New ArrayList
    ''' <summary>
    ''' Number of timer ticks used by the current role-switch run; reset to 0 on each queued
    ''' connection.
    ''' </summary>
    Private m_ChangeRoleTrys As Integer = 0
    ''' <summary>
    ''' True when either print or speak output is on; it decides whether the library event handlers
    ''' get attached in MyNew.
    ''' </summary>
    Private boBluetoothStatus_OutputMaster As Boolean = False
    Private boBluetoothStatus_Print As Boolean = False
    Private boBluetoothStatus_Speak As Boolean = False
    Private boBluetoothStatus_Speak_Unerasable As Boolean = False
    ''' <summary>
    ''' Append-mode writer on the storage card dump file. It stays Nothing unless printing is on,
    ''' and then each PrintBluetoothStatus call fails quietly.
    ''' </summary>
    Private StreamWriterBluetoothStatusDump As IO.StreamWriter

    ''' <summary>
    ''' Language file used for both the control texts and the Strings fields.
    ''' </summary>
    Public Const C_BLUETOOTHDEVICES_LANGFILE As String = "BLUETOOTHDEVICESMANAGER_LANG.XML"
    Public Const C_BLUETOOTHDEVICES_USERFILE As String = "BLUETOOTHDEVICESMANAGER.XML"
    Public Const C_BLUETOOTH_XML_KEY_USERNAME As String = "username"

    ''' <summary>
    ''' User-data key whose value is compared with the three values below; only "master" and "slave"
    ''' lead to a role switch, and any other value, "not" included, leaves the role as it is.
    ''' </summary>
    Public Const C_BLUETOOTH_XML_KEY_CHANGEROLE As String = "changerole"
    Public Const C_BLUETOOTH_XML_KEY_CHANGEROLE_NOT As String = "not"
    Public Const C_BLUETOOTH_XML_KEY_CHANGEROLE_MASTER As String = "master"
    Public Const C_BLUETOOTH_XML_KEY_CHANGEROLE_SLAVE As String = "slave"


    ''' <summary>
    ''' Shared wrappers so other classes can reach the user-data key names without the constants.
    ''' </summary>
    Public ReadOnly Shared Property XMLKeyUserData_UserName() As String
        Get
            Return C_BLUETOOTH_XML_KEY_USERNAME
        End Get
    End Property

    Public ReadOnly Shared Property XMLKeyUserData_ChangeRole() As String
        Get
            Return C_BLUETOOTH_XML_KEY_CHANGEROLE
        End Get
    End Property


    ''' <summary>
    ''' Brings the dialog up with fresh data each time: the switch shows the live stack state and
    ''' the list is rebuilt, so changes made elsewhere appear.
    ''' </summary>
    Private Sub ShowMe()
        CB_BluetoothSwitch.Checked = IsBluetoothRunning()
        FillBTDeviceList()

        ManageButtonVisibiltyRemoveAndProperty()
        SelectFirstBTDeviceList()
        CB_BluetoothSwitch.Focus()

        ' Show only when hidden; BringToFront and MyBase.Show then make sure an already-visible
        ' form comes forward.
        If Me.Visible = False Then
            Me.Show()
        End If
        Me.BringToFront()
        MyBase.Show()
    End Sub
 
    ''' <summary>
    ''' Handles this form's own Activated event, despite the name, and marks it as the active
    ''' dialog.
    ''' </summary>
    Private Sub frmAddBluetoothDevice_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        boStatusDlgActivate = True
    End Sub

    ''' <summary>
    ''' Attached by AddHandler in MyNew to this form's Deactivate event.
    ''' </summary>
    Private Sub OnMyDeactivate(ByVal sender As Object, ByVal e As System.EventArgs)
        boStatusDlgActivate = False
    End Sub

    ''' <summary>
    ''' Each tick makes one more attempt at the queued role switches; the interval comes from the
    ''' settings form when a connection is queued.
    ''' </summary>
    Private Sub Timer_ChangeRole_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_ChangeRole.Tick
        OnTryChangeBTRole()
    End Sub

    ''' <summary>
    ''' Walks the queue and calls SwitchRole once for each queued address that is connected at the
    ''' moment. A connected entry is removed after that single call, whether the switch succeeds or
    ''' not. Entries for devices not yet connected stay queued for the next tick. Exceptions end the
    ''' tick quietly.
    ''' </summary>
    Private Sub OnTryChangeBTRole()
        Try

            ' The try limit is checked before the empty test and before the counter is raised.
            ' With a maximum of 3, ticks run with counts 0, 1, 2 and 3, so there are four
            ' attempts, and the fifth tick clears the queue and stops the timer.
            If m_ChangeRoleTrys > objfrmBluetoothSettings.GetChangeRoleTrysMax Then
                m_aryLiChangeRoleDevices.Clear()
                Timer_ChangeRole.Enabled = False
                Exit Sub
            End If

            ' Nothing queued: the timer stops itself, and OnConnection enables it again when a new
            ' entry comes in.
            If m_aryLiChangeRoleDevices.Count = 0 Then
                Timer_ChangeRole.Enabled = False
                Exit Sub
            End If
            ' Counts ticks, not devices, so every queued entry shares the same budget.
            m_ChangeRoleTrys += 1

            Dim strTest As String
            Dim btDevice As BluetoothDevice
            Dim x As Integer
            Dim boEnd As Boolean = False
            ' Each pass of the While removes at most one entry, the first one whose address is
            ' connected, and then starts the scan over, because RemoveAt shifts the later indexes.
            ' The loop ends once a full scan finds no connected entry.
            While Not boEnd
                boEnd = True
                ' The queue holds address strings, so each one is matched by comparing with
                ' BT_ADDR.ToString of the connected devices.
                For x = 0 To m_aryLiChangeRoleDevices.Count - 1
                    strTest = CType(m_aryLiChangeRoleDevices.Item(x), String)
                    ' A match is only checked against ConnectedDevices, so an address for a device
                    ' that has disconnected again stays queued until the try limit clears it.
                    For Each btDevice In ConnectedDevices
                        If btDevice.Address.ToString() = strTest Then
                            ' The stored user-data value picks the target role; a value that is
                            ' neither slave nor master still counts as handled and the entry is
                            ' removed without a switch.
                            If btDevice.UserData(XMLKeyUserData_ChangeRole) = C_BLUETOOTH_XML_KEY_CHANGEROLE_SLAVE Then
                                btDevice.SwitchRole(BT_ROLE.SLAVE)

                                If boBluetoothStatus_Print Then
                                    Dim strDevice As String
                                    If btDevice.Name Is Nothing Then
                                        strDevice = ""
                                    Else
                                        strDevice = btDevice.Name
                                    End If

                                    Dim strPrintText As String = "Timer OnTryChangeBTRole to Slave " & strDevice
                                    PrintBluetoothStatus(strPrintText)
                                End If
                            End If

                            If btDevice.UserData(XMLKeyUserData_ChangeRole) = C_BLUETOOTH_XML_KEY_CHANGEROLE_MASTER Then
                                btDevice.SwitchRole(BT_ROLE.MASTER)

                                If boBluetoothStatus_Print Then
                                    Dim strDevice As String
                                    If btDevice.Name Is Nothing Then
                                        strDevice = ""
                                    Else
                                        strDevice = btDevice.Name
                                    End If

                                    Dim strPrintText As String = "Timer OnTryChangeBTRole to Master " & strDevice
                                    PrintBluetoothStatus(strPrintText)
                                End If

                            End If

                            ' boEnd False marks that an entry was handled, which both asks for
                            ' another While pass and tells the code below to remove index x.
                            boEnd = False
                            Exit For
                        End If
                    Next
                    ' An address queued twice, for example after two quick reconnections, is
                    ' removed once per pass and so gets two SwitchRole calls.
                    If boEnd = False Then
                        m_aryLiChangeRoleDevices.RemoveAt(x)
                        Exit For
                    End If
                Next
            End While

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Stops Bluetooth after an automatic start once nothing needs it. It waits while a flagged run
    ''' is active, while the add dialog is active or discovering, and while the property dialog is
    ''' active. Only the ticks that pass all of these checks count toward the stop.
    ''' </summary>
    Private Sub Timer_AutomaticBluetoothStop_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_AutomaticBluetoothStop.Tick
        Try
            ' A manual OK or an explicit stop clears the flag, and the timer then switches itself
            ' off without touching the stack.
            If boAutomaticBluetoothStart = False Then
                Timer_AutomaticBluetoothStop.Enabled = False
                Exit Sub
            End If

            ' A busy child dialog simply skips the tick; it does not reset the counter, so the
            ' idle ticks before it still count.
            If boIsBluetoothRunnig Then
                Exit Sub
            End If

            If objfrmAddBluetoothDevice.boStatusDlgActivate Then
                Exit Sub
            End If

            If objfrmAddBluetoothDevice.boDoingDiscoverDevices Then
                Exit Sub
            End If

            If objfrmBluetoothDeviceProperty.boStatusDlgActivate Then
                Exit Sub
            End If

            ' Starting from 1, the first idle tick raises the counter to 2, and the second idle
            ' tick stops Bluetooth and resets it to 0. The timer is turned off before the stop so
            ' no further tick can come in while it runs.
            If intCheckAutomaticBluetoothStop > 1 Then
                Timer_AutomaticBluetoothStop.Enabled = False
                AutomaticBluetoothStop()
                intCheckAutomaticBluetoothStop = 0
            Else
                intCheckAutomaticBluetoothStop += 1
            End If

        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Switches the stack to the requested state and reports through Callback. When the stack is
    ''' already in that state, the callback runs at once with True and no status box appears.
    ''' Otherwise the callback, the poll budget and the result are kept in Shared fields, so only
    ''' one switch can be tracked at a time, and a second call before the first ends replaces the
    ''' callback.
    ''' </summary>
    Friend Shared Sub SwitchBluetooth(ByVal SwitchON As Boolean, ByVal Callback As SwitchBT_Ready)
        ' Also covers OnOK's "already off" case: the caller gets True without any dialog.
        If IsBluetoothRunning() = SwitchON Then
            Callback.Invoke(True)
            Exit Sub
        End If
        ' Must be set before StatusBox.Show, because the poll and post-work methods read these
        ' fields.
        SwitchBT_Callback = Callback
        ' Budget of 20 polls; each poll lowers it by one, and the poll gives up after the
        ' twentieth failed check.
        SwitchBT_TimeoutCnt = 20
        SwitchBT_success = False

        Dim strMsg As String
        If SwitchON Then
            strMsg = clsBluetoothDevicesStrings.txt_StartingBluetooth

            ' The status box runs MyStartBluetooth as the work, polls StatusBox_IsBTStarted, and
            ' calls StatusBoxCallback at the end; the numeric arguments are passed through to
            ' StatusBox as they stand.
            StatusBox.Show(strMsg, strMsg, AddressOf MyStartBluetooth, 1, AddressOf StatusBox_IsBTStarted, AddressOf StatusBoxCallback, 3500, 0, 500)
        Else
            strMsg = clsBluetoothDevicesStrings.txt_StoppingBluetooth

            ' Same flow as the start path, with the stop work and the stopped-state poll.
            StatusBox.Show(strMsg, strMsg, AddressOf MyStopBluetooth, 1, AddressOf StatusBox_IsBTStopped, AddressOf StatusBoxCallback, 3500, 0, 500)
        End If
    End Sub

    '--------- workload
    Private Shared Sub MyStartBluetooth(ByVal objCookie As Object)
        ' Work step for the status box; the cookie argument is not used.
        Start()
    End Sub
    ''' <summary>
    ''' Stop is in brackets because it is a Visual Basic keyword.
    ''' </summary>
    Private Shared Sub MyStopBluetooth(ByVal objCookie As Object)
        [Stop]()
    End Sub

    ''' <summary>
    ''' Shared state of the one switch in progress; it is written by SwitchBluetooth and read by the
    ''' poll and post-work methods.
    ''' </summary>
    Private Shared SwitchBT_Callback As SwitchBT_Ready
    Private Shared SwitchBT_TimeoutCnt As Integer
    Private Shared SwitchBT_success As Boolean

    ''' <summary>
    ''' Returns True when polling should end: either the stack is running, or 20 polls have failed.
    ''' SwitchBT_success holds the last check, so the post-work can tell these two endings apart.
    ''' </summary>
    Private Shared Function StatusBox_IsBTStarted() As Boolean
        SwitchBT_TimeoutCnt -= 1
        SwitchBT_success = IsBluetoothRunning()
        ' And, not AndAlso, is used, but both sides are simple reads, so evaluating both changes
        ' nothing. With the counter at 0 and the stack still down, the result is True with success
        ' False.
        If (SwitchBT_success = False) And (SwitchBT_TimeoutCnt <= 0) Then Return True
        Return SwitchBT_success
    End Function
    ''' <summary>
    ''' Mirror of StatusBox_IsBTStarted; here success means the stack is no longer running.
    ''' </summary>
    Private Shared Function StatusBox_IsBTStopped() As Boolean
        SwitchBT_TimeoutCnt -= 1
        SwitchBT_success = Not IsBluetoothRunning()
        If (SwitchBT_success = False) And (SwitchBT_TimeoutCnt <= 0) Then Return True
        Return SwitchBT_success
    End Function

    '--------- postwork
    Private Shared Sub StatusBoxCallback(ByVal result As System.Windows.Forms.DialogResult)
        ' On failure the caller is told only after the user has closed the error message, through
        ' SwitchBT_MsgBoxCallback; on success it is called at once.
        If SwitchBT_success = False Then
            MsgBox.Show(clsBluetoothDevicesStrings.txt_ErrSwitchingBluetooth, MsgBox.enButtons.Ok, MsgBox.enDefaultBt.BT2, AddressOf SwitchBT_MsgBoxCallback)
        Else
            Try
                ' Exceptions thrown by the caller's delegate are swallowed so they cannot break
                ' the status box code.
                SwitchBT_Callback.Invoke(SwitchBT_success)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' Passes the stored result on, which on this path is always False, once the error box is
    ''' closed.
    ''' </summary>
    Private Shared Sub SwitchBT_MsgBoxCallback(ByVal result As System.Windows.Forms.DialogResult)
        Try
            SwitchBT_Callback.Invoke(SwitchBT_success)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Starts Bluetooth for callers that need it for a moment, and arms the timer that later stops
    ''' it again. It waits in this thread, blocking it, until the stack reports running. It returns
    ''' False after 41 checks of 500 ms each, about 20.5 seconds, or when an exception is thrown.
    ''' </summary>
    Public Function AutomaticBluetoothStart() As Boolean
        Try
            boAutomaticBluetoothStart = True
            ' Starting at 1 means only two idle timer ticks are needed before the automatic stop.
            intCheckAutomaticBluetoothStop = 1
            Timer_AutomaticBluetoothStop.Enabled = True
            ' The timer is enabled before Start, so the stop logic is armed even if the wait below
            ' gives up.
            Start()

            Dim cCounter As Integer
            cCounter = 0
            While IsBluetoothRunning() = False
                System.Threading.Thread.Sleep(500)
                cCounter += 1
                ' The counter is raised before the test, so the loop sleeps 41 times before it
                ' returns False.
                If cCounter > 40 Then
                    Return False
                End If
            End While
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the automatic flag so the stop timer turns itself off, then stops the stack at once
    ''' without the status box.
    ''' </summary>
    Public Function AutomaticBluetoothStop() As Boolean
        boAutomaticBluetoothStart = False
        [Stop]()
    End Function

    ''' <summary>
    ''' The menu handlers only pass on to the On... methods, which open the matching child form.
    ''' </summary>
    Private Sub MI_SetBluetoothIdendity_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_SetBluetoothIdendity.Click
        OnBTIdentity()
    End Sub

    Private Sub MI_RunningBluetoothConnections_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_RunningBluetoothConnections.Click
        OnRunningBluetoothConnections()
    End Sub

    Private Sub MI_Settings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Settings.Click
        OnSettings()
    End Sub

    ''' <summary>
    ''' Menu clicks from the application manager's shared menu are sent to Common_On_MenuItemClick,
    ''' which compares the item by reference.
    ''' </summary>
    Private Sub AppManager_On_MenuItemClick(ByVal mi As MenuItem) Handles m_AppManager.On_MenuItemClick
        Common_On_MenuItemClick(mi)
    End Sub

#End Region

#Region " laptop"

#Region "common Dim, events and so on in NEW and NEW_CE"

    'Common Menus
    Friend MI_InterfaceFolder As MenuItem

    ''' <summary>
    ''' Interface menu entries that open this and the related applications; they are created in
    ''' CommonNew and added under MI_InterfaceFolder.
    ''' </summary>
    Friend MI_Bluetooth As MenuItem
    Friend MI_ProfileBrailleDevices As MenuItem
    Friend MI_ActiveSync As MenuItem
    Friend MI_WLANConfigurator As MenuItem
    Friend MI_BluetoothHID As MenuItem
    Friend MI_BluetoothPAN As MenuItem
    Friend MI_USBModus As MenuItem

    ''' <summary>
    ''' Builds the Interface submenu. Bluetooth is always added; each other entry is added only when
    ''' its language file exists in the localized folder, so applications that are not installed do
    ''' not show up. Each check has its own Try, so one failed check does not drop the entries after
    ''' it.
    ''' </summary>
    Private Sub CommonNew()
        MI_InterfaceFolder = New MenuItem
        MI_Bluetooth = New MenuItem
        MI_ProfileBrailleDevices = New MenuItem
        MI_ActiveSync = New MenuItem
        MI_WLANConfigurator = New MenuItem
        MI_BluetoothHID = New MenuItem
        MI_BluetoothPAN = New MenuItem
        MI_USBModus = New MenuItem

        ' These are fixed English texts; the language file in MyNew does not set them.
        MI_InterfaceFolder.Text = "Interface>"

        MI_Bluetooth.Text = "Bluetooth..."
        MI_ProfileBrailleDevices.Text = "extern braille devices..."
        MI_ActiveSync.Text = "Active Sync..."

        MI_WLANConfigurator.Text = "Wifi..."

        MI_BluetoothHID.Text = "Bluetooth HID..."
        MI_BluetoothPAN.Text = "Bluetooth PAN..."

        MI_USBModus.Text = "USB Modus..."

        ' The order of the Add calls below sets the order of the submenu entries.
        MI_InterfaceFolder.MenuItems.Add(MI_Bluetooth)

        Try
            ' Pathes.Localize(-1) gives the folder searched for the language files; the meaning of
            ' the argument is left to that method.
            If IO.File.Exists(Pathes.Localize(-1) & "\BLUETOOTH_HID_LANG.XML") = True Then
                MI_InterfaceFolder.MenuItems.Add(MI_BluetoothHID)
            End If
        Catch ex As Exception

        End Try

        Try
            If IO.File.Exists(Pathes.Localize(-1) & "\ACTIVESYNC_LANG.XML") = True Then
                MI_InterfaceFolder.MenuItems.Add(MI_ActiveSync)
            End If
        Catch ex As Exception

        End Try

        Try
            If IO.File.Exists(Pathes.Localize(-1) & "\BLUETOOTH_PAN_LANG.XML") = True Then
                MI_InterfaceFolder.MenuItems.Add(MI_BluetoothPAN)
            End If
        Catch ex As Exception

        End Try

        Try
            If IO.File.Exists(Pathes.Localize(-1) & "\Wifi.xml") = True Then
                MI_InterfaceFolder.MenuItems.Add(MI_WLANConfigurator)
            End If
        Catch ex As Exception

        End Try

        Try
            If IO.File.Exists(Pathes.Localize(-1) & "\PROFILEBRAILLEDEVICES_LANG.XML") = True Then
                MI_InterfaceFolder.MenuItems.Add(MI_ProfileBrailleDevices)
            End If
        Catch ex As Exception

        End Try

        Try
            If IO.File.Exists(Pathes.Localize(-1) & "\USBMODUS_LANGFILE.XML") = True Then
                MI_InterfaceFolder.MenuItems.Add(MI_USBModus)
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends a click to the form that belongs to the item, comparing by object identity. A click on
    ''' an item that is not listed does nothing, and an exception from a ShowMe call is swallowed.
    ''' </summary>
    Private Sub Common_On_MenuItemClick(ByVal mi As MenuItem)
        Try
            ' The Bluetooth entry opens this form itself, refreshed by ShowMe.
            If (mi Is MI_Bluetooth) Then
                ShowMe()
                Exit Sub
            End If
            If (mi Is MI_ProfileBrailleDevices) Then
                ProntoInterface.theProfileBrailleDevices.ShowMe()
                Exit Sub
            End If
            If (mi Is MI_ActiveSync) Then
                ProntoInterface.theActiveSync.ShowMe()
                Exit Sub
            End If
            If (mi Is MI_WLANConfigurator) Then
                ProntoInterface.theWifi.ShowMe()
                Exit Sub
            End If
            If (mi Is MI_BluetoothHID) Then
                ProntoInterface.theBluetoothHID.ShowMe()
                Exit Sub
            End If
            If (mi Is MI_BluetoothPAN) Then
                ProntoInterface.theBluetoothPAN.ShowMe()
                Exit Sub
            End If
            If (mi Is MI_USBModus) Then
                ProntoInterface.theUSBModus.ShowMe()
                Exit Sub
            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "New and new CE"

    ''' <summary>
    ''' The designer controls must exist before MyNew, because MyNew localizes them and fills the
    ''' list box.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        MyNew()
    End Sub

    ''' <summary>
    ''' Runs the whole setup inside one Try. If any step throws, the later steps, such as creating
    ''' the child forms or filling the list, are skipped without a message.
    ''' </summary>
    Private Sub MyNew()
        Try

            ' Creates the menu items first, because the AppManager call below adds
            ' MI_InterfaceFolder.
            CommonNew()

            'Add any initialization after the InitializeComponent() call
            m_AppManager = New Pronto.AppManager(Me)
            ' The folder is added to the application-defined menu section; 1000 is passed through
            ' as it stands.
            m_AppManager.AddMenuItem(Me.MI_InterfaceFolder, Pronto.AppManager.MenuSection.ApplicationDefined, 1000)

            'give all controls some speech            
            m_FormReader = New Pronto.FormReader(Me, False)
            ' Created before LocalizeStrings, which fills its instance fields.
            Strings = New clsBluetoothDevicesStrings

            ' Deactivate is attached by hand, while Activated uses Handles; both update
            ' boStatusDlgActivate.
            AddHandler Me.Deactivate, AddressOf OnMyDeactivate

            ' The mere presence of these files in the user folder turns the diagnostics on; their
            ' content is never read.
            If IO.File.Exists(Pathes.User() & "\BluetoothStatus_Print.xml") Then
                boBluetoothStatus_Print = True
            End If
            If IO.File.Exists(Pathes.User() & "\BluetoothStatus_Speak.xml") Then
                boBluetoothStatus_Speak = True
            End If
            ' The unerasable file also turns speaking on, so it is enough by itself.
            If IO.File.Exists(Pathes.User() & "\BluetoothStatus_Speak_Unerasable.xml") Then
                boBluetoothStatus_Speak = True
                boBluetoothStatus_Speak_Unerasable = True
            End If
            ' The dump file is opened before the handlers are attached, so the first events
            ' already have a writer.
            If boBluetoothStatus_Print Then
                Start_PrintBluetoothStatus()
                boBluetoothStatus_OutputMaster = True
            End If
            If boBluetoothStatus_Speak Then
                boBluetoothStatus_OutputMaster = True
            End If
            ' The library event handlers, OnConnection included, are attached only here. So the
            ' role-switch queueing in OnConnection runs only while print or speak output is on.
            If boBluetoothStatus_OutputMaster Then
                'add event handler
                AddHandler ProntoLib.BluetoothEx.OnAVDTPStateChanged, AddressOf OnAVDTPStateChanged
                AddHandler ProntoLib.BluetoothEx.OnBeginUpdateDeviceData, AddressOf OnBeginUpdateDeviceData
                AddHandler ProntoLib.BluetoothEx.OnBluetoothStatus, AddressOf OnBluetoothStatus
                AddHandler ProntoLib.BluetoothEx.OnCodeOfDeviceChanged, AddressOf OnCodeOfDeviceChanged
                AddHandler ProntoLib.BluetoothEx.OnConnection, AddressOf OnConnection
                AddHandler ProntoLib.BluetoothEx.OnDeviceDataUpdated, AddressOf OnDeviceDataUpdated
                AddHandler ProntoLib.BluetoothEx.OnDeviceServicesAvailable, AddressOf OnDeviceServicesAvailable
                AddHandler ProntoLib.BluetoothEx.OnDisconnection, AddressOf OnDisconnection
                AddHandler ProntoLib.BluetoothEx.OnDiscoverDevicesEnd, AddressOf OnDiscoverDevicesEnd
                AddHandler ProntoLib.BluetoothEx.OnHIDStatusChanged, AddressOf OnHIDStatusChanged
                AddHandler ProntoLib.BluetoothEx.OnIdentityChanged, AddressOf OnIdentityChanged
                AddHandler ProntoLib.BluetoothEx.OnLinkKeyNotify, AddressOf OnLinkKeyNotify
                AddHandler ProntoLib.BluetoothEx.OnLinkKeyRevoked, AddressOf OnLinkKeyRevoked
                AddHandler ProntoLib.BluetoothEx.OnPageTimeoutChanged, AddressOf OnPageTimeoutChanged
                AddHandler ProntoLib.BluetoothEx.OnPairingRequest, AddressOf OnPairingRequest
                AddHandler ProntoLib.BluetoothEx.OnPairingResult, AddressOf OnPairingResult
                AddHandler ProntoLib.BluetoothEx.OnPANAdapterTypeChanged, AddressOf OnPANAdapterTypeChanged
                AddHandler ProntoLib.BluetoothEx.OnPANNumberOfPeersChanged, AddressOf OnPANNumberOfPeersChanged
                AddHandler ProntoLib.BluetoothEx.OnPANStatusChanged, AddressOf OnPANStatusChanged
                AddHandler ProntoLib.BluetoothEx.OnPowerModeChange, AddressOf OnPowerModeChange
                AddHandler ProntoLib.BluetoothEx.OnRoleSwitch, AddressOf OnRoleSwitch
                AddHandler ProntoLib.BluetoothEx.OnStackDown, AddressOf OnStackDown
                AddHandler ProntoLib.BluetoothEx.OnStackUp, AddressOf OnStackUp
                AddHandler ProntoLib.BluetoothEx.OnUpdateDeviceDataEnd, AddressOf OnUpdateDeviceDataEnd
            End If
            ' Localizes every control and the Strings fields from the same language file, and
            ' wires Enter and Escape to the OK and Cancel buttons.
            With m_FormReader
                .LocalizeControls(C_BLUETOOTHDEVICES_LANGFILE, Nothing)

                .LocalizeStrings(Strings, C_BLUETOOTHDEVICES_LANGFILE, "")
                .SetDefaultButton(BT_OK)
                .SetCancelButton(BT_Cancel)

            End With

            ' Only created when still Nothing, so an object assigned from outside before this
            ' point is kept.
            If objBluetoothAuthenticationRequest Is Nothing Then
                objBluetoothAuthenticationRequest = New BluetoothAuthenticationRequest()
            End If
            objBluetoothAuthenticationRequest.Hide()

            ' Each child form is created once and hidden; the Handles clauses on their Event_Done
            ' events work because the fields are declared WithEvents.
            objfrmAddBluetoothDevice = New frmAddBluetoothDevice
            objfrmAddBluetoothDevice.Hide()

            objfrmBluetoothDeviceProperty = New frmBluetoothDeviceProperty
            objfrmBluetoothDeviceProperty.Hide()

            objfrmBluetoothIdentity = New frmBluetoothIdentity
            objfrmBluetoothIdentity.Hide()

            objfrmBluetoothConnectionsRunning = New frmBluetoothConnectionsRunning
            objfrmBluetoothConnectionsRunning.Hide()

            objfrmBluetoothSettings = New frmBluetoothSettings
            objfrmBluetoothSettings.Hide()


            ' Fills the list once so it is ready before the first ShowMe, which fills it again.
            FillBTDeviceList()

            ManageButtonVisibiltyRemoveAndProperty()
            SelectFirstBTDeviceList()
            Timer_ChangeRole.Enabled = False

            CB_BluetoothSwitch.Focus()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Setting index 0 on an empty list throws; the exception is swallowed, so an empty list stays
    ''' without a selection.
    ''' </summary>
    Private Sub SelectFirstBTDeviceList()
        Try
            LB_RegisteredBluetoothDevices.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' An index past the end throws and falls back to the first row. For example, with rows 0 to 2,
    ''' removing row 2 leaves two rows, setting index 2 fails, and row 0 is selected.
    ''' </summary>
    Private Sub SelectDeviceIndexBTDeviceList(ByVal intIndex As Integer)
        Try
            LB_RegisteredBluetoothDevices.SelectedIndex = intIndex
        Catch ex As Exception
            SelectFirstBTDeviceList()
        End Try
    End Sub

    ''' <summary>
    ''' Selects the row whose stored address equals the given string. When no row matches, the
    ''' selection stays as it is; if a row is not a display object, the cast throws and the first
    ''' row is selected.
    ''' </summary>
    Private Sub SelectDeviceInBTDeviceList(ByVal strBTAdress As String)
        Try
            Dim x As Integer
            For x = 0 To LB_RegisteredBluetoothDevices.Items.Count - 1
                If (CType(LB_RegisteredBluetoothDevices.Items.Item(x), clsBluetoothDeviceDisplay).BTAddress = strBTAdress) Then
                    LB_RegisteredBluetoothDevices.SelectedIndex = x
                    Exit Sub
                End If
            Next
        Catch ex As Exception
            SelectFirstBTDeviceList()
        End Try
    End Sub


    ''' <summary>
    ''' Rebuilds the list from the library's device collection and lists only devices whose PIN is
    ''' not empty. Each device has its own Try, so a device whose PIN or user data throws is left
    ''' out and the rest still appear.
    ''' </summary>
    Private Sub FillBTDeviceList()
        Try
            Dim btDevice As BluetoothDevice

            LB_RegisteredBluetoothDevices.Items.Clear()
            Dim objClsBluetoothDeviceDisplay As clsBluetoothDeviceDisplay

            ' The rows follow the order in which Devices.Values returns them; nothing is sorted
            ' here.
            For Each btDevice In Devices.Values
                Try
                    If (Not btDevice Is Nothing) Then
                        ' A PIN of Nothing throws here, and the inner Catch skips that device.
                        If (btDevice.PIN.Length > 0) Then
                            objClsBluetoothDeviceDisplay = New clsBluetoothDeviceDisplay(btDevice.Name, btDevice.PIN, btDevice.Address.ToString, btDevice.UserData(C_BLUETOOTH_XML_KEY_USERNAME))
                            LB_RegisteredBluetoothDevices.Items.Add(objClsBluetoothDeviceDisplay)

                        End If
                    End If
                Catch ex As Exception

                End Try
            Next


        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Remove and Property act on the selected row, so they are hidden and disabled whenever the
    ''' list is empty; every caller runs this right after refilling the list.
    ''' </summary>
    Private Sub ManageButtonVisibiltyRemoveAndProperty()
        If (LB_RegisteredBluetoothDevices.Items.Count = 0) Then
            BT_Property.Visible = False
            BT_Property.Enabled = False
            BT_RemoveDevice.Visible = False
            BT_RemoveDevice.Enabled = False
        Else
            BT_Property.Visible = True
            BT_Property.Enabled = True
            BT_RemoveDevice.Visible = True
            BT_RemoveDevice.Enabled = True
        End If
    End Sub

    Private Sub BT_AddDevice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_AddDevice.Click
        Try
            OnAddDevice()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' MyInit gets this form as its argument before the dialog is shown; the result comes back
    ''' through OnEvent_AddBluetoothDeviceDone.
    ''' </summary>
    Private Sub OnAddDevice()
        Try
            objfrmAddBluetoothDevice.MyInit(Me)
            objfrmAddBluetoothDevice.Show()
            objfrmAddBluetoothDevice.BringToFront()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub BT_RemoveDevice_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_RemoveDevice.Click
        OnRemoveRegistration()
    End Sub

    ''' <summary>
    ''' Asks for confirmation before removing. With no selection, SelectedItem is Nothing, ToString
    ''' throws, and the Catch drops the request without showing a box.
    ''' </summary>
    Private Sub OnRemoveRegistration()
        Try
            Dim strMsg As String
            ' Saved now because the answer comes back later in MB_RemoveRegisteredBTDevicedone,
            ' after the selection may have changed.
            m_intIndexOfRemovedDevice = LB_RegisteredBluetoothDevices.SelectedIndex
            ' The question ends with the text the list shows, so the user name when set, otherwise
            ' the device name.
            strMsg = Strings.txt_RemoveBluetoothDevice & " " & CType(LB_RegisteredBluetoothDevices.SelectedItem, clsBluetoothDeviceDisplay).ToString
            MsgBox.Show(strMsg, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.BT3, AddressOf MB_RemoveRegisteredBTDevicedone)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Looks up the saved row's device by address, unpairs it and raises the removal event, then
    ''' rebuilds the list and tries to keep the same row position. When the device is no longer
    ''' found, only the refresh runs.
    ''' </summary>
    Private Sub RemoveRegisteredBTDevice()
        Try
            Dim btAddress As BT_ADDR
            Dim btDevice As BluetoothDevice

            ' Uses the saved index, not the current selection, so the row that was confirmed is
            ' the one removed.
            btAddress = New BT_ADDR(CType(LB_RegisteredBluetoothDevices.Items.Item(m_intIndexOfRemovedDevice), clsBluetoothDeviceDisplay).BTAddress)
            btDevice = Devices.FindDeviceFromAddress(btAddress)

            If Not (btDevice Is Nothing) Then
                ' After Unpair the device is expected to drop out of the list on the refill below,
                ' since only devices with a PIN are listed.
                btDevice.Unpair(True)

                ' Raised only when a device object was found and unpaired.
                RaiseEvent Event_RemoveRegisteredBluetoothDevice(btAddress.ToString)
            End If

            FillBTDeviceList()
            ManageButtonVisibiltyRemoveAndProperty()
            ' Row position, not address, is restored, so the entry that moved into the removed
            ' row's place gets selected.
            SelectDeviceIndexBTDeviceList(m_intIndexOfRemovedDevice)
            LB_RegisteredBluetoothDevices.Focus()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only Yes removes; No and any other result leave the list as it is.
    ''' </summary>
    Private Sub MB_RemoveRegisteredBTDevicedone(ByVal result As System.Windows.Forms.DialogResult)
        Select Case result
            Case DialogResult.Yes
                RemoveRegisteredBTDevice()
            Case DialogResult.No
        End Select
    End Sub


    Private Sub BT_Property_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Property.Click
        Try
            OnBTProperty()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the property form for the selected device. The True argument here differs from the
    ''' False passed after adding a new device. With no selection, the cast of Nothing leads to an
    ''' exception that the Catch swallows, so the form does not open.
    ''' </summary>
    Private Sub OnBTProperty()
        Try
            Dim btAddress As BT_ADDR
            btAddress = New BT_ADDR(CType(LB_RegisteredBluetoothDevices.SelectedItem, clsBluetoothDeviceDisplay).BTAddress)
            ' FindDeviceFromAddress may return Nothing; that case is left to the property form's
            ' MyInit.
            objfrmBluetoothDeviceProperty.MyInit(Devices.FindDeviceFromAddress(btAddress), True)
            objfrmBluetoothDeviceProperty.Show()
            objfrmBluetoothDeviceProperty.BringToFront()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Identity and Settings both run MyInit before Show, so each opening shows the current values.
    ''' </summary>
    Private Sub OnBTIdentity()
        Try
            objfrmBluetoothIdentity.MyInit()
            objfrmBluetoothIdentity.Show()
            objfrmBluetoothIdentity.BringToFront()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OnSettings()
        Try
            objfrmBluetoothSettings.MyInit()
            objfrmBluetoothSettings.Show()
            objfrmBluetoothSettings.BringToFront()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Whenever the settings form closes, this form comes back to the front.
    ''' </summary>
    Private Sub OnEvent_BluetoothSettingsDone() Handles objfrmBluetoothSettings.Event_Done
        Me.Show()
        Me.BringToFront()
    End Sub

    Private Sub OnRunningBluetoothConnections()
        Try
            objfrmBluetoothConnectionsRunning.MyInit()
            objfrmBluetoothConnectionsRunning.Show()
            objfrmBluetoothConnectionsRunning.BringToFront()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same return step for the running-connections form.
    ''' </summary>
    Private Sub OnEvent_BluetoothConnectionsRunningDone() Handles objfrmBluetoothConnectionsRunning.Event_Done
        Me.Show()
        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' Cancel only hides the form and leaves the stack and the automatic-stop flag unchanged.
    ''' </summary>
    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        Me.Hide()
    End Sub

    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        OnOK()
    End Sub

    ''' <summary>
    ''' Applies the switch. Turning it off is refused while baseband connections exist. Turning it
    ''' off or on when the stack differs goes through the status box, and the form is hidden in
    ''' StatusBox_Callback. In every other case the form is hidden at once.
    ''' </summary>
    Private Sub OnOK()
        Try
            ' A manual OK takes over from any automatic start, so the stop timer turns itself off
            ' on its next tick.
            boAutomaticBluetoothStart = False
            Try
                If (CB_BluetoothSwitch.Checked = False) Then
                    Try
                        ' Example: with one active baseband link the message is shown, and closing
                        ' it hides the form with Bluetooth still on.
                        If (BasebandConnections.Length > 0) Then
                            MsgBox.Show(Strings.txt_CantStopBluetoothWhileDeviceConnected, MsgBox.enButtons.Ok, MsgBox.enDefaultBt.BT2, AddressOf MB_StopBluetoothRefused)
                            Exit Sub
                        End If
                    Catch ex As Exception

                    End Try

                    ' When the stack is already down, Stop is still called and the code falls
                    ' through to Me.Hide, since the checked-only block below is skipped.
                    If Not (IsBluetoothRunning()) Then
                        [Stop]()
                    Else
                        ' Passes the checkbox value, which is False on this path; the form hides
                        ' once the switch has finished.
                        SwitchBluetooth(CB_BluetoothSwitch.Checked, AddressOf StatusBox_Callback)
                        Exit Sub
                    End If

                End If
            Catch ex As Exception

            End Try
            Try
                ' The on path only acts when the stack is not running; if it is running already,
                ' the form is simply hidden.
                If (CB_BluetoothSwitch.Checked = True) Then
                    If Not (IsBluetoothRunning()) Then
                        Try
                            ' Calls Stop before starting, with its own Catch so a failing Stop
                            ' does not stop the start request.
                            [Stop]()
                        Catch ex As Exception

                        End Try
                        SwitchBluetooth(CB_BluetoothSwitch.Checked, AddressOf StatusBox_Callback)
                        Exit Sub
                    End If
                End If
            Catch ex As Exception

            End Try

            ' Reached when no switch was needed or when the stop was done directly without the
            ' status box.
            Me.Hide()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Hides the form once the user has confirmed the refused stop.
    ''' </summary>
    Private Sub MB_StopBluetoothRefused(ByVal result As System.Windows.Forms.DialogResult)
        Me.Hide()
    End Sub

    ''' <summary>
    ''' The result is not checked: on failure the error box has already been shown by
    ''' StatusBoxCallback, and the form hides either way.
    ''' </summary>
    Private Sub StatusBox_Callback(ByVal success As Boolean)
        Me.Hide()
    End Sub

    Private Sub OnEvent_IdentitySetDone() Handles objfrmBluetoothIdentity.Event_Done
        Me.Show()
        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' The list is rebuilt and the edited device reselected only when the property form reports OK;
    ''' the form comes to the front in both cases.
    ''' </summary>
    Private Sub OnEvent_PropertySetDone(ByVal boOK As Boolean, ByVal strBTAdress As String) Handles objfrmBluetoothDeviceProperty.Event_Done
        If (boOK = True) Then
            FillBTDeviceList()
            ManageButtonVisibiltyRemoveAndProperty()
            ' Reselects by address, because a changed user name can change the text shown.
            SelectDeviceInBTDeviceList(strBTAdress)
            LB_RegisteredBluetoothDevices.Focus()
        End If
        Me.Show()
        Me.BringToFront()
    End Sub

    ''' <summary>
    ''' After a device is added, opens the property form for it. When the add is cancelled, or the
    ''' address no longer matches a known device, this form comes back instead.
    ''' </summary>
    Private Sub OnEvent_AddBluetoothDeviceDone(ByVal boOK As Boolean, ByVal strBTAddress As String) Handles objfrmAddBluetoothDevice.Event_Done
        Try
            Dim btAddress As BT_ADDR
            ' The address is parsed before boOK is checked, so a cancelled add still builds a
            ' BT_ADDR from the string that was passed in.
            btAddress = New BT_ADDR(strBTAddress)

            If Not (boOK = True) Then
                Me.Show()
                Me.BringToFront()
                Exit Sub
            End If
            Dim btDevice As BluetoothDevice

            ' The lookup goes by address, since the add form reports only the address string.
            btDevice = Devices.FindDeviceFromAddress(btAddress)
            If (btDevice Is Nothing) Then
                Me.Show()
                Me.BringToFront()
                Exit Sub
            End If
            ' False marks the new-device case; OnEvent_PropertySetDone then refreshes the list
            ' when it reports OK.
            objfrmBluetoothDeviceProperty.MyInit(btDevice, False)
            objfrmBluetoothDeviceProperty.Show()
            objfrmBluetoothDeviceProperty.BringToFront()
        Catch ex As Exception

        End Try
    End Sub


#End Region

#End Region


#Region "BluetoothStatus"

    ''' <summary>
    ''' Speaks one status line. The unerasable flag is passed as the third argument of
    ''' SpeakerSystem.speak, and errors from the speaker are ignored.
    ''' </summary>
    Private Sub SpeakBluetoothStatus(ByVal Text As String)
        Try
            SpeakerSystem.speak(Text, Nothing, boBluetoothStatus_Speak_Unerasable)
        Catch ex As Exception
            
        End Try
    End Sub

    ''' <summary>
    ''' Writes one line followed by " Time = " and the local time as text from
    ''' Pronto.DateTime.Time2HMSStr. If the writer was never opened, the NullReferenceException is
    ''' swallowed and the line is dropped.
    ''' </summary>
    Private Sub PrintBluetoothStatus(ByVal Text As String)
        Try
            Dim dtStartTime As System.DateTime
            ' This value is replaced on the next line; only the result of GetLocalTime is used.
            dtStartTime = New System.DateTime
            dtStartTime = Pronto.DateTime.GetLocalTime
            Dim strTime As String
            strTime = Pronto.DateTime.Time2HMSStr(dtStartTime)

            StreamWriterBluetoothStatusDump.WriteLine(Text & " Time = " & strTime)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Opens the dump file on the storage card for appending, so earlier runs are kept, and writes
    ''' a start banner. An open writer is flushed and closed first, so calling this twice does not
    ''' leave two writers on the same file.
    ''' </summary>
    Private Sub Start_PrintBluetoothStatus()
        Try
            Dim strFilePath As String
            strFilePath = Global.Pronto.Strings.Pathes.StorageCard & "\Pronto_Bluetooth_Status_Dump.txt"

            If Not (StreamWriterBluetoothStatusDump Is Nothing) Then
                StreamWriterBluetoothStatusDump.Flush()
                StreamWriterBluetoothStatusDump.Close()
            End If

            StreamWriterBluetoothStatusDump = IO.File.AppendText(strFilePath)
            ' AutoFlush writes every line to the file at once, so the dump stays up to date even
            ' if the program ends without closing the writer.
            StreamWriterBluetoothStatusDump.AutoFlush = True
            StreamWriterBluetoothStatusDump.WriteLine("************************* Dump Start **************************")
            StreamWriterBluetoothStatusDump.WriteLine("****************************************************************")
            StreamWriterBluetoothStatusDump.WriteLine("****************************************************************")
        Catch ex As Exception

        End Try
    End Sub    

    ''' <summary>
    ''' Every status handler below follows one pattern: the print branch writes the handler name
    ''' with its details to the dump, and the speak branch says a longer "Bluetooth Status"
    ''' sentence. A Nothing device name becomes an empty string, and any exception, such as a
    ''' Nothing device, ends the handler without output.
    ''' </summary>
    Private Sub OnAVDTPStateChanged(ByVal Device As BluetoothDevice, ByVal State As AVDTP_STATE)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                Dim strAVDTPState As String

                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                ' Maps the three named AVDTP states to words; any other state value gives an empty
                ' word, so the line still gets written.
                Select Case State
                    Case ProntoLib.BluetoothEx.AVDTP_STATE.DISCONNECTED
                        strAVDTPState = "disconnected"
                    Case ProntoLib.BluetoothEx.AVDTP_STATE.STREAMING
                        strAVDTPState = "streaming "
                    Case ProntoLib.BluetoothEx.AVDTP_STATE.SUSPENDED
                        strAVDTPState = "suspended "
                    Case Else
                        strAVDTPState = ""
                End Select
                Dim strPrintText As String = "OnAVDTPStateChanged " & strDevice & " " & strAVDTPState
                PrintBluetoothStatus(strPrintText)

            End If

            ' The speak branch repeats the mapping, so the two outputs can be worded differently.
            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                Dim strAVDTPState As String

                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Select Case State
                    Case ProntoLib.BluetoothEx.AVDTP_STATE.DISCONNECTED
                        strAVDTPState = "disconnected"
                    Case ProntoLib.BluetoothEx.AVDTP_STATE.STREAMING
                        strAVDTPState = "streaming "
                    Case ProntoLib.BluetoothEx.AVDTP_STATE.SUSPENDED
                        strAVDTPState = "suspended "
                    Case Else
                        strAVDTPState = ""
                End Select
                Dim strBluetoothStatus As String = "Bluetooth Status A V D T P State  changed " & strDevice & " " & strAVDTPState
                SpeakBluetoothStatus(strBluetoothStatus)

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Carries no data; it only marks the start of a device-data update.
    ''' </summary>
    Private Sub OnBeginUpdateDeviceData()
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnBeginUpdateDeviceData "
                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String
                strBluetoothStatus = "Bluetooth Status begin update device data"
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Running.ToString gives "True" or "False" in both the dump and the speech.
    ''' </summary>
    Private Sub OnBluetoothStatus(ByVal Running As Boolean)
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnBluetoothStatus running  " & Running.ToString
                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String = "Bluetooth Status running  " & Running.ToString
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The class-of-device value is output as a plain decimal number.
    ''' </summary>
    Private Sub OnCodeOfDeviceChanged(ByVal COD As Integer)
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnCodeOfDeviceChanged COD =  " & COD.ToString
                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String = "Bluetooth Status Code Of Device Changed  =  " & COD.ToString
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Besides the status output, queues the device for a role switch when its user data asks for
    ''' master or slave. The queueing sits in its own Try, so a failure in the output part does not
    ''' stop it.
    ''' </summary>
    Private Sub OnConnection(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Short, ByVal LinkType As BT_LINK_TYPE, ByVal Encrypted As Boolean)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If

                Dim strPrintText As String = "OnConnection " & strDevice

                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Dim strBluetoothStatus As String = "Bluetooth Status on connection " & strDevice
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
        ' Reads the change-role user-data value and compares it with the master and slave values;
        ' any other value, "not" included, queues nothing.
        Try
            Dim boChangeRole As Boolean
            boChangeRole = False

            If (Device.UserData(XMLKeyUserData_ChangeRole) = C_BLUETOOTH_XML_KEY_CHANGEROLE_MASTER) Then
                boChangeRole = True
            End If

            If (Device.UserData(XMLKeyUserData_ChangeRole) = C_BLUETOOTH_XML_KEY_CHANGEROLE_SLAVE) Then
                boChangeRole = True
            End If

            If boChangeRole Then
                ' Adds the address without checking for duplicates, so a device that reconnects
                ' before it has been handled appears twice.
                m_aryLiChangeRoleDevices.Add(Device.Address.ToString)
                ' Resets the shared try counter, which also gives the entries already waiting a
                ' fresh budget.
                m_ChangeRoleTrys = 0
                ' The interval is read again from the settings form for each queued connection, so
                ' a changed setting applies from the next connection on.
                Timer_ChangeRole.Interval = objfrmBluetoothSettings.GetChangeRoleTimerTime
                Timer_ChangeRole.Enabled = True
            End If

        Catch ex As Exception

        End Try
    End Sub
    
    ''' <summary>
    ''' Device-based handler; the device name is the only detail output.
    ''' </summary>
    Private Sub OnDeviceDataUpdated(ByVal Device As BluetoothDevice)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If

                Dim strPrintText As String = "OnDeviceDataUpdated " & strDevice
                PrintBluetoothStatus(strPrintText)

            End If

            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Dim strBluetoothStatus As String = "Bluetooth Status On Device Data Updated " & strDevice
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same pattern; the available services themselves are not listed.
    ''' </summary>
    Private Sub OnDeviceServicesAvailable(ByVal Device As BluetoothDevice)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If

                Dim strPrintText As String = "OnDeviceServicesAvailable " & strDevice
                PrintBluetoothStatus(strPrintText)

            End If

            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If

                Dim strBluetoothStatus As String = "Bluetooth Status On Device Services Available " & strDevice
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Outputs the number of devices found when discovery ends.
    ''' </summary>
    Private Sub OnDiscoverDevicesEnd(ByVal DeviceCount As Integer)
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnDiscoverDevicesEnd DeviceCount =  " & DeviceCount.ToString
                PrintBluetoothStatus(strPrintText)

            End If

            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String = "Bluetooth Status On Discover Devices End. Device Count  =  " & DeviceCount.ToString
                SpeakBluetoothStatus(strBluetoothStatus)

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps the six named HID states to text, with any other value giving an empty string, and adds
    ''' the reason code as a number.
    ''' </summary>
    Private Sub OnHIDStatusChanged(ByVal HIDState As HID_STATE, ByVal Reason As Integer)
        Try

            If boBluetoothStatus_Print Then
                Dim strHIDState As String
                Select Case HIDState
                    Case ProntoLib.BluetoothEx.HID_STATE.CONNECT_FAILED
                        strHIDState = "CONNEC FAILED"
                    Case ProntoLib.BluetoothEx.HID_STATE.CONNECTED
                        strHIDState = "CONNECTED "
                    Case ProntoLib.BluetoothEx.HID_STATE.DISCONNECT_FAILED
                        strHIDState = "DISCONNECT FAILED "
                    Case ProntoLib.BluetoothEx.HID_STATE.DISCONNECTED
                        strHIDState = "DISCONNECT  "
                    Case ProntoLib.BluetoothEx.HID_STATE.SDP_QUERY_FAILED
                        strHIDState = "SDP QUERY FAILED  "
                    Case ProntoLib.BluetoothEx.HID_STATE.UNKNOWN
                        strHIDState = "UNKNOWN  "
                    Case Else
                        strHIDState = ""
                End Select

                Dim strPrintText As String = "OnHIDStatusChanged " & strHIDState & " Reason = " & Reason.ToString
                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strHIDState As String
                Select Case HIDState
                    Case ProntoLib.BluetoothEx.HID_STATE.CONNECT_FAILED
                        strHIDState = "CONNEC FAILED"
                    Case ProntoLib.BluetoothEx.HID_STATE.CONNECTED
                        strHIDState = "CONNECTED "
                    Case ProntoLib.BluetoothEx.HID_STATE.DISCONNECT_FAILED
                        strHIDState = "DISCONNECT FAILED "
                    Case ProntoLib.BluetoothEx.HID_STATE.DISCONNECTED
                        strHIDState = "DISCONNECT  "
                    Case ProntoLib.BluetoothEx.HID_STATE.SDP_QUERY_FAILED
                        strHIDState = "SDP QUERY FAILED  "
                    Case ProntoLib.BluetoothEx.HID_STATE.UNKNOWN
                        strHIDState = "UNKNOWN  "
                    Case Else
                        strHIDState = ""
                End Select
                Dim strBluetoothStatus As String = "Bluetooth Status On HID Status Changed " & strHIDState & " Reason = " & Reason.ToString
                SpeakBluetoothStatus(strBluetoothStatus)

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Name is added as it is; if it is Nothing, the line simply ends after the label.
    ''' </summary>
    Private Sub OnIdentityChanged(ByVal Name As String)
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnIdentityChanged Name =  " & Name
                PrintBluetoothStatus(strPrintText)
            End If
            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String = "Bluetooth Status On Identity Changed. Name  =  " & Name
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only the device name and the key type number are output; the link key bytes are neither
    ''' written nor spoken.
    ''' </summary>
    Private Sub OnLinkKeyNotify(ByVal Device As BluetoothDevice, ByVal LinkKey() As Byte, ByVal KeyType As Byte)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If

                Dim strPrintText As String = "OnLinkKeyNotify " & strDevice & " KeyType = " & KeyType.ToString
                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If

                Dim strBluetoothStatus As String = "Bluetooth Status On Link Key Notify " & strDevice & " KeyType = " & KeyType.ToString
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Same output as OnLinkKeyNotify, with a different label; the key bytes are not output here
    ''' either.
    ''' </summary>
    Private Sub OnLinkKeyRevoked(ByVal Device As BluetoothDevice, ByVal LinkKey() As Byte, ByVal KeyType As Byte)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If

                Dim strPrintText As String = "OnLinkKeyRevoked " & strDevice & " KeyType = " & KeyType.ToString
                PrintBluetoothStatus(strPrintText)

            End If

            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If

                Dim strBluetoothStatus As String = "Bluetooth Status On Link Key Revoked " & strDevice & " KeyType = " & KeyType.ToString
                SpeakBluetoothStatus(strBluetoothStatus)

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The new page timeout is output as a plain number.
    ''' </summary>
    Private Sub OnPageTimeoutChanged(ByVal Timeout As Integer)
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnPageTimeoutChanged Timeout =  " & Timeout.ToString
                PrintBluetoothStatus(strPrintText)
            End If
            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String = "Bluetooth Status On Page Timeout Changed. Timeout  =  " & Timeout.ToString
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only reports the pairing request; nothing here answers it.
    ''' </summary>
    Private Sub OnPairingRequest(ByVal Device As BluetoothDevice)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Dim strPrintText As String = "OnPairingRequest " & strDevice
                PrintBluetoothStatus(strPrintText)
            End If
            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Dim strBluetoothStatus As String = "Bluetooth Status On Pairing Request " & strDevice
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The Succesfull flag is output as "True" or "False".
    ''' </summary>
    Private Sub OnPairingResult(ByVal Device As BluetoothDevice, ByVal Succesfull As Boolean)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Dim strPrintText As String = "OnPairingResult " & strDevice & " Succesfull = " & Succesfull.ToString
                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Dim strBluetoothStatus As String = "Bluetooth Status On Pairing Result " & strDevice & " Succesfull = " & Succesfull.ToString
                SpeakBluetoothStatus(strBluetoothStatus)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The adapter type string is added as it is.
    ''' </summary>
    Private Sub OnPANAdapterTypeChanged(ByVal Adaptertyp As String)
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnPANAdapterTypeChanged Adaptertyp =  " & Adaptertyp
                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String = "Bluetooth Status On PAN Adapte rType Changed. Adaptertyp  =  " & Adaptertyp
                SpeakBluetoothStatus(strBluetoothStatus)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Outputs how many PAN peers are connected.
    ''' </summary>
    Private Sub OnPANNumberOfPeersChanged(ByVal NoOfPeersConnected As Integer)
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnPANNumberOfPeersChanged Count =  " & NoOfPeersConnected.ToString
                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String = "Bluetooth Status On PAN Number Of Peers Changed Count  =  " & NoOfPeersConnected.ToString
                SpeakBluetoothStatus(strBluetoothStatus)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps the five named PAN states to text; other values give an empty string.
    ''' </summary>
    Private Sub OnPANStatusChanged(ByVal PANState As PAN_STATE)
        Try

            If boBluetoothStatus_Print Then
                Dim strPANState As String
                Select Case PANState
                    Case ProntoLib.BluetoothEx.PAN_STATE.BOUND
                        strPANState = "BOUND"
                    Case ProntoLib.BluetoothEx.PAN_STATE.CONNECTED
                        strPANState = "CONNECTED "
                    Case ProntoLib.BluetoothEx.PAN_STATE.DISCONNECT
                        strPANState = "DISCONNECT "
                    Case ProntoLib.BluetoothEx.PAN_STATE.UNBOUND
                        strPANState = "UNBOUND  "
                    Case ProntoLib.BluetoothEx.PAN_STATE.UNKNOWN
                        strPANState = "UNKNOWN  "
                    Case Else
                        strPANState = ""
                End Select
                Dim strPrintText As String = "OnPANStatusChanged  PANState = " & strPANState
                PrintBluetoothStatus(strPrintText)

            End If

            If boBluetoothStatus_Speak Then
                Dim strPANState As String
                Select Case PANState
                    Case ProntoLib.BluetoothEx.PAN_STATE.BOUND
                        strPANState = "BOUND"
                    Case ProntoLib.BluetoothEx.PAN_STATE.CONNECTED
                        strPANState = "CONNECTED "
                    Case ProntoLib.BluetoothEx.PAN_STATE.DISCONNECT
                        strPANState = "DISCONNECT "
                    Case ProntoLib.BluetoothEx.PAN_STATE.UNBOUND
                        strPANState = "UNBOUND  "
                    Case ProntoLib.BluetoothEx.PAN_STATE.UNKNOWN
                        strPANState = "UNKNOWN  "
                    Case Else
                        strPANState = ""
                End Select
                Dim strBluetoothStatus As String = "Bluetooth Status On PAN Status Changed " & strPANState
                SpeakBluetoothStatus(strBluetoothStatus)

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps the named power modes to text and adds the interval. The interval text follows the mode
    ''' word directly, so only the trailing spaces in the mode words separate the two.
    ''' </summary>
    Private Sub OnPowerModeChange(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Short, ByVal PowerMode As BT_MODE, ByVal PowerModeInterval As Integer)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                Dim strBT_MODE As String

                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Select Case PowerMode
                    Case ProntoLib.BluetoothEx.BT_MODE.ACTIVE
                        strBT_MODE = "ACTIVE"
                    Case ProntoLib.BluetoothEx.BT_MODE.HOLD
                        strBT_MODE = "HOLD "
                    Case ProntoLib.BluetoothEx.BT_MODE.PARK
                        strBT_MODE = "PARK "
                    Case ProntoLib.BluetoothEx.BT_MODE.SNIFF
                        strBT_MODE = "SNIFF  "
                    Case ProntoLib.BluetoothEx.BT_MODE.UNKNOWN
                        strBT_MODE = "UNKNOWN  "
                    Case Else
                        strBT_MODE = ""
                End Select

                Dim strPrintText As String = "OnPowerModeChange " & strDevice & " PowerMode = " & strBT_MODE & "PowerModeInterval = " & PowerModeInterval.ToString
                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                Dim strBT_MODE As String

                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Select Case PowerMode
                    Case ProntoLib.BluetoothEx.BT_MODE.ACTIVE
                        strBT_MODE = "ACTIVE"
                    Case ProntoLib.BluetoothEx.BT_MODE.HOLD
                        strBT_MODE = "HOLD "
                    Case ProntoLib.BluetoothEx.BT_MODE.PARK
                        strBT_MODE = "PARK "
                    Case ProntoLib.BluetoothEx.BT_MODE.SNIFF
                        strBT_MODE = "SNIFF  "
                    Case ProntoLib.BluetoothEx.BT_MODE.UNKNOWN
                        strBT_MODE = "UNKNOWN  "
                    Case Else
                        strBT_MODE = ""
                End Select

                Dim strBluetoothStatus As String = "Bluetooth Status  On Power Mode Change " & strDevice & " Power Mode = " & strBT_MODE & "Power Mode Interval = " & PowerModeInterval.ToString
                SpeakBluetoothStatus(strBluetoothStatus)

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Reports the role a device ended up with, which includes the switches requested by
    ''' OnTryChangeBTRole.
    ''' </summary>
    Private Sub OnRoleSwitch(ByVal Device As BluetoothDevice, ByVal BTRole As BT_ROLE)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                Dim strBTRole As String

                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Select Case BTRole
                    Case ProntoLib.BluetoothEx.BT_ROLE.MASTER
                        strBTRole = "MASTER"
                    Case ProntoLib.BluetoothEx.BT_ROLE.SLAVE
                        strBTRole = "SLAVE "
                    Case ProntoLib.BluetoothEx.BT_ROLE.UNKNOWN
                        strBTRole = "UNKNOWN "
                    Case Else
                        strBTRole = ""
                End Select

                Dim strPrintText As String = "OnRoleSwitch " & strDevice & " BTRole = " & strBTRole
                PrintBluetoothStatus(strPrintText)

            End If

            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                Dim strBTRole As String

                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Select Case BTRole
                    Case ProntoLib.BluetoothEx.BT_ROLE.MASTER
                        strBTRole = "MASTER"
                    Case ProntoLib.BluetoothEx.BT_ROLE.SLAVE
                        strBTRole = "SLAVE "
                    Case ProntoLib.BluetoothEx.BT_ROLE.UNKNOWN
                        strBTRole = "UNKNOWN "
                    Case Else
                        strBTRole = ""
                End Select

                Dim strBluetoothStatus As String = "Bluetooth Status  On Role Switch " & strDevice & " Role = " & strBTRole
                SpeakBluetoothStatus(strBluetoothStatus)

            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Stack down and up events carry no data and only output their label.
    ''' </summary>
    Private Sub OnStackDown()
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnStackDown "
                PrintBluetoothStatus(strPrintText)
            End If
            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String = "Bluetooth Status On Stack Down"
                SpeakBluetoothStatus(strBluetoothStatus)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub OnStackUp()
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnStackUp "
                PrintBluetoothStatus(strPrintText)
            End If
            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String = "Bluetooth Status On Stack Up"
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Marks the end of a device-data update, the counterpart of OnBeginUpdateDeviceData.
    ''' </summary>
    Private Sub OnUpdateDeviceDataEnd()
        Try

            If boBluetoothStatus_Print Then
                Dim strPrintText As String = "OnUpdateDeviceDataEnd "
                PrintBluetoothStatus(strPrintText)
            End If
            If boBluetoothStatus_Speak Then
                Dim strBluetoothStatus As String = "Bluetooth Status On Update Device Data End"
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Outputs the device name and the disconnect reason as a number; a queued role switch for this
    ''' device stays queued until it connects again or the try limit clears it.
    ''' </summary>
    Private Sub OnDisconnection(ByVal Device As BluetoothDevice, ByVal ConnectionHandle As Short, ByVal Reason As Byte)
        Try

            If boBluetoothStatus_Print Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Dim strPrintText As String = "OnDisconnection " & strDevice & " Reason = " & Reason.ToString
                PrintBluetoothStatus(strPrintText)
            End If

            If boBluetoothStatus_Speak Then
                Dim strDevice As String
                If Device.Name Is Nothing Then
                    strDevice = ""
                Else
                    strDevice = Device.Name
                End If
                Dim strBluetoothStatus As String = "Bluetooth Status On Disconnection " & strDevice & " Reason = " & Reason.ToString
                SpeakBluetoothStatus(strBluetoothStatus)
            End If

        Catch ex As Exception

        End Try
    End Sub

#End Region


#End Region

End Class
