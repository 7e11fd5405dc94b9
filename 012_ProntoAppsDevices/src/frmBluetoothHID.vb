' Lets the user pick a registered Bluetooth HID device, connect or disconnect it, and remember the
' last chosen address between sessions. MyNew localizes the form, loads saved settings, subscribes
' to BluetoothEx connection events and fills the list. ShowMe is the entry point each time the
' form is shown, and the menu-item event from AppManager calls it. The connect and disconnect
' paths and the Bluetooth event handlers all update IsBTHIDRunning and then call
' ManageShowConnectButtonInsteadOFDisconnectButton, so only one of the two buttons is visible at a
' time. Suspend requests from AppManager disconnect the device once per suspend cycle.
Imports Pronto
Imports Pronto.StandardDialogs
Imports Pronto.Audio

Imports ProntoLib

Public Class frmBluetoothHID

#Region " C O N S T A N T "

	''' <summary>
	''' Both file names are passed to FormReader: the language file localizes controls and strings,
	''' and the user file stores clsBluetoothHIDDevicesSettings.
	''' </summary>
	Public Const C_BLUETOOTH_HID_LANG As String = "BLUETOOTH_HID_LANG.XML"
	Public Const C_BLUETOOTH_HID_USERFILE As String = "BLUETOOTH_HID.XML"

#End Region

#Region " PRIVATE & PROTECTED VARIABLES "

	Private m_boShowStartButton As Boolean = True
	Private m_boIsBTHIDRunning As Boolean = False
	''' <summary>
	''' Set by the Activated and Deactivate handlers.
	''' </summary>
	Private m_boIsFormActivated As Boolean = False

	''' <summary>
	''' True from the first suspend request until wake-up or the next OnConnect; while set, button
	''' swaps do not move the focus.
	''' </summary>
	Private m_boIsGoingToSuspend As Boolean = False
	''' <summary>
	''' Counts suspend requests since the last On_Suspending or wake-up; only the request that finds
	''' it at 0 disconnects the device.
	''' </summary>
	Private m_intRequestSuspendCounter As Integer = 0

	''' <summary>
	''' Set to True just before a deliberate HIDDisconnect so that OnEventDisconnection does not
	''' report the drop as unexpected; OnConnect resets it.
	''' </summary>
	Private m_boExpectedDisconnection As Boolean = False
	Private m_boFocusInfoTextBox As Boolean = False

	Private WithEvents m_FormReader As Pronto.FormReader
	Private WithEvents m_AppManager As Pronto.AppManager

#Region " Configuration Variables "

	Private Strings As clsBluetoothHIDDevicesStrings
	Private Settings As clsBluetoothHIDDevicesSettings

#End Region

#End Region


#Region " New "

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		MyNew()

	End Sub

	''' <summary>
	''' All setup runs inside one Try, so an exception in any step silently skips every later step,
	''' including the event subscriptions and the list fill.
	''' </summary>
	Private Sub MyNew()

		Try

			m_AppManager = New AppManager(Me)

			' Form localization
			m_FormReader = New FormReader(Me, False)

			' Localize other variables (strings, ...)
			' one file foreach class
			Strings = New clsBluetoothHIDDevicesStrings
			Settings = New clsBluetoothHIDDevicesSettings

			With m_FormReader
				' Localize controls
				' irrigation GUI common language file and local language file
				' (optional) (the filenames are relative using the app's directory)
				.LocalizeControls(C_BLUETOOTH_HID_LANG, Nothing)

				.LocalizeStrings(Strings, C_BLUETOOTH_HID_LANG, "")

				.SetDefaultButton(BT_OK)
				.SetCancelButton(BT_Cancel)
			End With

			' read user settings
			FormReader.ReadUserData(Settings, C_BLUETOOTH_HID_USERFILE, "")

			' These handlers run outside the button clicks, so the running flag and the buttons
			' can change without user input.
			AddHandler BluetoothEx.OnHIDStatusChanged, AddressOf Me.OnHIDStatusChanged
			AddHandler BluetoothEx.OnConnection, AddressOf Me.OnEventConnection
			AddHandler BluetoothEx.OnDisconnection, AddressOf Me.OnEventDisconnection
			AddHandler BluetoothEx.OnStackDown, AddressOf Me.OnStackDown

			ManageShowConnectButtonInsteadOFDisconnectButton()

			FillRegisteredBluetoothHIDDevicesList()

			LB_RegisteredBluetoothHIDDevices.Focus()


		Catch ex As Exception

		End Try

	End Sub

#End Region

#Region " Fill List "

	''' <summary>
	''' Rebuilds the list from BluetoothEx.Devices, keeping only paired HID devices; each item is
	''' guarded separately so one bad device does not stop the rest.
	''' </summary>
	Private Sub FillRegisteredBluetoothHIDDevicesList()

		Try

			LB_RegisteredBluetoothHIDDevices.Items.Clear()

			Dim device As BluetoothEx.BluetoothDevice
			For Each device In BluetoothEx.Devices.Values
				' add only registered bluetooth HID device (with pin then cod match Human_Interface_Device (1280)
				Try
					' A non-empty PIN marks the device as registered; the COD is masked with 3840
					' (&HF00) and must equal 1280 (&H500), e.g. a COD of &H2540 gives &H500 and
					' passes.
					If device IsNot Nothing AndAlso device.PIN.Length > 0 AndAlso (device.COD And 3840) = 1280 Then
						' The list holds display objects, not devices, so later code finds the
						' device again from the BTAddress string.
						Dim deviceForDisplay As New clsBTHIDDeviceDisplay(device.Name, device.Address.ToString(), device.UserData("username"))
						LB_RegisteredBluetoothHIDDevices.Items.Add(deviceForDisplay)
					End If
				Catch ex As Exception

				End Try
			Next

		Catch ex As Exception

		End Try

	End Sub

#End Region

#Region " User Events "

	''' <summary>
	''' Matches by address string, not object identity, against BluetoothEx.ConnectedDevices; it
	''' returns False for Nothing, for no match (the default function result) and on any exception.
	''' </summary>
	Private Function CheckIsDeviceConnected(ByRef BTDevicePara As BluetoothEx.BluetoothDevice) As Boolean

		Try

			If BTDevicePara Is Nothing Then
				Return False
			End If

			Dim BlueToothDevice As BluetoothEx.BluetoothDevice
			For Each BlueToothDevice In BluetoothEx.ConnectedDevices
				If BlueToothDevice.Address.ToString() = BTDevicePara.Address.ToString() Then
					Return True
				End If
			Next

		Catch ex As Exception

			Return False

		End Try

	End Function

	''' <summary>
	''' Shows exactly one of Connect and Disconnect according to IsBTHIDRunning, and moves the focus
	''' to the new button only if the hidden one had it.
	''' </summary>
	Private Sub ManageShowConnectButtonInsteadOFDisconnectButton()

		Dim boHasFocus As Boolean
		If IsBTHIDRunning Then

			boHasFocus = BT_BTHIDDeviceConnect.Focused

			BT_BTHIDDeviceConnect.Hide()
			BT_BTHIDDeviceDisconnect.Show()

			' the focus belonged to the connect button and the disconnect button exist now, then give the focus to the disconnect button
			If boHasFocus Then
				' During a suspend the focus is left alone, so a disconnect caused by the suspend
				' does not move it.
				If Not IsGoingToSuspend Then
					BT_BTHIDDeviceDisconnect.Focus()
				End If
			End If

		Else

			boHasFocus = BT_BTHIDDeviceDisconnect.Focused

			BT_BTHIDDeviceConnect.Show()
			BT_BTHIDDeviceDisconnect.Hide()

			' the focus belonged to the disconnect button and the connect button exist now, then give the focus to the connect button
			If boHasFocus Then
				If Not IsGoingToSuspend Then
					BT_BTHIDDeviceConnect.Focus()
				End If
			End If

		End If

	End Sub

	Private Sub SelectLastBluetoothHID()

		Try

			' When HID is running, the current BluetoothEx.HIDDevice is the target; otherwise the
			' address saved in Settings is.
			If IsBTHIDRunning Then

				' if bluetooth HID is running then select the current running HID
				' if the last device address is empty, then select the first device
				If BluetoothEx.HIDDevice Is Nothing Then
					LB_RegisteredBluetoothHIDDevices.SelectedIndex = 0
					Exit Sub
				End If

				' After each item that does not match, the index is reset to 0, so with no match
				' the first item stays selected; a match exits at once with its own index.
				Dim i As Integer
				For i = 0 To LB_RegisteredBluetoothHIDDevices.Items.Count - 1
					If CType(LB_RegisteredBluetoothHIDDevices.Items(i), clsBTHIDDeviceDisplay).BTAddress = BluetoothEx.HIDDevice.Address.ToString() Then
						' device address found
						LB_RegisteredBluetoothHIDDevices.SelectedIndex = i
						Exit Sub
					End If

					' device address not found
					LB_RegisteredBluetoothHIDDevices.SelectedIndex = 0
				Next

			Else

				' if bluetooth HID is not running then select the last saved HID
				' if the last device address is empty, then select the first device
				If Settings.strLastBluetoothHIDDeviceAddress.Length = 0 Then
					LB_RegisteredBluetoothHIDDevices.SelectedIndex = 0
					Exit Sub
				End If

				Dim i As Integer
				For i = 0 To LB_RegisteredBluetoothHIDDevices.Items.Count - 1
					If CType(LB_RegisteredBluetoothHIDDevices.Items(i), clsBTHIDDeviceDisplay).BTAddress = Settings.strLastBluetoothHIDDeviceAddress Then
						' device address found
						LB_RegisteredBluetoothHIDDevices.SelectedIndex = i
						Exit Sub
					End If

					' device address not found
					LB_RegisteredBluetoothHIDDevices.SelectedIndex = 0
				Next

			End If

		Catch ex As Exception

			' Reached for example when the list is empty and setting index 0 throws; the retry
			' throws again and is ignored, leaving nothing selected.
			Try
				LB_RegisteredBluetoothHIDDevices.SelectedIndex = 0
			Catch ex2 As Exception

			End Try

		End Try

	End Sub

	''' <summary>
	''' Writes the selected item's address, or an empty string when nothing is selected;
	''' SelectLastBluetoothHID treats an empty string as "select the first device".
	''' </summary>
	Private Sub SaveShownSetting()

		Try

			Dim strBluetoothHIDDeviceAddress As String = ""
			If LB_RegisteredBluetoothHIDDevices.SelectedIndex >= 0 Then
				strBluetoothHIDDeviceAddress = CType(LB_RegisteredBluetoothHIDDevices.SelectedItem, clsBTHIDDeviceDisplay).BTAddress
			End If

			Settings.strLastBluetoothHIDDeviceAddress = strBluetoothHIDDeviceAddress

			FormReader.WriteUserData(Settings, C_BLUETOOTH_HID_USERFILE, "")

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Connects the selected device, then saves it as the last device and marks HID as running; a
	''' failure in HIDConnect is shown in TB_Info and skips both steps.
	''' </summary>
	Private Sub OnConnect()

		Try

			TB_Info.Text = ""

			IsGoingToSuspend = False

			If BluetoothEx.IsBluetoothRunning() Then

				If LB_RegisteredBluetoothHIDDevices.Items.Count = 0 Then
					MsgBox.Show(Strings.txt_MSGRegisterBluetoothHIDDevice, MsgBox.enButtons.OK, MsgBox.enDefaultBt.None, Nothing)
					Exit Sub
				End If

				' Connect to Bluetooth HID device
				Dim strBluetoothAddress As String = CType(LB_RegisteredBluetoothHIDDevices.SelectedItem, clsBTHIDDeviceDisplay).BTAddress

				' The device object is looked up from the address again, and this object becomes
				' BluetoothEx.HIDDevice, which the event handlers compare by reference.
				Dim BTAddressHIDDevice As New BluetoothEx.BT_ADDR(strBluetoothAddress)
				Dim BlueToothDeviceHIDDevice As BluetoothEx.BluetoothDevice = BluetoothEx.Devices.FindDeviceFromAddress(BTAddressHIDDevice)

				BluetoothEx.HIDDevice = BlueToothDeviceHIDDevice

				' Cleared before connecting so that a later drop of this connection is reported as
				' unexpected.
				m_boExpectedDisconnection = False
				Try
					BluetoothEx.HIDConnect(BlueToothDeviceHIDDevice, True, True)
				Catch exBTHIDConnect As Exception
					TB_Info.Text = exBTHIDConnect.Message
					Exit Sub
				End Try

			Else

				MsgBox.Show(Strings.txt_MSGStartBluetooth, MsgBox.enButtons.OK, MsgBox.enDefaultBt.None, Nothing)
				Exit Sub

			End If

			SaveShownSetting()

			' This runs only when HIDConnect did not throw.
			' ShowMe recomputes the flag from ConnectedDevices.
			IsBTHIDRunning = True

			ManageShowConnectButtonInsteadOFDisconnectButton()

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Disconnects the current HIDDevice and shows Connect again; the running flag is cleared even
	''' when HIDDisconnect throws.
	''' </summary>
	Private Sub OnDisconnect(ByVal boIsSuspending As Boolean)

		Try

			TB_Info.Text = ""

			Try
				' Must be set before HIDDisconnect, because the disconnection event it raises
				' reads this flag.
				m_boExpectedDisconnection = True
				BluetoothEx.HIDDisconnect(BluetoothEx.HIDDevice, False)

				' Waits 300 ms after the disconnect request before the buttons are switched.
				System.Threading.Thread.Sleep(300)
			Catch exDisconnect As Exception

			End Try

			IsBTHIDRunning = False

			ManageShowConnectButtonInsteadOFDisconnectButton()

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Saves the selection and hides the form; the form is hidden even if saving fails.
	''' </summary>
	Private Sub OnOK()

		Try

			SaveShownSetting()

		Catch ex As Exception

		End Try

		Hide()

	End Sub

	''' <summary>
	''' Hides without saving; a selection made since the last connect or OK is not written to the
	''' user file.
	''' </summary>
	Private Sub OnCancel()

		Hide()

	End Sub

#End Region

#Region " Bluetooth Events "

	''' <summary>
	''' Reacts only when the connected object is the same instance as BluetoothEx.HIDDevice; other
	''' devices' connections are ignored.
	''' </summary>
	Private Sub OnEventConnection(ByVal Device As BluetoothEx.BluetoothDevice, ByVal ConnectionHandle As Short, _
								ByVal LinkType As BluetoothEx.BT_LINK_TYPE, ByVal Encrypted As Boolean)

		Try

			If Device Is BluetoothEx.HIDDevice Then
				IsBTHIDRunning = True
				ManageShowConnectButtonInsteadOFDisconnectButton()
			End If

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Handles the stack-down event subscribed in MyNew; the shown body changes no form state.
	''' </summary>
	Private Sub OnStackDown()
		Dim strMessage As String = "Stack down"
	End Sub

	Private Sub OnEventDisconnection(ByVal Device As BluetoothEx.BluetoothDevice, ByVal ConnectionHandle As Short, ByVal Reason As Byte)

		Try

			' Without a device, the state is recomputed by address; when still connected the flag
			' is set but the buttons are not refreshed.
			If Device Is Nothing Then
				If CheckIsDeviceConnected(BluetoothEx.HIDDevice) Then
					IsBTHIDRunning = True
					Exit Sub
				Else
					IsBTHIDRunning = False
					ManageShowConnectButtonInsteadOFDisconnectButton()
					Exit Sub
				End If
			End If

			If Device Is BluetoothEx.HIDDevice Then

				' A deliberate disconnect from OnDisconnect sets the flag first, so only other
				' drops show the message and speak it.
				If Not m_boExpectedDisconnection Then
					' in case it's an unexpected disconnection warn the user
					Dim strErrorCode As String = GetErrorCodeString(Reason)
					Dim strInfo As String = Strings.txt_HIDUnexpectedDisconnection + " " + Strings.txt_ErrorCode + " " + strErrorCode
					TB_Info.Text = strInfo
					Audio.SpeakerSystem.speak(strInfo, Nothing, False)
				End If

				IsBTHIDRunning = False
				ManageShowConnectButtonInsteadOFDisconnectButton()

			End If

		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Reason 22 maps to a localized text; any other value is shown in decimal, e.g. Reason 19
	''' gives "... Error code 19".
	''' </summary>
	Private Function GetErrorCodeString(ByVal ErrorCode As Byte) As String

		Try

			Select Case ErrorCode
				Case 22
					Return Strings.txt_ErrorCode_DeviceDontKnowCommand

				Case Else
					Return ErrorCode.ToString()

			End Select

		Catch ex As Exception
			Return ""

		End Try

	End Function

	''' <summary>
	''' Only STATE_DISCONNECTED is handled; it shows the invalid-status text in TB_Info and speaks
	''' it, and does not touch the running flag or the buttons.
	''' </summary>
	Private Sub OnHIDStatusChanged(ByVal Status As BluetoothEx.HID_STATE, ByVal Reason As Integer)

		Try
			If (Status = BluetoothEx.HID_STATE.STATE_DISCONNECTED) Then

				TB_Info.Text = Strings.txt_HIDInInvalidSatus
				m_boFocusInfoTextBox = True
				Audio.SpeakerSystem.speak(Strings.txt_HIDInInvalidSatus, Nothing, False)

			End If

		Catch ex As Exception

		End Try

	End Sub

#End Region

#Region " Generic PUBLIC Properties "

	Private Property IsBTHIDRunning() As Boolean
		Get
			Return m_boIsBTHIDRunning
		End Get
		Set(ByVal Value As Boolean)
			m_boIsBTHIDRunning = Value
		End Set
	End Property

#End Region

#Region " Generic PRIVATE Properties "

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

#End Region

#Region " PUBLIC Functions "

	''' <summary>
	''' The list must be filled before SelectLastBluetoothHID runs; the running flag is then
	''' recomputed from ConnectedDevices before the buttons are updated, so state from an earlier
	''' showing is not trusted.
	''' </summary>
	Friend Sub ShowMe()

		FillRegisteredBluetoothHIDDevicesList()

		SelectLastBluetoothHID()

		Try
			If CheckIsDeviceConnected(BluetoothEx.HIDDevice) Then
				IsBTHIDRunning = True
			Else
				IsBTHIDRunning = False
			End If
		Catch ex As Exception

		End Try

		ManageShowConnectButtonInsteadOFDisconnectButton()

		LB_RegisteredBluetoothHIDDevices.Focus()

		If Not Me.Visible Then
			Me.Show()
		End If

		Me.BringToFront()
		MyBase.Show()

	End Sub

#End Region

#Region " Handle controls events "

	Private Sub BT_BTHIDDeviceConnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_BTHIDDeviceConnect.Click
		OnConnect()
	End Sub

	Private Sub BT_BTHIDDeviceDisconnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_BTHIDDeviceDisconnect.Click
		OnDisconnect(False)
	End Sub

	Private Sub BT_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_OK.Click
		OnOK()
	End Sub

	Private Sub BT_Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
		OnCancel()
	End Sub

	Private Sub frmBluetoothHID_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
		IsFormActivated = True
	End Sub

	Private Sub frmBluetoothHID_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
		IsFormActivated = False
	End Sub

#End Region

#Region " Handle AppManager Events "

	Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles m_AppManager.On_MenuItemClick
		ShowMe()
	End Sub

	''' <summary>
	''' Example: first request finds the counter at 0, raises it to 1, disconnects, then raises it
	''' to 2; a second request only raises it to 3. deny is left unchanged, so the suspend is never
	''' refused.
	''' </summary>
	Private Sub On_RequestSuspend(ByRef deny As Boolean) Handles m_AppManager.On_RequestSuspend

		IsGoingToSuspend = True

		If m_intRequestSuspendCounter = 0 Then
			' increment request suspend counter
			m_intRequestSuspendCounter += 1
			' the first time the sinking button is pressed disconnect HID device
			Try
				OnDisconnect(True)

			Catch ex As Exception

			End Try

		End If

		' increment request suspend counter
		m_intRequestSuspendCounter += 1

	End Sub

	''' <summary>
	''' Resetting the counter lets the next suspend cycle disconnect again.
	''' </summary>
	Private Sub On_Suspending() Handles m_AppManager.On_Suspending
		' reset request suspend counter
		m_intRequestSuspendCounter = 0
	End Sub

	''' <summary>
	''' Clears the suspend flag so that button swaps move the focus again.
	''' </summary>
	Private Sub OnWakeUp() Handles m_AppManager.On_WakeUp

		IsGoingToSuspend = False

		' reset request suspend counter
		m_intRequestSuspendCounter = 0

	End Sub

#End Region

#Region " C L A S S "

#Region " Configuration helper classes "

	''' <summary>
	''' Declared defaults; MyNew passes this instance to LocalizeStrings with the language file.
	''' </summary>
	Private Class clsBluetoothHIDDevicesStrings
		Public txt_HIDInInvalidSatus As String = "Human interface device in invalid status"
		Public txt_HIDUnexpectedDisconnection As String = "Human interface device unexpected disconnection"
		Public txt_ErrorCode As String = "Error code"
		Public txt_ErrorCode_DeviceDontKnowCommand As String = "the device don't know the command"
		Public txt_MSGStartBluetooth As String = "Please start the Bluetooth interface"
		Public txt_MSGRegisterBluetoothHIDDevice As String = "Please register a Bluetooth Human Interface Device"
	End Class

	''' <summary>
	''' Default empty address means "select the first device" until a value is read from or written
	''' to the user file.
	''' </summary>
	Private Class clsBluetoothHIDDevicesSettings
		Public strLastBluetoothHIDDeviceAddress As String = ""
	End Class

	''' <summary>
	''' ListBox item; the ListBox displays it through ToString, and BTAddress is the key used for
	''' selection and connection.
	''' </summary>
	Public Class clsBTHIDDeviceDisplay
		Public Name As String
		Public UserName As String
		Public BTAddress As String
		Public Sub New(ByVal NamePara As String, ByVal BTAddressPara As String, ByVal UserNamePara As String)
			Name = NamePara
			BTAddress = BTAddressPara
			UserName = UserNamePara
		End Sub
		''' <summary>
		''' Prefers the user-given name when it is non-empty; an empty or Nothing UserName (the
		''' exception is caught) falls back to the device name.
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

#End Region

End Class
