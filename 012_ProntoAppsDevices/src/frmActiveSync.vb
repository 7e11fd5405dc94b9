' A form for choosing a registered Bluetooth device and starting or stopping ActiveSync over it;
' stopping switches ActiveSync back to USB mode. Whether Bluetooth or USB ActiveSync is running is
' found by scanning the network interfaces for fixed adapter names. The constructor localizes the
' form and loads the last chosen device address from a user file, and ShowMe refreshes the list,
' the buttons and the selection before showing the form. A timer that runs only while the form is
' active keeps the Start and Stop buttons in line with the live interface state. The chosen
' address is saved on OK and after a start that did not throw.
Imports Pronto
Imports Pronto.StandardDialogs
Imports OpenNETCF.Net.NetworkInformation
Imports ProntoLib
Imports ProntoLib.BluetoothEx
Imports ProntoLib.Utilities
Public Class frmActiveSync

    Public Const C_ACTIVESYNC_LANGFILE As String = "ACTIVESYNC_LANG.XML"
    Public Const C_ACTIVESYNC_USERFILE As String = "ACTIVESYNC.XML"

    Private WithEvents m_FormReader As FormReader
    Private WithEvents m_AppManager As AppManager

    ''' <summary>
    ''' Adapter names are compared whole against INetworkInterface.Name, so the trailing colon in
    ''' the USB name is part of the match.
    ''' </summary>
    Public Const C_ADAPTERNAME_BLUETOOTHACTIVESYNC As String = "BluetoothSYN"
    Public Const C_ADAPTERNAME_USBACTIVESYNC As String = "USB Cable:"

    Private m_boShowStartButton As Boolean = True

    ''' <summary>
    ''' An instance is handed to LocalizeStrings, and these initializers are the field values before
    ''' that call runs.
    ''' </summary>
    Private Class clsActiveSyncStrings
        Public txt_MSGStartBluetooth As String = "Please start the Bluetooth interface"
        Public txt_MSGRegisterBluetoothDevice As String = "Please register a Bluetooth device"
        Public txt_MSGStopUSBActiveSync As String = "Please stop the USB active sync connection before "
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Persisted through ReadUserData and WriteUserData in the user file; an empty address means no
    ''' device is remembered, which SelectLastActiveSyncBluetoothDevice checks.
    ''' </summary>
    Private Class clsActiveSyncSettings
        Public strLastBluetoothDeviceAddress As String = ""
        Public Sub New()

        End Sub
    End Class

    Private Strings As clsActiveSyncStrings
    Private Settings As clsActiveSyncSettings

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        MyNew()
    End Sub

    ''' <summary>
    ''' Strings and Settings must exist before LocalizeStrings and ReadUserData receive them. Any
    ''' exception here is swallowed, which can leave the form partly set up. The list selection is
    ''' made later, by ShowMe.
    ''' </summary>
    Private Sub MyNew()
        Try

            m_AppManager = New AppManager(Me)
            m_FormReader = New FormReader(Me, False)
            Strings = New clsActiveSyncStrings
            Settings = New clsActiveSyncSettings


            With m_FormReader
                .LocalizeControls(C_ACTIVESYNC_LANGFILE, Nothing)
                .LocalizeStrings(Strings, C_ACTIVESYNC_LANGFILE, "")
                .SetDefaultButton(BT_OK)
                .SetCancelButton(BT_Cancel)
            End With

            m_FormReader.ReadUserData(Settings, C_ACTIVESYNC_USERFILE, "")

            ManageShowStartBluetoothActiveSyncInsteadOFStopBluetoothActiveSyncButton()
            FillRegisteredBluetoothDeviceList()
            LB_RegisteredBluetoothDevices.Focus()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns True as soon as any interface carries the Bluetooth ActiveSync adapter name, and
    ''' False otherwise.
    ''' </summary>
    Private Function CheckIsBluetoothActiveSyncRunning() As Boolean
        CheckIsBluetoothActiveSyncRunning = False
        Try

            Dim InterfaceArray() As INetworkInterface
            Try
                ' If enumeration throws, the function returns False, because Return False
                ' overrides the assignment just before it.
                InterfaceArray = NetworkInterface.GetAllNetworkInterfaces
            Catch ex As Exception
                CheckIsBluetoothActiveSyncRunning = True
                Return False
            End Try

            For Each Inter As INetworkInterface In InterfaceArray
                ' Null entries are skipped, and a failure reading one interface's Name is
                ' swallowed, so one bad adapter does not end the scan.
                If Inter Is Nothing Then Continue For

                Try
                    If C_ADAPTERNAME_BLUETOOTHACTIVESYNC = Inter.Name Then 'when active sync is running
                        CheckIsBluetoothActiveSyncRunning = True
                        Exit Function
                    End If
                Catch ex As Exception
                End Try
            Next
            CheckIsBluetoothActiveSyncRunning = False
        Catch ex As Exception
            CheckIsBluetoothActiveSyncRunning = False
        End Try
    End Function

    ''' <summary>
    ''' Works the same way as the Bluetooth check, but matches the USB cable adapter name.
    ''' </summary>
    Private Function CheckIsUSBActiveSyncRunning() As Boolean
        CheckIsUSBActiveSyncRunning = False
        Try

            Dim InterfaceArray() As INetworkInterface
            Try
                InterfaceArray = NetworkInterface.GetAllNetworkInterfaces
            Catch ex As Exception
                CheckIsUSBActiveSyncRunning = True
                Return False
            End Try

            For Each Inter As INetworkInterface In InterfaceArray
                If Inter Is Nothing Then Continue For

                Try
                    If C_ADAPTERNAME_USBACTIVESYNC = Inter.Name Then 'when active sync is running
                        CheckIsUSBActiveSyncRunning = True
                        Exit Function
                    End If
                Catch ex As Exception
                End Try
            Next
            CheckIsUSBActiveSyncRunning = False
        Catch ex As Exception
            CheckIsUSBActiveSyncRunning = False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the list from scratch on each call, so entries never duplicate. Only devices with a
    ''' non-empty PIN are listed. A device whose PIN is Nothing throws on Length, and the per-device
    ''' catch skips that device.
    ''' </summary>
    Private Sub FillRegisteredBluetoothDeviceList()
        Try
            LB_RegisteredBluetoothDevices.Items.Clear()

            For Each BluetoothDevice As ProntoLib.BluetoothEx.BluetoothDevice In ProntoLib.BluetoothEx.Devices.Values
                Try
                    If BluetoothDevice IsNot Nothing AndAlso BluetoothDevice.PIN.Length > 0 Then
                        ' The "username" user data becomes the display text when it is set. The
                        ' address string is what later selection, saving and starting compare and
                        ' parse.
                        LB_RegisteredBluetoothDevices.Items.Add(New clsActiveSyncDeviceDisplay(BluetoothDevice.Name, BluetoothDevice.Address.ToString, BluetoothDevice.UserData("username")))
                    End If


                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' While Bluetooth ActiveSync runs, this selects the device currently in use; otherwise it
    ''' selects the saved address. If nothing matches, index 0 stays selected, because each
    ''' non-matching pass sets 0 before the loop moves on. For example, with addresses A, B, C and
    ''' saved B, the first pass sets 0 and the second sets 1 and exits.
    ''' </summary>
    Private Sub SelectLastActiveSyncBluetoothDevice()
        Try
            If CheckIsBluetoothActiveSyncRunning() Then
                If ProntoLib.BluetoothEx.ActiveSyncDevice Is Nothing Then
                    LB_RegisteredBluetoothDevices.SelectedIndex = 0
                    Exit Sub
                End If
                For Index As Integer = 0 To LB_RegisteredBluetoothDevices.Items.Count - 1

                    If CType(LB_RegisteredBluetoothDevices.Items(Index), clsActiveSyncDeviceDisplay).BTAddress = ProntoLib.BluetoothEx.ActiveSyncDevice.Address.ToString Then
                        LB_RegisteredBluetoothDevices.SelectedIndex = Index
                        Exit Sub
                    Else
                        LB_RegisteredBluetoothDevices.SelectedIndex = 0
                    End If
                Next
                Exit Sub
            End If

            If Settings.strLastBluetoothDeviceAddress.Length = 0 Then
                LB_RegisteredBluetoothDevices.SelectedIndex = 0
            Else
                For Index As Integer = 0 To LB_RegisteredBluetoothDevices.Items.Count - 1

                    If CType(LB_RegisteredBluetoothDevices.Items(Index), clsActiveSyncDeviceDisplay).BTAddress = Settings.strLastBluetoothDeviceAddress Then
                        LB_RegisteredBluetoothDevices.SelectedIndex = Index
                        Exit Sub
                    Else
                        LB_RegisteredBluetoothDevices.SelectedIndex = 0
                    End If
                Next
            End If
        Catch ex As Exception
            ' An empty list makes SelectedIndex = 0 throw; the retry here throws too and is
            ' swallowed, so the list is left without a selection.
            Try
                LB_RegisteredBluetoothDevices.SelectedIndex = 0
            Catch

            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Shows exactly one of Start or Stop. Focus moves to the shown button when the hidden one had
    ''' it, so keyboard focus is not lost on the swap.
    ''' </summary>
    Private Sub ManageShowStartBluetoothActiveSyncInsteadOFStopBluetoothActiveSyncButton()

        If CheckIsBluetoothActiveSyncRunning() Then 'when active sync is running
            Dim ButtonFocused As Boolean = BT_StartBluetoothActiveSync.Focused
            BT_StartBluetoothActiveSync.Hide()
            BT_StopBluetoothActiveSync.Show()
            If ButtonFocused Then BT_StopBluetoothActiveSync.Focus()
        Else
            Dim ButtonFocused As Boolean = BT_StopBluetoothActiveSync.Focused
            BT_StartBluetoothActiveSync.Show()
            BT_StopBluetoothActiveSync.Hide()
            If ButtonFocused Then BT_StartBluetoothActiveSync.Focus()
        End If
    End Sub
    ''' <summary>
    ''' The checks run in this order: the Bluetooth stack is running, USB ActiveSync is not running,
    ''' and at least one device is listed. Each failure shows a message and returns without saving
    ''' anything.
    ''' </summary>
    Private Sub OnStartBluetoothActiveSync()
        Try
            If BluetoothEx.IsBluetoothRunning Then
                If CheckIsUSBActiveSyncRunning() Then
                    MsgBox.Show(Strings.txt_MSGStopUSBActiveSync, MsgBox.enButtons.OK, MsgBox.enDefaultBt.None, Nothing)
                    Exit Sub
                End If
                If LB_RegisteredBluetoothDevices.Items.Count = 0 Then
                    MsgBox.Show(Strings.txt_MSGRegisterBluetoothDevice, MsgBox.enButtons.OK, MsgBox.enDefaultBt.None, Nothing)
                    Exit Sub
                End If

                ' If no item is selected, the cast yields Nothing and BTAddress throws. The outer
                ' catch then shows the exception message.
                Dim BTAddr As BT_ADDR = New BT_ADDR(CType(LB_RegisteredBluetoothDevices.SelectedItem, clsActiveSyncDeviceDisplay).BTAddress)

                ' ActiveSyncDevice must be set before StartActiveSync so that the serial
                ' connection uses the chosen device.
                BluetoothEx.ActiveSyncDevice = BluetoothEx.Devices.FindDeviceFromAddress(BTAddr)

                StartActiveSync(ActiveSyncConnectionMode.CONN_SERIAL, 0)

            Else
                MsgBox.Show(Strings.txt_MSGStartBluetooth, MsgBox.enButtons.OK, MsgBox.enDefaultBt.None, Nothing)
                Exit Sub
            End If
            ' This is reached only after StartActiveSync returns, so the address is remembered
            ' only for a start that did not throw.
            SaveShownSetting()
            ManageShowStartBluetoothActiveSyncInsteadOFStopBluetoothActiveSyncButton()

        Catch ex As Exception
            Try
                MsgBox.Show(ex.Message, MsgBox.enButtons.OK, MsgBox.enDefaultBt.None, Nothing)
                ManageShowStartBluetoothActiveSyncInsteadOFStopBluetoothActiveSyncButton()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' With no selection the empty string is written, which clears the remembered device.
    ''' </summary>
    Private Sub SaveShownSetting()
        Try
            Dim strAddress As String = ""
            If LB_RegisteredBluetoothDevices.SelectedIndex >= 0 Then _
                strAddress = CType(LB_RegisteredBluetoothDevices.SelectedItem, clsActiveSyncDeviceDisplay).BTAddress


            Settings.strLastBluetoothDeviceAddress = strAddress
            m_FormReader.WriteUserData(Settings, C_ACTIVESYNC_USERFILE, "")
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Stops ActiveSync and restarts it in USB mode, which is the same sequence as stopping
    ''' Bluetooth ActiveSync.
    ''' </summary>
    Private Sub OnResetActiveSync()
        Try
            StopActiveSync()
            StartActiveSync(ActiveSyncConnectionMode.CONN_USB, 0)
            ManageShowStartBluetoothActiveSyncInsteadOFStopBluetoothActiveSyncButton()

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Stopping does not leave ActiveSync off; it restarts in USB mode. Errors are swallowed
    ''' without a message.
    ''' </summary>
    Private Sub OnStopBluetoothActiveSync()
        Try
            StopActiveSync()
            StartActiveSync(ActiveSyncConnectionMode.CONN_USB, 0)
            ManageShowStartBluetoothActiveSyncInsteadOFStopBluetoothActiveSyncButton()

        Catch ex As Exception
        End Try
    End Sub

    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        OnCancel()
    End Sub
    ''' <summary>
    ''' Hides rather than closes, so the same instance can be shown again through ShowMe; nothing is
    ''' saved.
    ''' </summary>
    Private Sub OnCancel()
        Me.Hide()
    End Sub

    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        OnOK()
    End Sub

    Private Sub OnOK()
        Try
            SaveShownSetting()
        Catch ex As Exception

        End Try
        ' The form hides even if saving failed.
        Me.Hide()
    End Sub

    Private Sub BT_StopBluetoothActiveSync_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_StopBluetoothActiveSync.Click
        OnStopBluetoothActiveSync()
    End Sub

    Private Sub BT_StartBluetoothActiveSync_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_StartBluetoothActiveSync.Click
        OnStartBluetoothActiveSync()
    End Sub


    ''' <summary>
    ''' FillRegisteredBluetoothDeviceList must run before SelectLastActiveSyncBluetoothDevice, which
    ''' indexes into the refilled list.
    ''' </summary>
    Friend Sub ShowMe()
        FillRegisteredBluetoothDeviceList()
        ManageShowStartBluetoothActiveSyncInsteadOFStopBluetoothActiveSyncButton()
        SelectLastActiveSyncBluetoothDevice()
        LB_RegisteredBluetoothDevices.Focus()
        If Not Visible Then Me.Show()
        BringToFront()
        Show()
    End Sub

    ''' <summary>
    ''' Polls the interface list so the buttons follow ActiveSync being started or stopped from
    ''' outside this form.
    ''' </summary>
    Private Sub Timer_BluetoothCheck_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_BluetoothCheck.Tick
        ManageShowStartBluetoothActiveSyncInsteadOFStopBluetoothActiveSyncButton()
    End Sub

    Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles m_AppManager.On_MenuItemClick
        ShowMe()
    End Sub

    ''' <summary>
    ''' The polling timer runs only while this form is active and is turned off in Deactivate.
    ''' </summary>
    Private Sub frmActiveSync_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Timer_BluetoothCheck.Enabled = True
        ManageShowStartBluetoothActiveSyncInsteadOFStopBluetoothActiveSyncButton()
    End Sub

    Private Sub frmActiveSync_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        Timer_BluetoothCheck.Enabled = False
        ManageShowStartBluetoothActiveSyncInsteadOFStopBluetoothActiveSyncButton()
    End Sub

    Private Sub MI_ResetActiveSync_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ResetActiveSync.Click
        OnResetActiveSync()
    End Sub

    ''' <summary>
    ''' A list entry whose ToString supplies the text the list box shows.
    ''' </summary>
    Public Class clsActiveSyncDeviceDisplay
        Public Name As String
        Public UserName As String
        Public BTAddress As String

        Public Sub New(ByVal NamePara As String, ByVal BTAddressPara As String, ByVal UserNamePara As String)
            Name = NamePara
            BTAddress = BTAddressPara
            UserName = UserNamePara
        End Sub

        ''' <summary>
        ''' Returns UserName when it is non-empty; an empty or Nothing UserName falls back to Name,
        ''' with the Nothing case caught.
        ''' </summary>
        Public Overrides Function ToString() As String
            Try
                If UserName.Length > 0 Then Return UserName
            Catch ex As Exception

            End Try
            Return Name
        End Function
    End Class

End Class
