' Drives the device screens under the shell's Interface folder end to end and checks what each
' change does outside the forms. It checks the Bluetooth peer each connection points at, registry
' values under HKLM and HKCU, user data files, the client reported by USB.GetCurrentClient and the
' external braille settings. A typical test pairs a named peer with BluetoothManagerTests.Paired,
' opens its screen through Open, works its controls by name and then asserts. ConnectHid is Friend
' and shared, so other test classes can start from a connected keyboard. The two USB tests that
' build frmUSBModus themselves put the user file flag and the registry key back in Finally, so
' later tests see the usual state.
Imports System.Linq
Imports ProntoAppsDevices
Imports ProntoLib

''' <summary>The other screens of the shell's Interface> folder: Bluetooth HID and PAN, ActiveSync, USB mode
''' and the external braille-device profiles, on the Bluetooth stand-in's peers.</summary>
Public Class InterfaceScreensTests

    ''' <summary>
    ''' Opens a shell item and returns its form of type T. The form is looked up only after the item
    ''' is opened, and it is activated before it is returned, so callers can click on it at once.
    ''' </summary>
    Private Shared Function Open(Of T As Form)(ByVal item As String) As T
        Ui.Open(item)
        Dim f As T = Dev.Shown(Of T)()
        Dev.Activate(f)
        Return f
    End Function

    ''' <summary>
    ''' Reads a named button's Visible flag. The screens swap their connect and disconnect buttons,
    ''' so the tests read the connection state from which button is visible.
    ''' </summary>
    Private Shared Function Visible(ByVal f As Form, ByVal button As String) As Boolean
        Return Ui.Run(Function() Dev.Ctl(Of Button)(f, button).Visible)
    End Function

    ''' <summary>
    ''' Looks up the HID registry entry keyed by the peer's address text. When the key is missing
    ''' the result is Nothing, and CStr(Nothing) never equals "1", so a wait on it keeps failing
    ''' without throwing.
    ''' </summary>
    Private Shared Function HidActive(ByVal name As String) As Object
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\Microsoft\Bluetooth\device\hid\" & BluetoothManagerTests.Peer(name).Address.ToString())
        Return If(key Is Nothing, Nothing, key.GetValue("active"))
    End Function

    ''' <summary>Connects the paired Keyboard through the HID screen.</summary>
    Friend Shared Function ConnectHid() As frmBluetoothHID
        ' Pairing comes first so that the keyboard can be picked from the screen's registered
        ' list.
        BluetoothManagerTests.Paired("Keyboard")
        Dim h As frmBluetoothHID = Open(Of frmBluetoothHID)("Bluetooth HID...")
        Dev.SelectItem(h, "LB_RegisteredBluetoothHIDDevices", "Keyboard")
        ' The connect button is clicked only when it is shown. If the keyboard is still connected
        ' from an earlier call, only the disconnect button is visible and the wait below can pass
        ' without a click.
        If Visible(h, "BT_BTHIDDeviceConnect") Then Dev.Click(h, "BT_BTHIDDeviceConnect")
        ' Connected means all three conditions hold at once: the disconnect button is visible, the
        ' registry entry's active value is "1", and BluetoothHidTests.HidConnectEnded is true.
        Assert.True(Ui.WaitFor(Function() Visible(h, "BT_BTHIDDeviceDisconnect") AndAlso CStr(HidActive("Keyboard")) = "1" AndAlso BluetoothHidTests.HidConnectEnded()), "HID connected")
        Return h
    End Function

    <Fact>
    Public Sub HidKeyboardConnectsAndDisconnects()
        Dim h As frmBluetoothHID = ConnectHid()
        ' Assert.Same checks that it is the very peer object, so an equal copy with the same
        ' address would fail.
        Assert.Same(BluetoothManagerTests.Peer("Keyboard"), BluetoothEx.HIDDevice)
        Dev.Click(h, "BT_BTHIDDeviceDisconnect")
        Assert.True(Ui.WaitFor(Function() Visible(h, "BT_BTHIDDeviceConnect")), "HID disconnected")
        Dev.Click(h, "BT_OK")
    End Sub

    <Fact>
    Public Sub PanConnectsToThePhoneAndDisconnects()
        BluetoothManagerTests.Paired("Phone")
        Dim p As frmBluetoothPAN = Open(Of frmBluetoothPAN)("Bluetooth PAN...")
        Dev.SelectItem(p, "LB_RegisteredBluetoothPANDevices", "Phone")
        Dev.Click(p, "BT_Connect")
        Assert.Same(BluetoothManagerTests.Peer("Phone"), BluetoothEx.PANDevice)
        Assert.True(Ui.Run(Function() Dev.Ctl(Of CheckBox)(p, "CB_PANActive").Checked))
        ' The returned form is dropped and the assertions below keep reading p, so picking the
        ' item again must bring back the same PAN form.
        Open(Of frmBluetoothPAN)("Bluetooth PAN...")
        Assert.True(Visible(p, "BT_Disconnect"))
        Assert.Equal("Current IP address 127.0.0.1", Dev.Text(p, "TB_Status"))
        Dev.Click(p, "BT_Disconnect")
        Assert.True(Visible(p, "BT_Connect"))
        ' After disconnecting, the phone must also be gone from BluetoothEx.ConnectedDevices, not
        ' only the button swapped back.
        Assert.DoesNotContain(BluetoothEx.ConnectedDevices, Function(d) d.Name = "Phone")
        Dev.Click(p, "BT_OK")
    End Sub

    <Fact>
    Public Sub ActiveSyncStartsOverBluetoothAndGoesBackToUsb()
        BluetoothManagerTests.Paired("Phone")
        Dim a As frmActiveSync = Open(Of frmActiveSync)("Active Sync...")
        Dev.SelectItem(a, "LB_RegisteredBluetoothDevices", "Phone")
        Dev.Click(a, "BT_StartBluetoothActiveSync")
        Assert.Same(BluetoothManagerTests.Peer("Phone"), BluetoothEx.ActiveSyncDevice)
        ' HKCU ControlPanel\Comm Cnct reads "BTAS" while syncing over Bluetooth and "usb" after a
        ' stop or a reset. The peer's address is also kept in ACTIVESYNC.XML.
        Assert.Equal("BTAS", Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\Comm").GetValue("Cnct"))
        Assert.Equal(BluetoothEx.ActiveSyncDevice.Address.ToString(), Pronto.FormReader.ReadUserData("ACTIVESYNC.XML", "", "strLastBluetoothDeviceAddress", ""))
        Assert.True(Visible(a, "BT_StopBluetoothActiveSync"))
        Dev.Click(a, "BT_StopBluetoothActiveSync")
        Assert.True(Visible(a, "BT_StartBluetoothActiveSync"))
        Assert.Equal("usb", Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\Comm").GetValue("Cnct"))
        ' A second start followed by the Reset Active Sync menu must end in the same USB state as
        ' the stop button.
        Dev.Click(a, "BT_StartBluetoothActiveSync")
        Dev.Menu(a, "Reset Active Sync")
        Assert.True(Visible(a, "BT_StartBluetoothActiveSync"))
        Assert.Equal("usb", Microsoft.Win32.Registry.CurrentUser.OpenSubKey("ControlPanel\Comm").GetValue("Cnct"))
        Dev.Click(a, "BT_OK")
    End Sub

    ''' <summary>Once activated, the screen is picked again from the menu (shown without being activated anew).</summary>
    <Fact>
    Public Sub UsbModeSwitchesBetweenActiveSyncAndHidBraille()
        Dim u As frmUSBModus = Open(Of frmUSBModus)("USB Modus...")
        ' Each pair holds the list entry and the client that USB.GetCurrentClient must then
        ' report. HID appears twice, so switching back from Active Sync is checked and not only
        ' the first change.
        For Each c As String() In {({"HID", "HID_Braille_Device"}), ({"Active Sync", "Serial_Class"}), ({"HID", "HID_Braille_Device"})}
            Ui.Open("USB Modus...")
            Dev.SelectItem(u, "LB_USBModus", c(0))
            Dev.Click(u, "BT_OK")
            ' client starts empty and is expected to be filled through GetCurrentClient's
            ' argument.
            Dim client As String = ""
            USB.GetCurrentClient(client)
            Assert.Equal(c(1), client)
        Next
    End Sub

    ''' <summary>With "make default on change" in its user file, the screen (built as the start builds it)
    ''' writes the chosen function as the default client driver.</summary>
    <Fact>
    Public Sub UsbModeChangeBecomesTheDefaultWhenSetSo()
        Dim key As String = "Drivers\USB\FunctionDrivers"
        ' The value is removed first (False means no error when it is absent), so the assertion
        ' can only pass if this OK writes it.
        Ui.Run(Sub() Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key, True).DeleteValue("DefaultClientDriver", False))
        Pronto.FormReader.WriteUserData("USBMODUS.XML", "", "MakeUSBModusToDefaultOnChange", "1")
        Dim u As frmUSBModus = Ui.Run(Function() New frmUSBModus())
        Try
            Ui.Run(Sub() u.Show())
            Dev.SelectItem(u, "LB_USBModus", "HID")
            Dev.Click(u, "BT_OK")
            Assert.Equal("HID_Braille_Device", Microsoft.Win32.Registry.LocalMachine.OpenSubKey(key).GetValue("DefaultClientDriver"))
        Finally
            ' The flag goes back to "0" and the form is disposed even when the assertion fails.
            Pronto.FormReader.WriteUserData("USBMODUS.XML", "", "MakeUSBModusToDefaultOnChange", "0")
            Ui.Run(Sub() u.Dispose())
        End Try
    End Sub

    ''' <summary>Without the registry key for the default client driver, the user is told that it was not
    ''' written.</summary>
    <Fact>
    Public Sub UsbModeDefaultThatCannotBeWrittenIsReported()
        Dim key As String = "Drivers\USB\FunctionDrivers"
        ' The whole FunctionDrivers key is removed (no error if it is missing), so the default has
        ' nowhere to be written. ClickToBox and Answer handle the message box that reports this,
        ' and the form still closes.
        Ui.Run(Sub() Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(key, False))
        Pronto.FormReader.WriteUserData("USBMODUS.XML", "", "MakeUSBModusToDefaultOnChange", "1")
        Dim u As frmUSBModus = Ui.Run(Function() New frmUSBModus())
        Try
            Ui.Run(Sub() u.Show())
            Dev.SelectItem(u, "LB_USBModus", "Active Sync")
            Dev.ClickToBox(u, "BT_OK")
            Ui.Answer("OK")
            Assert.True(Ui.WaitFor(Function() Not u.Visible))
        Finally
            ' Only an empty key is recreated here. Values that were under it before the test are
            ' not put back.
            Ui.Run(Sub() Microsoft.Win32.Registry.LocalMachine.CreateSubKey(key).Close())
            Pronto.FormReader.WriteUserData("USBMODUS.XML", "", "MakeUSBModusToDefaultOnChange", "0")
            Ui.Run(Sub() u.Dispose())
        End Try
    End Sub

    <Fact>
    Public Sub BrailleDeviceProfileIsAddedEditedSwitchedAndDeleted()
        BluetoothManagerTests.Paired("Braille Display")
        Dim f As frmProfileBrailleDevices = Open(Of frmProfileBrailleDevices)("extern braille devices...")
        ' Every existing profile is deleted first, each removal confirmed with Yes, so the list
        ' checks below see only this test's profile. DoEvents lets the list refresh before its
        ' length is read again.
        Do While Dev.Items(f, "LB_ProfileList").Length > 0
            Dev.ClickToBox(f, "BT_DeleteProfile")
            Ui.Answer("Yes")
            Ui.Run(Sub() Application.DoEvents())
        Loop
        Dev.Click(f, "BT_AddProfile")
        Dim p As frmProfileBrailleDevicesProperty = Dev.Shown(Of frmProfileBrailleDevicesProperty)()
        Dev.SetText(p, "TB_Name", "Desk display")
        Dev.SelectItem(p, "LB_ConnectionType", "Bluetooth")
        Dev.SelectItem(p, "LB_BluetoothDevices", "Braille Display")
        Dev.Click(p, "BT_OK")
        Assert.Contains("Desk display", Dev.Items(f, "LB_ProfileList"))

        Dev.SelectItem(f, "LB_ProfileList", "Desk display")
        Dev.Click(f, "BT_ProfileProperty")
        ' The property form p from the add step is filled in again, so the screen must reuse that
        ' same form for Property.
        Dev.SetText(p, "TB_Name", "Home display")
        Dev.Click(p, "BT_OK")
        Assert.Contains("Home display", Dev.Items(f, "LB_ProfileList"))
        Assert.DoesNotContain("Desk display", Dev.Items(f, "LB_ProfileList"))

        ' With the switch ticked and the profile selected, OK copies the profile into
        ' Pronto.Braille's external protocol, connection and Bluetooth address.
        Dev.Tick(f, "CB_ExternBrailleDeviceSwitch", True)
        Dev.SelectItem(f, "LB_ProfileList", "Home display")
        Dev.Click(f, "BT_OK")
        Assert.Equal("vario", Pronto.Braille.ExtProtocol)
        Assert.Equal("bluetooth", Pronto.Braille.ExtConnection)
        Assert.Equal(BluetoothManagerTests.Peer("Braille Display").Address.ToString(), Pronto.Braille.ExtBluetoothAddress)

        Ui.Open("extern braille devices...")
        Dev.SelectItem(f, "LB_ProfileList", "Home display")
        Dev.ClickToBox(f, "BT_DeleteProfile")
        Ui.Answer("Yes")
        ' The deletion is waited for because the list updates after the confirmation. Unticking
        ' the switch afterwards clears ExtProtocol to Nothing.
        Assert.True(Ui.WaitFor(Function() Not Dev.Items(f, "LB_ProfileList").Contains("Home display")))
        Dev.Tick(f, "CB_ExternBrailleDeviceSwitch", False)
        Dev.Click(f, "BT_OK")
        Assert.Null(Pronto.Braille.ExtProtocol)
    End Sub

End Class
