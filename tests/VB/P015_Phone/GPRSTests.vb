Imports System.Reflection
Imports ProntoLib

''' <summary>The GPRS dialler ("mobile phone>" then "GPRS..."): its RAS entries and dialling one with a paired phone.</summary>
Public Class GPRSTests

    Private ReadOnly GPRS As Form

    Public Sub New()
        ' The phone of the Bluetooth stand-in's peers, paired as the Bluetooth settings do (on the interface
        ' thread, where the shell's start brought Bluetooth up).
        Ui.Run(Sub()
                   Dim address As New BluetoothEx.BT_ADDR("00803789A1B2")
                   If BluetoothEx.Devices.FindDeviceFromAddress(address) Is Nothing Then BluetoothEx.Devices.Add(address, New BluetoothEx.BluetoothDevice(address))
                   If BluetoothEx.Devices.FindDeviceFromAddress(address).PIN = "" Then BluetoothEx.Devices.FindDeviceFromAddress(address).PIN = "1234"
               End Sub)
        For Each leftover As String In {"test APN", "dial test"}
            ' A leftover entry of the same name would make the first save in Fill ask about
            ' overwriting, as the second save in the first test does.
            If RasEntry(leftover) IsNot Nothing Then Intelliprog.Net.Ras.DeleteEntry(RasEntry(leftover))
        Next
        Ui.Open("GPRS...")
        ' Finds the dialler among the open forms by its form name once the shell has opened it.
        GPRS = Ui.Run(Function() Application.OpenForms("frmGPRS"))
    End Sub

    Private Function Manager() As Form
        Return Ui.Run(Function() PhoneModem.Part(Of Form)(GPRS, "objfrmRASManager"))
    End Function

    Private Function Entry() As Form
        Return Ui.Run(Function() PhoneModem.Part(Of Form)(Manager(), "objfrmEditRAS"))
    End Function

    Private Function Names() As ListBox
        Return Ui.Run(Function() PhoneModem.Part(Of ListBox)(Manager(), "LB_RASConnectionNames"))
    End Function

    Private Sub Click(ByVal owner As Form, ByVal button As String)
        Ui.Run(Sub() PhoneModem.Part(Of Button)(owner, button).PerformClick())
    End Sub

    ''' <summary>"new entry" in the RAS manager: the entry dialog filled in; OK is left to the caller.</summary>
    Private Sub Fill(ByVal name As String, ByVal number As String)
        ' OK is left out because saving over an existing name shows a question, which needs
        ' Ui.Post and Ui.Answer instead of a plain click.
        Click(GPRS, "BT_RASConnectionManager")
        Click(Manager(), "BT_AddRASCOnnection")
        Ui.Run(Sub()
                   PhoneModem.Part(Of TextBox)(Entry(), "TB_Name").Text = name
                   PhoneModem.Part(Of TextBox)(Entry(), "TB_PhoneNumber").Text = number
                   PhoneModem.Part(Of TextBox)(Entry(), "TB_User").Text = "web"
                   PhoneModem.Part(Of TextBox)(Entry(), "TB_Password").Text = "secret"
                   PhoneModem.Part(Of TextBox)(Entry(), "TB_AccessPointName").Text = "internet.test"
               End Sub)
    End Sub

    Private Function RasEntry(ByVal name As String) As Intelliprog.Net.RasEntry
        ' Reads the RAS store directly, not the form, and gives Nothing when no entry has that
        ' name.
        Return Intelliprog.Net.Ras.Entries.FirstOrDefault(Function(e) e.Name = name)
    End Function

    <Fact>
    Public Sub CreatesEditsAndDeletesARASEntry()
        Fill("test APN", "*99***1#")
        Click(Entry(), "BT_OK")
        Assert.Contains("test APN", Names().Items.Cast(Of String)())
        Assert.Equal({"*99***1#", "web", "secret"}, {RasEntry("test APN").PhoneNumber, RasEntry("test APN").GetDialParams().UserName, RasEntry("test APN").GetDialParams().Password})
        ' The access point name is kept in the GPRS.XML user data under the entry's name, not in
        ' the RAS entry.
        Assert.Equal("internet.test", Pronto.FormReader.ReadUserData("GPRS.XML", "test APN", "accesspointname", ""))

        Fill("test APN", "*99#")
        ' Same name again: the save asks whether to overwrite, so the click is posted for
        ' Ui.Answer to press Yes, and WaitFor then waits for the store to change.
        Ui.Post(Sub() PhoneModem.Part(Of Button)(Entry(), "BT_OK").PerformClick())
        Ui.Answer("Yes")
        Assert.True(Ui.WaitFor(Function() RasEntry("test APN").PhoneNumber = "*99#"))
        Ui.Run(Sub() Names().SelectedItem = "test APN")
        Click(Manager(), "BT_PropertyRASConnection")
        ' Reopened through Properties, the dialog shows the second number, read back from the
        ' store.
        Assert.Equal("*99#", Ui.Run(Function() PhoneModem.Part(Of TextBox)(Entry(), "TB_PhoneNumber").Text))
        Click(Entry(), "BT_Cancel")

        Ui.Run(Sub() Names().SelectedItem = "test APN")
        ' Delete asks first as well, hence the same post and answer.
        Ui.Post(Sub() PhoneModem.Part(Of Button)(Manager(), "BT_DeleteRASCOnnection").PerformClick())
        Ui.Answer("Yes")
        Assert.True(Ui.WaitFor(Function() Not Names().Items.Contains("test APN")))
        Assert.Null(RasEntry("test APN"))
        Click(Manager(), "BT_Cancel")
    End Sub

    <Fact>
    Public Sub DialsAnEntryShowsItsStatesAndHangsUp()
        Fill("dial test", "*99#")
        Click(Entry(), "BT_OK")
        Click(Manager(), "BT_OK")
        ' Saving in the manager leaves the new entry selected in the dialler's list, which is the
        ' entry BT_Start dials.
        Assert.Equal("dial test", Ui.Run(Function() PhoneModem.Part(Of ListBox)(GPRS, "LB_RASConnection").SelectedItem))
        Click(GPRS, "BT_Start")
        ' The window becomes the active one, as the shell makes it (no window manager runs under Xvfb).
        Ui.Run(Sub() GPRS.GetType().GetMethod("OnActivated", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(GPRS, {EventArgs.Empty}))
        Dim status As TextBox = Ui.Run(Function() PhoneModem.Part(Of TextBox)(GPRS, "TB_Status"))
        Dim states As New List(Of String)
        ' Each new status text is recorded as the wait polls, and the list goes into the failure
        ' message.
        Assert.True(Ui.WaitFor(Function()
                                   If states.Count = 0 OrElse states.Last() <> status.Text Then states.Add(status.Text)
                                   Return status.Text = "Connected"
                               End Function), String.Join(", ", states))
        ' More than two recorded texts means the status passed through intermediate states before
        ' Connected.
        Assert.True(states.Count > 2, String.Join(", ", states))
        Using init As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Drivers\Unimodem\Init")
            ' The first modem init string carries the access point name Fill entered; both values
            ' end with a carriage return.
            Assert.Equal({"at+cgdcont=1,""IP"",""internet.test"", """",0,0" & vbCr, "ate0" & vbCr}, {init.GetValue("1"), init.GetValue("2")})
        End Using
        Click(GPRS, "BT_Stop")
        Assert.True(Ui.WaitFor(Function() status.Text = "Disconnected"), status.Text)
        Assert.Equal("hang up", Ui.Run(Function() PhoneModem.Part(Of TextBox)(GPRS, "TB_Info").Text))
    End Sub

    ''' <summary>The link drops by itself: once the status shows it, the Bluetooth port is gone and the power-off timer off.</summary>
    <Fact>
    Public Sub ALinkThatDropsByItselfReleasesTheBluetoothPort()
        Fill("dial test", "*99#")
        Click(Entry(), "BT_OK")
        Click(Manager(), "BT_OK")
        Click(GPRS, "BT_Start")
        Ui.Run(Sub() GPRS.GetType().GetMethod("OnActivated", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(GPRS, {EventArgs.Empty}))
        Dim status As TextBox = Ui.Run(Function() PhoneModem.Part(Of TextBox)(GPRS, "TB_Status"))
        Assert.True(Ui.WaitFor(Function() status.Text = "Connected"), status.Text)
        Assert.True(Ui.Run(Function() BluetoothEx.IsPort(SolvoRix.frmGPRS.C_BLUETOOTH_COMPORT)))
        ' Hanging up the form's own connection object drops the link without BT_Stop, as a lost
        ' link would.
        Ui.Run(Sub() PhoneModem.Part(Of Intelliprog.Net.RasEntry)(GPRS, "ras_conn").Hangup())
        Assert.True(Ui.WaitFor(Function() status.Text = "Disconnected"), status.Text)
        ' Once Disconnected shows, the Bluetooth port must already be released and the auto
        ' power-off timer stopped.
        Assert.False(Ui.Run(Function() BluetoothEx.IsPort(SolvoRix.frmGPRS.C_BLUETOOTH_COMPORT)))
        Assert.False(Ui.Run(Function() PhoneModem.Part(Of System.Windows.Forms.Timer)(GPRS, "TimerAutoPowerOff").Enabled))
    End Sub

End Class
