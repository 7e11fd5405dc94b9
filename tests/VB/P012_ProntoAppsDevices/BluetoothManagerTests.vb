' These tests work the Bluetooth manager forms through the Dev helpers, the way a user would, and
' then check the resulting state in BluetoothEx. Manager opens the shell item and waits for the
' visible form. Add and Remove follow the dialogs from search to PIN, and from selection to the
' Yes answer. Paired builds on Manager and Add, so other tests can start from a paired peer.
' Several tests leave the stack running, the keyboard unlisted and the identity restored, so later
' tests begin from a known state.
Imports System.Linq
Imports System.Reflection
Imports ProntoAppsDevices
Imports ProntoLib

''' <summary>The Bluetooth manager (shell: Interface> Bluetooth...) on the Bluetooth stand-in, whose peers
''' are a Phone, a Braille Display and a Keyboard (stubs/native/btdrt/btdrt.peers).</summary>
Public Class BluetoothManagerTests

    ''' <summary>
    ''' This may be called again after the form has closed, as the switch test does.
    ''' </summary>
    Friend Shared Function Manager() As frmBluetoothDevices
        Ui.Open("Bluetooth...")
        Return Dev.Shown(Of frmBluetoothDevices)()
    End Function

    Friend Shared Function Peer(ByVal name As String) As BluetoothEx.BluetoothDevice
        ' First throws when no peer has exactly this name.
        Return BluetoothEx.Devices.Values.Cast(Of BluetoothEx.BluetoothDevice)().First(Function(d) d.Name = name)
    End Function

    ''' <summary>Adds a peer as the user does: search, pick it, give its PIN (and user name).</summary>
    Friend Shared Sub Add(ByVal b As frmBluetoothDevices, ByVal name As String, ByVal pin As String, Optional ByVal userName As String = "")
        Dev.Click(b, "BT_AddDevice")
        Dim a As frmAddBluetoothDevice = Dev.Shown(Of frmAddBluetoothDevice)()
        ' The in-range list marks each device with a leading "*"; the search can finish later, so
        ' the list is polled until the name shows up.
        Assert.True(Ui.WaitFor(Function() Dev.Items(a, "LB_BTDevicesInRange").Contains("*" & name)), "found " & name)
        Dev.SelectItem(a, "LB_BTDevicesInRange", "*" & name)
        Dev.Click(a, "BT_Select")
        Dim p As frmBluetoothDeviceProperty = Dev.Shown(Of frmBluetoothDeviceProperty)()
        ' The property dialog opens already filled with the peer's device name.
        Assert.Equal(name, Dev.Text(p, "TB_DeviceName"))
        Dev.SetText(p, "TB_PIN", pin)
        Dev.SetText(p, "TB_UserName", userName)
        Dev.Click(p, "BT_OK")
    End Sub

    Friend Shared Sub Remove(ByVal b As frmBluetoothDevices, ByVal shown As String)
        Dev.SelectItem(b, "LB_RegisteredBluetoothDevices", shown)
        ' The click is posted because it opens a modal box; Ui.Answer then answers Yes, and the
        ' wait lasts until the entry is gone.
        Dev.ClickToBox(b, "BT_RemoveDevice")
        Ui.Answer("Yes")
        Assert.True(Ui.WaitFor(Function() Not Dev.Items(b, "LB_RegisteredBluetoothDevices").Contains(shown)))
    End Sub

    ''' <summary>The peer paired under its own name, as the other screens' tests need it.</summary>
    Friend Shared Sub Paired(ByVal name As String)
        Dim b As frmBluetoothDevices = Manager()
        Dim known As BluetoothEx.BluetoothDevice = BluetoothEx.Devices.Values.Cast(Of BluetoothEx.BluetoothDevice)().FirstOrDefault(Function(d) d.Name = name)
        ' An empty PIN means unpaired (removal clears it, as the edit test shows), so only an
        ' unknown or unpaired peer goes through Add with PIN 0000.
        If known Is Nothing OrElse known.PIN.Length = 0 Then Add(b, name, "0000")
        ' Cancel closes the manager and keeps the pairing.
        Dev.Click(b, "BT_Cancel")
    End Sub

    <Fact>
    Public Sub AddedDeviceIsListedEditedAndRemoved()
        Dim b As frmBluetoothDevices = Manager()
        ' Matching "eyboard" catches leftovers such as "Keyboard", "My keyboard" and "Desk
        ' keyboard", whatever the case of their first letter.
        For Each shown As String In Dev.Items(b, "LB_RegisteredBluetoothDevices").Where(Function(s) s.Contains("eyboard"))
            Remove(b, shown)
        Next
        Add(b, "Keyboard", "1234", "My keyboard")
        ' When a user name is given, the list shows that name instead of the device name.
        Assert.Contains("My keyboard", Dev.Items(b, "LB_RegisteredBluetoothDevices"))
        Assert.Equal("1234", Peer("Keyboard").PIN)

        Dev.SelectItem(b, "LB_RegisteredBluetoothDevices", "My keyboard")
        Dev.Click(b, "BT_Property")
        Dim p As frmBluetoothDeviceProperty = Dev.Shown(Of frmBluetoothDeviceProperty)()
        Assert.Equal("1234", Dev.Text(p, "TB_PIN"))
        Dev.SetText(p, "TB_UserName", "Desk keyboard")
        Dev.SelectItem(p, "LB_ChangeRole", "Try to change role to slave")
        Dev.Click(p, "BT_OK")
        Assert.Contains("Desk keyboard", Dev.Items(b, "LB_RegisteredBluetoothDevices"))
        ' The chosen role is stored on the peer under the UserData key "changerole".
        Assert.Equal("slave", Peer("Keyboard").UserData("changerole"))

        Remove(b, "Desk keyboard")
        ' Removing the device clears its PIN to the empty string.
        Assert.Equal("", Peer("Keyboard").PIN)
    End Sub

    <Fact>
    Public Sub IdentityIsSetAndAnEmptyOneRefused()
        Dim b As frmBluetoothDevices = Manager()
        Dim old As String = BluetoothEx.Identity
        Dev.Menu(b, "set Bluetooth identity...")
        Dim i As frmBluetoothIdentity = Dev.Shown(Of frmBluetoothIdentity)()
        Assert.Equal(old, Dev.Text(i, "TB_BluetoothIdentity"))
        Dev.SetText(i, "TB_BluetoothIdentity", "")
        ' Speech said earlier is discarded, so only the refusal is checked.
        Ui.TakeOutput()
        Dev.ClickToBox(i, "BT_OK")
        Ui.Answer("OK")
        Assert.Contains("speech: Please set a identity name", Ui.TakeOutput())
        ' A refused empty identity leaves the dialog open for another try.
        Assert.True(Ui.Run(Function() i.Visible))
        Dev.SetText(i, "TB_BluetoothIdentity", "Desk Pronto")
        Dev.Click(i, "BT_OK")
        Assert.Equal("Desk Pronto", BluetoothEx.Identity)
        Dev.Menu(b, "set Bluetooth identity...")
        ' The old identity, saved above, is set back through the same dialog object i.
        Dev.SetText(i, "TB_BluetoothIdentity", old)
        Dev.Click(i, "BT_OK")
    End Sub

    <Fact>
    Public Sub VisibilitySettingIsKeptAndApplied()
        Dim b As frmBluetoothDevices = Manager()
        ' Each pair holds the list text and the expected scan mask; the same digit string is also
        ' stored under BluetoothScanVisibility in BLUETOOTHDEVICESMANAGER.XML.
        For Each c As String() In {({"device visible, services visible", "3"}), ({"unvisible", "0"})}
            Dev.Menu(b, "settings...")
            Dim s As frmBluetoothSettings = Dev.Shown(Of frmBluetoothSettings)()
            Dev.SelectItem(s, "LB_BluetoothScanVisibility", c(0))
            Dev.Click(s, "BT_OK")
            Assert.Equal(CByte(c(1)), BluetoothEx.ScanMask)
            Assert.Equal(c(1), Pronto.FormReader.ReadUserData("BLUETOOTHDEVICESMANAGER.XML", "", "BluetoothScanVisibility", ""))
        Next
    End Sub

    <Fact>
    Public Sub RunningConnectionIsListedAndClosed()
        Paired("Keyboard")
        ' A running connection needs a paired keyboard, so Paired runs first.
        InterfaceScreensTests.ConnectHid()
        Dim b As frmBluetoothDevices = Manager()
        Dev.Menu(b, "running Bluetooth connections...")
        Dim r As frmBluetoothConnectionsRunning = Dev.Shown(Of frmBluetoothConnectionsRunning)()
        Assert.Contains(Dev.Items(r, "LB_RunningBluetoothDevices"), Function(s) s.StartsWith("Keyboard Fieldstrengh"))
        Dev.SelectItem(r, "LB_RunningBluetoothDevices", Dev.Items(r, "LB_RunningBluetoothDevices").First(Function(s) s.StartsWith("Keyboard")))
        Dev.ClickToBox(r, "BT_CloseBTConnection")
        Ui.Answer("Yes")
        Assert.True(Ui.WaitFor(Function() Not Dev.Items(r, "LB_RunningBluetoothDevices").Any(Function(s) s.StartsWith("Keyboard"))))
        ' Closing the entry must also drop the device from the stack's connected devices.
        Assert.DoesNotContain(BluetoothEx.ConnectedDevices, Function(d) d.Name = "Keyboard")
        Dev.Click(r, "BT_OK")
    End Sub

    <Fact>
    Public Sub StackIsSwitchedOffAndOnAgain()
        Dim b As frmBluetoothDevices = Manager()
        ' Off comes first and on second, so the stack ends up running for later tests.
        For Each onOff As Boolean In {False, True}
            Dev.Tick(b, "CB_BluetoothSwitch", onOff)
            Dev.Click(b, "BT_OK")
            ' Switching the stack can be slow, so the wait is 20000 ms, and the manager must also
            ' have closed.
            Assert.True(Ui.WaitFor(Function() BluetoothEx.IsBluetoothRunning() = onOff AndAlso Not b.Visible, 20000))
            b = Manager()
            ' The reopened manager's check box must reflect the new stack state.
            Assert.Equal(onOff, Ui.Run(Function() Dev.Ctl(Of CheckBox)(b, "CB_BluetoothSwitch").Checked))
        Next
    End Sub

    <Fact>
    Public Sub IncomingPairingIsAcceptedWithItsPinOrRefused()
        Manager()
        Dim phone As BluetoothEx.BluetoothDevice = Peer("Phone")
        Dim before As String = phone.PIN
        ' Refusing comes first and accepting second, so the phone ends up paired with 4711.
        For Each accept As Boolean In {False, True}
            ' The stack asks for a PIN when the phone wants to pair (the stand-in's peers never ask by themselves).
            Ui.Run(Sub() CType(GetType(BluetoothEx).GetField("OnPairingRequestEvent", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), [Delegate]).DynamicInvoke(phone))
            Dim r As BluetoothAuthenticationRequest = Dev.Shown(Of BluetoothAuthenticationRequest)()
            Assert.Equal("Phone", Dev.Text(r, "RequestDeviceTextBox"))
            Dev.SetText(r, "PINTextBox", "4711")
            Dev.Click(r, If(accept, "AcceptButton", "RefuseButton"))
            ' A refusal leaves the PIN from before; an acceptance stores the typed one.
            Assert.Equal(If(accept, "4711", before), phone.PIN)
            Assert.True(Ui.WaitFor(Function() Not r.Visible))
        Next
    End Sub

    ''' <summary>The request's device box, focused when the dialog opens, is read after the info text, said once.</summary>
    <Fact>
    Public Sub PairingRequestIsReadWithItsInfoOnce()
        Paired("Phone")
        Dim phone As BluetoothEx.BluetoothDevice = Peer("Phone")
        Ui.TakeOutput()
        Ui.Run(Sub() CType(GetType(BluetoothEx).GetField("OnPairingRequestEvent", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), [Delegate]).DynamicInvoke(phone))
        Dim r As BluetoothAuthenticationRequest = Dev.Shown(Of BluetoothAuthenticationRequest)()
        Dim said As String = Ui.TakeOutput()
        Assert.Contains("speech: Bluetooth request Phone", said)
        ' The prompt must not be spoken twice in a row.
        Assert.DoesNotContain("Bluetooth request Bluetooth request", said)
        Dev.Click(r, "RefuseButton")
        Assert.True(Ui.WaitFor(Function() Not r.Visible))
    End Sub

End Class
