' Lets the user pick a registered Bluetooth device from a list and bring a Bluetooth PAN network
' link to it up or down through ProntoLib.BluetoothEx, and shows the IP address of the local
' BTPAN1 adapter. The constructor localizes the form, loads the last chosen device address,
' subscribes to the library's connection events and fills both lists. ShowMe refreshes the device
' list, reselects the previous device, rebuilds the running flag from the library's connected
' devices and swaps the Connect and Disconnect buttons to match. While the form is active, a timer
' polls the adapter and speaks status changes. A suspend request tears the link down once per
' suspend cycle.
Imports Pronto
Imports Pronto.Audio
Imports Pronto.StandardDialogs
Imports ProntoLib.BluetoothEx


Public Class frmBluetoothPAN

  ''' <summary>
  ''' Language file passed to FormReader for both control texts and the strings class; the user file
  ''' below stores the last selected device.
  ''' </summary>
  Public Const C_BLUETOOTH_PAN_LANG As String = "BLUETOOTH_PAN_LANG.XML"
  Public Const C_BLUETOOTH_PAN_USERFILE As String = "BLUETOOTH_PAN.XML"

  ''' <summary>
  ''' These two values are the display defaults for the remote adapter list and also the adapter
  ''' type strings handed to the library.
  ''' </summary>
  Private Const C_BLUETOOTH_PAN_PANU As String = "PANU"
  Private Const C_BLUETOOTH_PAN_NAP As String = "NAP"

  ''' <summary>
  ''' Compared against NIC.Name in MakeStatusCheck to find the PAN network interface.
  ''' </summary>
  Public Const C_ADAPTERNAME_BLUETOOTHPAN As String = "BTPAN1"

  ''' <summary>
  ''' Timer intervals in milliseconds: the short one is set on Activated, the long one on
  ''' Deactivate.
  ''' </summary>
  Private Const C_TIMERPOLLSTATUS_INTERVAL_LONG As Integer = 20000
  Private Const C_TIMERPOLLSTATUS_INTERVAL_SHORT As Integer = 5000

#Region "class clsBluetoothPANDevicesStrings"
  ''' <summary>
  ''' An instance is passed to LocalizeStrings, and the initial values are what the form shows for
  ''' any text not filled from the language file.
  ''' </summary>
  Private Class clsBluetoothPANDevicesStrings
    Public txt_RemoteAdapterType_PANU As String = C_BLUETOOTH_PAN_PANU
    Public txt_RemoteAdapterType_NAP As String = C_BLUETOOTH_PAN_NAP
    Public txt_Status As String = "status"
    Public txt_StatusAssociatedAccessPoint As String = "associated access point"
    Public txt_StatusCurrentIpAddress As String = "Current IP address"
    Public txt_StatusNoGatewayAddress = " no gateway address"
    Public txt_MSGStartBluetooth As String = "Please start the Bluetooth interface"
    Public txt_MSGRegisterBluetoothPANDevice As String = "Please register a Bluetooth PAN Device"

  End Class
#End Region
#Region "class clsBluetoothPANDevicesSettings"
  ''' <summary>
  ''' Read and written through FormReader user data; an empty address means no earlier choice, so
  ''' the first list entry is selected.
  ''' </summary>
  Private Class clsBluetoothPANDevicesSettings
    Public strLastBluetoothPANDeviceAddress As String = ""
  End Class
#End Region

  ''' <summary>
  ''' List item for the device list: it carries the address used to look up the device, and the list
  ''' shows the text returned by ToString.
  ''' </summary>
  Public Class clsBTPANDeviceDisplay
    Public Name As String
    Public UserName As String
    Public BTAddress As String

    Public Sub New(ByVal NamePara As String, ByVal BTAddressPara As String, ByVal UserNamePara As String)
      Name = NamePara
      BTAddress = BTAddressPara
      UserName = UserNamePara
    End Sub
    Public Overrides Function ToString() As String
      Try
        ' UserName comes from the device's user data and may be Nothing, in which case Length
        ' throws and the catch falls through to the device name; an empty user name also yields
        ' Name.
        If UserName.Length > 0 Then Return UserName
      Catch ex As Exception
      End Try
      Return Name
    End Function

  End Class

  Private m_boShowStartButton As Boolean = True
  ''' <summary>
  ''' Local belief about whether the PAN link is up; it decides which of Connect or Disconnect is
  ''' visible.
  ''' </summary>
  Private m_boIsBTPANRunning As Boolean = False

  Private m_boIsFormActivated As Boolean = False
  Private m_boIsGoingToSuspend As Boolean = False
  ''' <summary>
  ''' Counts RequestSuspend calls since the last suspend or wake-up, so that only the first call in
  ''' a cycle disconnects.
  ''' </summary>
  Private m_intRequestSuspendCounter As Integer = 0
  Private Strings As clsBluetoothPANDevicesStrings
  Private Settings As clsBluetoothPANDevicesSettings

  Private WithEvents m_AppManager As AppManager
  Private WithEvents m_FormReader As FormReader

  Public Sub New()
    MyBase.New()

    'This call is required by the Windows Form Designer.
    InitializeComponent()

    'Add any initialization after the InitializeComponent() call
    MyNew()
  End Sub 'New

  Private Sub MyNew()
    Try
      ' AppManager raises the menu-click, suspend and wake-up events that are handled at the end
      ' of the class.
      m_AppManager = New AppManager(Me)
      m_FormReader = New FormReader(Me, False)

      Strings = New clsBluetoothPANDevicesStrings
      Settings = New clsBluetoothPANDevicesSettings

      With m_FormReader
        .LocalizeControls(C_BLUETOOTH_PAN_LANG, Nothing)
        .LocalizeStrings(Strings, C_BLUETOOTH_PAN_LANG, "")
        .SetDefaultButton(BT_OK)
        .SetCancelButton(BT_Cancel)
      End With
      ' Settings is read after localization; the constructor's default keeps the address empty
      ' when nothing was stored.
      m_FormReader.ReadUserData(Settings, C_BLUETOOTH_PAN_USERFILE, "")

      ' These handlers stay subscribed for the life of the form, which is only hidden and never
      ' closed by this code.
      AddHandler ProntoLib.BluetoothEx.OnConnection, AddressOf OnEventConnection
      AddHandler ProntoLib.BluetoothEx.OnDisconnection, AddressOf OnEventDisconnection

      ' IsBTPANRunning is still False here, so this shows Connect and hides Disconnect.
      Call ManageShowConnectButtonInsteadOFDisconnectButton()
      Call FillRegisteredBluetoothPANDevicesList()
      Call FillRemoteAdapterList()
      ' The local adapter type is fixed to PANU; the remote type the user picks is passed
      ' separately on each ConnectPAN call.
      ProntoLib.BluetoothEx.PANAdapterType = C_BLUETOOTH_PAN_PANU

      ' If the checkbox was checked, this change raises CheckStateChanged, which calls
      ' ActivatePAN(False).
      CB_PANActive.Checked = False

      LB_RegisteredBluetoothPANDevices.Focus()
    Catch ex As Exception
    End Try
  End Sub
  Private Sub FillRegisteredBluetoothPANDevicesList()
    Try
      LB_RegisteredBluetoothPANDevices.Items.Clear()
      For Each BTDevice As ProntoLib.BluetoothEx.BluetoothDevice In ProntoLib.BluetoothEx.Devices.Values
        Try
          If BTDevice IsNot Nothing Then
            ' A device is listed only if it has a non-empty PIN and has bit &H20000 set in COD. A
            ' device whose PIN or user data throws is skipped by the inner catch, and the rest are
            ' still listed.
            If BTDevice.PIN.Length > 0 AndAlso ((BTDevice.COD And &H20000) = &H20000) Then
              LB_RegisteredBluetoothPANDevices.Items.Add(New clsBTPANDeviceDisplay(BTDevice.Name, BTDevice.Address.ToString, BTDevice.UserData("username")))
            End If
          End If
        Catch ex As Exception
        End Try
      Next
    Catch ex As Exception
    End Try
  End Sub

  Private Sub FillRemoteAdapterList()
    Try
      LB_RemoteAdapterType.Items.Clear()
      ' The order matters: OnConnect maps index 0 to NAP and any other index to PANU by position,
      ' not by the localized text.
      LB_RemoteAdapterType.Items.Add(Strings.txt_RemoteAdapterType_NAP)
      LB_RemoteAdapterType.Items.Add(Strings.txt_RemoteAdapterType_PANU)
      LB_RemoteAdapterType.SelectedIndex = 0
    Catch ex As Exception
    End Try

  End Sub

  ''' <summary>
  ''' Matches by address text, not by object reference. It returns False for Nothing, when no
  ''' connected device matches, or when the enumeration throws.
  ''' </summary>
  Private Function CheckIsDeviceConnected(ByRef BTDevicePara As ProntoLib.BluetoothEx.BluetoothDevice) As Boolean
    Try
      If BTDevicePara Is Nothing Then Return False
      For Each BTDeviceTemp As ProntoLib.BluetoothEx.BluetoothDevice In ProntoLib.BluetoothEx.ConnectedDevices
        If BTDeviceTemp.Address.ToString = BTDevicePara.Address.ToString Then
          Return True
        End If

      Next
    Catch ex As Exception
      Return False
    End Try
  End Function


  ''' <summary>
  ''' Shows exactly one of the two buttons. Focus follows to the newly shown button only if the
  ''' hidden one had it, and not while a suspend is in progress.
  ''' </summary>
  Private Sub ManageShowConnectButtonInsteadOFDisconnectButton()
    Dim boHasFocus As Boolean

    If IsBTPANRunning Then
      boHasFocus = BT_Connect.Focused
      BT_Connect.Hide()
      BT_Disconnect.Show()
      If boHasFocus Then
        If Not IsGoingToSuspend Then
          BT_Disconnect.Focus()
        End If

      End If

    Else
      boHasFocus = BT_Disconnect.Focused
      BT_Connect.Show()
      BT_Disconnect.Hide()
      If boHasFocus Then
        If Not IsGoingToSuspend Then
          BT_Connect.Focus()
        End If
      End If

    End If

  End Sub


  ''' <summary>
  ''' When the link is up, selects the entry whose address matches PANDevice; otherwise it selects
  ''' the saved address. Example: with entries A, B, C and saved address B, index 0 is set at A,
  ''' then index 1 at B, and the loop exits. On an empty list, setting index 0 throws, and the
  ''' nested catch absorbs the second failure.
  ''' </summary>
  Private Sub SelectLastBluetoothPAN()
    Try
      If IsBTPANRunning Then
        If ProntoLib.BluetoothEx.PANDevice Is Nothing Then
          LB_RegisteredBluetoothPANDevices.SelectedIndex = 0
        Else
          For intI = 0 To LB_RegisteredBluetoothPANDevices.Items.Count - 1
            If DirectCast(LB_RegisteredBluetoothPANDevices.Items.Item(intI), clsBTPANDeviceDisplay).BTAddress = ProntoLib.BluetoothEx.PANDevice.Address.ToString Then
              LB_RegisteredBluetoothPANDevices.SelectedIndex = intI
              Return
            Else
              LB_RegisteredBluetoothPANDevices.SelectedIndex = 0
            End If
          Next
        End If
      Else
        If Settings.strLastBluetoothPANDeviceAddress.Length = 0 Then
          LB_RegisteredBluetoothPANDevices.SelectedIndex = 0
        Else
          For intI = 0 To LB_RegisteredBluetoothPANDevices.Items.Count - 1
            If DirectCast(LB_RegisteredBluetoothPANDevices.Items.Item(intI), clsBTPANDeviceDisplay).BTAddress = Settings.strLastBluetoothPANDeviceAddress Then
              LB_RegisteredBluetoothPANDevices.SelectedIndex = intI
              Exit For
            Else
              LB_RegisteredBluetoothPANDevices.SelectedIndex = 0
            End If
          Next
        End If

      End If
    Catch ex As Exception
      Try
        LB_RegisteredBluetoothPANDevices.SelectedIndex = 0
      Catch Exx As Exception
      End Try
    End Try
  End Sub
  ''' <summary>
  ''' Saves the selected entry's address, or an empty string when nothing is selected, so
  ''' SelectLastBluetoothPAN can restore it next time.
  ''' </summary>
  Private Sub SaveShownSetting()
    Try
      Dim strAddress As String = ""

      If LB_RegisteredBluetoothPANDevices.SelectedIndex >= 0 Then
        strAddress = DirectCast(LB_RegisteredBluetoothPANDevices.SelectedItem, clsBTPANDeviceDisplay).BTAddress
      End If
      Settings.strLastBluetoothPANDeviceAddress = strAddress
      m_FormReader.WriteUserData(Settings, C_BLUETOOTH_PAN_USERFILE, "")
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Needs Bluetooth running and at least one listed device. It resolves the selected entry back to
  ''' a library device by address and makes it PANDevice, ensures PAN is active, then connects with
  ''' the remote type chosen in the list. An exception from ConnectPAN is caught locally, so the
  ''' setting is still saved and the flag set to running.
  ''' </summary>
  Private Sub OnConnect()
    Dim DeviceToConnectAddress As ProntoLib.BluetoothEx.BT_ADDR
    Dim DeviceToConnect As ProntoLib.BluetoothEx.BluetoothDevice
    Dim strPANAdapterType As String

    Try
      Me.IsGoingToSuspend = False

      If ProntoLib.BluetoothEx.IsBluetoothRunning() Then

        If LB_RegisteredBluetoothPANDevices.Items.Count = 0 Then
          MsgBox.Show(Strings.txt_MSGRegisterBluetoothPANDevice, MsgBox.enButtons.OK, MsgBox.enDefaultBt.Button3, Nothing)
          Return

        Else
          Dim strAddress As String

          ' If no entry is selected, SelectedItem is Nothing and the outer catch ends the method
          ' with nothing changed.
          strAddress = DirectCast(LB_RegisteredBluetoothPANDevices.SelectedItem, clsBTPANDeviceDisplay).BTAddress
          DeviceToConnectAddress = New ProntoLib.BluetoothEx.BT_ADDR(strAddress)
          DeviceToConnect = ProntoLib.BluetoothEx.Devices.FindDeviceFromAddress(DeviceToConnectAddress)
          ProntoLib.BluetoothEx.PANDevice = DeviceToConnect

          If CB_PANActive.Checked = False Then
            ' Setting Checked to True afterwards raises CheckStateChanged, so OnChangePANActive
            ' calls ActivatePAN(True) a second time.
            ProntoLib.BluetoothEx.ActivatePAN(True)
            CB_PANActive.Checked = True
          End If

          If LB_RemoteAdapterType.SelectedIndex = 0 Then
            strPANAdapterType = C_BLUETOOTH_PAN_NAP
          Else
            strPANAdapterType = C_BLUETOOTH_PAN_PANU
          End If

          Try
            ProntoLib.BluetoothEx.ConnectPAN(DeviceToConnect, strPANAdapterType, True)
          Catch ex As Exception
          End Try

        End If
      Else

        MsgBox.Show(Strings.txt_MSGStartBluetooth, MsgBox.enButtons.OK, MsgBox.enDefaultBt.Button3, Nothing)
        Return

      End If

      SaveShownSetting()
      IsBTPANRunning = True

      ManageShowConnectButtonInsteadOFDisconnectButton()

    Catch ex As Exception
    End Try

  End Sub
  ''' <summary>
  ''' boIsSuspending is True only when called from On_RequestSuspend, where it stops the button swap
  ''' from moving focus. The running flag is cleared whether or not DisconnectPAN succeeds, after a
  ''' 300 ms pause.
  ''' </summary>
  Private Sub OnDisconnect(ByVal boIsSuspending As Boolean)
    Try
      Me.IsGoingToSuspend = boIsSuspending
      Try
        ProntoLib.BluetoothEx.DisconnectPAN(ProntoLib.BluetoothEx.PANDevice)
        System.Threading.Thread.Sleep(300)
      Catch ex As Exception
      End Try


      IsBTPANRunning = False
      ManageShowConnectButtonInsteadOFDisconnectButton()

    Catch ex As Exception
    End Try

  End Sub
  Private Sub OnOK()
    Try
      SaveShownSetting()

    Catch ex As Exception
    End Try
    ' Hiding keeps the instance and its event subscriptions alive for the next ShowMe.
    Me.Hide()

  End Sub
  Private Sub OnCancel()
    Me.Hide()
  End Sub
  ''' <summary>
  ''' Reacts only when the connected device is the same object as PANDevice; other Bluetooth
  ''' connections are ignored.
  ''' </summary>
  Private Sub OnEventConnection(ByVal Device As ProntoLib.BluetoothEx.BluetoothDevice, ByVal ConnectionHandle As Short, ByVal LinkType As ProntoLib.BluetoothEx.BT_LINK_TYPE, ByVal Encrypted As Boolean)
    Try
      If Device Is ProntoLib.BluetoothEx.PANDevice Then
        IsBTPANRunning = True
        ManageShowConnectButtonInsteadOFDisconnectButton()

      End If


    Catch ex As Exception
    End Try

  End Sub
  Private Sub OnEventDisconnection(ByVal Device As ProntoLib.BluetoothEx.BluetoothDevice, ByVal ConnectionHandle As Short, ByVal Reason As Byte)
    Try
      ' With no device given, the flag is rebuilt from the library's connected list, but the
      ' buttons are not refreshed on this branch.
      If Device Is Nothing Then
        If CheckIsDeviceConnected(ProntoLib.BluetoothEx.PANDevice) Then
          IsBTPANRunning = True
        Else
          IsBTPANRunning = False
        End If

      Else
        If Device Is ProntoLib.BluetoothEx.PANDevice Then
          IsBTPANRunning = False
          ManageShowConnectButtonInsteadOFDisconnectButton()

        End If

      End If


    Catch ex As Exception
    End Try

  End Sub
  ''' <summary>
  ''' Finds the BTPAN1 interface and builds its status text, then compares it with what TB_Status
  ''' already shows. It updates the box and speaks only on a change: always when boSpeakStatus is
  ''' True (timer ticks), and otherwise only when there is an IP address but no gateway.
  ''' </summary>
  Private Sub MakeStatusCheck(ByVal boSpeakStatus As Boolean)
    Dim strIP As String = ""
    Dim strPreviousIP As String
    Dim intTempStatus As Integer
    Dim strGateway As String
    Dim boHadNetworkError As Boolean = False

    Try
      ' The previous value includes the same prefixes as the new text, so an unchanged address
      ' compares equal and nothing is spoken.
      strPreviousIP = TB_Status.Text

      Dim arrayNetworkInterfaces() As OpenNETCF.Net.NetworkInformation.INetworkInterface

      Try
        arrayNetworkInterfaces = OpenNETCF.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
      Catch exxx As Exception
        boHadNetworkError = True
        strIP = ""

        Return
      End Try

      For Each NIC As OpenNETCF.Net.NetworkInformation.INetworkInterface In arrayNetworkInterfaces
        If C_ADAPTERNAME_BLUETOOTHPAN = NIC.Name Then
          strIP = Strings.txt_StatusCurrentIpAddress & " " & NIC.CurrentIpAddress.ToString()
          strGateway = ""
          Try
            If NIC.GetIPProperties().GatewayAddresses.Count > 0 Then
              strGateway = NIC.GetIPProperties().GatewayAddresses(0).Address.ToString()
            End If
          Catch ex As Exception
          End Try
          ' strGateway stays empty if reading the gateway throws, which CheckTempStatus reports
          ' the same as having no gateway.
          intTempStatus = CheckTempStatus(NIC.CurrentIpAddress.ToString(), strGateway)

          If intTempStatus = 2 Then
            ' Yields the no-gateway text, a space, and then the current IP text.
            strIP = Strings.txt_StatusNoGatewayAddress + " " + strIP
          End If

          If strIP <> strPreviousIP Then
            TB_Status.Text = strIP

            If boSpeakStatus Then
              strIP = Strings.txt_Status & " " & strIP
              SpeakerSystem.speak(strIP, Nothing, False)
            Else
              If intTempStatus = 2 Then
                strIP = Strings.txt_Status & " " & strIP
                SpeakerSystem.speak(strIP, Nothing, False)
              End If

            End If

            ' Leaves the loop only after a change; with no change the loop simply runs through the
            ' remaining interfaces.
            Exit For
          End If

        End If
      Next
    Catch Ex As Exception
      strIP = ""
      Return
    End Try

  End Sub
  Private Function CheckTempStatus(ByVal strIPPara As String, ByVal strGateway As String) As Integer
    Try
      Dim strIPTest As String

      strIPTest = strIPPara.Replace("0", "")
      strIPTest = strIPTest.Replace(".", "")

      If strIPTest.Length = 0 Then
        Return 0
      End If
      If strGateway.Length = 0 Then
        Return 2
      End If

      Return 1

    Catch ex As Exception
      Return 0
    End Try

  End Function

  ''' <summary>
  ''' Ties the timer to the activation flag, so polling runs only while the form is active.
  ''' </summary>
  Private Sub ManageTimerPollStatusEnableStatus()
    Try
      If Not m_boIsFormActivated Then
        TimerPollStatusEnabled(False)
      Else
        TimerPollStatusEnabled(True)
      End If


    Catch ex As Exception
    End Try
  End Sub
  Private Sub TimerPollStatusEnabled(ByVal boEnabled As Boolean)
    Try
      Timer_CheckIP.Enabled = boEnabled

    Catch ex As Exception
    End Try
  End Sub
  Private Sub TimerPollStatusInterval(ByVal boShortInterval As Boolean)
    Try
      If boShortInterval Then
        Timer_CheckIP.Interval = C_TIMERPOLLSTATUS_INTERVAL_SHORT
      Else
        Timer_CheckIP.Interval = C_TIMERPOLLSTATUS_INTERVAL_LONG
      End If

    Catch ex As Exception
    End Try

  End Sub
  ''' <summary>
  ''' Runs for both user clicks and programmatic Checked changes, so every checkbox change is passed
  ''' on to the library.
  ''' </summary>
  Private Sub OnChangePANActive()
    Try
      ProntoLib.BluetoothEx.ActivatePAN(CB_PANActive.Checked)
    Catch ex As Exception
    End Try
  End Sub

  Private Property IsBTPANRunning() As Boolean
    Get
      Return m_boIsBTPANRunning
    End Get
    Set(ByVal Value As Boolean)
      m_boIsBTPANRunning = Value
    End Set
  End Property

  Private Property IsFormActivated() As Boolean
    Get
      Return m_boIsFormActivated
    End Get
    Set(ByVal Value As Boolean)
      m_boIsFormActivated = Value
    End Set
  End Property

  Private Property IsGoingToSuspend() As Boolean
    Get
      Return m_boIsGoingToSuspend
    End Get
    Set(ByVal Value As Boolean)
      m_boIsGoingToSuspend = Value
    End Set
  End Property

  ''' <summary>
  ''' The list must be filled before selection, and the running flag must be rebuilt from the
  ''' library before the buttons are swapped. Show is only called when the form is hidden, and it is
  ''' then brought to the front.
  ''' </summary>
  Friend Sub ShowMe()
    Call FillRegisteredBluetoothPANDevicesList()
    Call SelectLastBluetoothPAN()
    Try
      If CheckIsDeviceConnected(ProntoLib.BluetoothEx.PANDevice) Then
        IsBTPANRunning = True
      Else
        IsBTPANRunning = False
      End If
    Catch ex As Exception
    End Try
    ManageShowConnectButtonInsteadOFDisconnectButton()
    LB_RegisteredBluetoothPANDevices.Focus()


    If Not Me.Visible Then
      Me.Show()
    End If
    Me.BringToFront()
    MyBase.Show()

  End Sub

#Region "Methods to override for handling the controls"

#Region "Button"

#Region "Button: Connect"
  Private Sub BT_Connect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Connect.Click
    Call OnConnect()
  End Sub
#End Region
#Region "Button: Disconnect"
  Private Sub BT_Diconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Disconnect.Click
    Call OnDisconnect(False)

  End Sub
#End Region
#Region "Button: OK"
  Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
    Call OnOK()
  End Sub
#End Region
#Region "Button: Cancel"
  Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
    Call OnCancel()
  End Sub
#End Region

#End Region
#Region "Form"
  ''' <summary>
  ''' Switches to the short interval and does an immediate check without speaking, except in the
  ''' no-gateway case, before enabling the timer.
  ''' </summary>
  Private Sub frmBluetoothPAN_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
    Me.IsFormActivated = True
    Me.TimerPollStatusInterval(True)
    Me.MakeStatusCheck(False)
    Call ManageTimerPollStatusEnableStatus()

  End Sub

  ''' <summary>
  ''' Sets the long interval and then disables the timer, since the form is no longer active.
  ''' </summary>
  Private Sub frmBluetoothPAN_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
    Me.IsFormActivated = False
    Me.TimerPollStatusInterval(False)
    Call ManageTimerPollStatusEnableStatus()
  End Sub
#End Region
#Region "CheckBox"
#Region "CheckBox: PANActive"
  Private Sub CB_PANActive_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_PANActive.CheckStateChanged
    Call OnChangePANActive()

  End Sub
#End Region
#End Region

  ''' <summary>
  ''' Timer checks speak every status change, unlike the check run on activation.
  ''' </summary>
  Private Sub Timer_CheckIP_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer_CheckIP.Tick
    Call MakeStatusCheck(True)
  End Sub

  Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles m_AppManager.On_MenuItemClick
    Call ShowMe()
  End Sub

  ''' <summary>
  ''' Only the first request in a suspend cycle disconnects, deactivates PAN and unchecks the box,
  ''' and later requests just increment the counter. deny is never assigned here.
  ''' </summary>
  Private Sub On_RequestSuspend(ByRef deny As Boolean) Handles m_AppManager.On_RequestSuspend
    If m_intRequestSuspendCounter = 0 Then
      m_intRequestSuspendCounter += 1
      Try
        OnDisconnect(True)
        ProntoLib.BluetoothEx.ActivatePAN(False)
        CB_PANActive.Checked = False
      Catch ex As Exception
      End Try

    End If

    m_intRequestSuspendCounter += 1

  End Sub

  ''' <summary>
  ''' Resets the counter so the next suspend cycle disconnects again.
  ''' </summary>
  Private Sub On_Suspending() Handles m_AppManager.On_Suspending
    m_intRequestSuspendCounter = 0
  End Sub
  ''' <summary>
  ''' Also clears the suspend flag, so button swaps can move focus again after wake-up.
  ''' </summary>
  Private Sub OnWakeUp() Handles m_AppManager.On_WakeUp
    m_intRequestSuspendCounter = 0
    Me.IsGoingToSuspend = False
  End Sub

#End Region

End Class
