Imports System.Linq
Imports System.Reflection
Imports ProntoAppsDevices
Imports VBTests.Dev

''' <summary>The Wi-Fi configurator (shell: Interface> Wifi...) on the stand-in adapter BGW1, whose
''' nearby access points are Pronto-Home (WPA2, key braille2go), Pronto-Office (WPA, dots12345) and
''' Pronto-Cafe (open).</summary>
Public Class WifiTests

    ''' <summary>Opens Wifi, active, with the short timings a user can set in Wifi_Settings.xml, powered
    ''' on and without network definitions.</summary>
    Private Shared Function OpenWifi() As Wifi
        OpenAnswering("Wifi...")
        Dim w As Wifi = Shown(Of Wifi)()
        Activate(w)
        Ui.Run(Sub()
                   Dim settings As Object = GetType(Wifi).GetField("objclsWifiSettings", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w)
                   For Each s As String() In {({"TimerStatusUpdateOnDialogActivatedInMilliSeconds", "500"}), ({"TimerTicksAutomaticEncryptionModeSearchEachModeDetect", "1"}), ({"SleepingOnWLANStartAfterRemovePreferredNetworksInMilliSeconds", "300"})}
                       settings.GetType().GetField(s(0)).SetValue(settings, CInt(s(1)))
                   Next
               End Sub)
        Power(w, True)
        Do While Items(w, "LB_NWDefinitions").Length > 0
            Click(w, "BT_Delete")
        Loop
        WaitText(w, "TB_Status", "no network defined or active")
        Return w
    End Function

    Private Shared Sub Power(ByVal w As Wifi, ByVal onOff As Boolean)
        If Ui.Run(Function() Ctl(Of CheckBox)(w, "CB_Power").Checked) = onOff Then Return
        Ui.Post(Sub() Tick(w, "CB_Power", onOff))
        Assert.True(Ui.WaitFor(Function() (Ctl(Of Control)(w, "TB_Status").Text = "power is off") <> onOff AndAlso Not Application.OpenForms.OfType(Of Pronto.StandardDialogs.StatusBox)().Any(), 30000))
    End Sub

    ''' <summary>Enters a network in the definition form (automatic encryption mode search on).</summary>
    Private Shared Sub Define(ByVal e As Edit_NWDef, ByVal ssid As String, ByVal key As String)
        SetText(e, "TB_SSID", ssid)
        SetText(e, "TB_Key", key)
        Click(e, "BT_OK")
    End Sub

    Private Shared Function Stored(ByVal key As String) As String
        Return Pronto.FormReader.ReadUserData("Wifi_Settings.xml", "ID_1", key, "")
    End Function

    <Fact>
    Public Sub PowerSwitchesTheAdapter()
        Dim w As Wifi = OpenWifi()
        Assert.Equal("no network defined or active", Text(w, "TB_Status"))
        Power(w, False)
        Assert.Equal("power is off", Text(w, "TB_Status"))
    End Sub

    <Fact>
    Public Sub NewNetworkIsKeptWithItsKeyEncryptedAndConnects()
        Dim w As Wifi = OpenWifi()
        Click(w, "BT_New")
        Define(Shown(Of Edit_NWDef)(), "Pronto-Home", "braille2go")
        Assert.Equal({"Pronto-Home"}, Items(w, "LB_NWDefinitions"))
        Assert.NotEqual("braille2go", Stored("WepKey"))
        Assert.Equal("braille2go", clsWLANEncryption.AESDecrypt(Stored("WepKey")))
        Assert.Equal("connected to Pronto-Home", WaitText(w, "TB_Status", "connected to Pronto-Home"))
    End Sub

    <Fact>
    Public Sub EditDeactivateActivateAndDeleteANetwork()
        Dim w As Wifi = OpenWifi()
        Click(w, "BT_New")
        Define(Shown(Of Edit_NWDef)(), "Pronto-Home", "braille2go")
        Click(w, "BT_Edit")
        Define(Shown(Of Edit_NWDef)(), "Pronto-Office", "dots12345")
        Assert.Equal({"Pronto-Office"}, Items(w, "LB_NWDefinitions"))
        Assert.Equal("Pronto-Office", Stored("SSID"))
        Click(w, "BT_Deactivate")
        Assert.Equal({"Pronto-Office is inactive"}, Items(w, "LB_NWDefinitions"))
        Assert.Equal("no network defined or active", WaitText(w, "TB_Status", "no network defined or active"))
        Click(w, "BT_Activate")
        Assert.Equal("True", Stored("activeProfile"))
        Click(w, "BT_Delete")
        Assert.Empty(Items(w, "LB_NWDefinitions"))
        Assert.Equal("0", Pronto.FormReader.ReadUserData("Wifi_Settings.xml", "ID", "ID_cnt", ""))
    End Sub

    <Fact>
    Public Sub ActivatedNetworksComeFirstAndADeactivatedOneFollowsThem()
        Dim w As Wifi = OpenWifi()
        For Each ssid As String In {"C", "B", "A"}
            Click(w, "BT_New")
            Define(Shown(Of Edit_NWDef)(), ssid, "")
        Next
        SelectItem(w, "LB_NWDefinitions", "A")
        Click(w, "BT_Deactivate")
        Assert.Equal({"B", "C", "A is inactive"}, Items(w, "LB_NWDefinitions"))
        SelectItem(w, "LB_NWDefinitions", "B")
        Click(w, "BT_Deactivate")
        Assert.Equal({"C", "B is inactive", "A is inactive"}, Items(w, "LB_NWDefinitions"))
        SelectItem(w, "LB_NWDefinitions", "A is inactive")
        Click(w, "BT_Activate")
        Assert.Equal({"A", "C", "B is inactive"}, Items(w, "LB_NWDefinitions"))
    End Sub

    <Fact>
    Public Sub AutomaticSearchFindsTheEncryptionModeOfTheNetwork()
        Dim w As Wifi = OpenWifi()
        Click(w, "BT_New")
        Define(Shown(Of Edit_NWDef)(), "Pronto-Office", "dots12345")
        Assert.Equal("WPA2PSK", Stored("EncryptionMode"))
        Assert.Equal("connected to Pronto-Office", WaitText(w, "TB_Status", "connected to Pronto-Office", 60000))
        Assert.Equal("WPAPSK", Stored("EncryptionMode"))
        Assert.Equal("2", Stored("AutomaticEncryptionModeSearch"))
    End Sub

    <Fact>
    Public Sub FoundNetworkIsUsedWithItsSettings()
        Dim w As Wifi = OpenWifi()
        Click(w, "BT_New")
        Dim e As Edit_NWDef = Shown(Of Edit_NWDef)()
        Click(e, "BT_FindVisibleNW")
        Dim f As Find_NW = Shown(Of Find_NW)()
        Assert.Equal({"Pronto-Home -55 dB (Excellent)", "Pronto-Office -66 dB (VeryGood)", "Pronto-Cafe -75 dB (Low) open "}, Items(f, "LB_VisibleNW"))
        SelectItem(f, "LB_VisibleNW", "Pronto-Cafe -75 dB (Low) open ")
        Click(f, "BT_UseThis")
        Assert.Equal("Pronto-Cafe", Text(e, "TB_SSID"))
        Click(e, "BT_OK")
        Assert.Equal("OPEN", Stored("EncryptionMode"))
        Assert.Equal("connected to Pronto-Cafe", WaitText(w, "TB_Status", "connected to Pronto-Cafe"))
    End Sub

    <Fact>
    Public Sub DetailsShowTheConnection()
        Dim w As Wifi = OpenWifi()
        Click(w, "BT_New")
        Define(Shown(Of Edit_NWDef)(), "Pronto-Home", "braille2go")
        WaitText(w, "TB_Status", "connected to Pronto-Home")
        Click(w, "BT_Details")
        Dim d As Wifi_Details = Shown(Of Wifi_Details)()
        Assert.Equal("127.0.0.1", Text(d, "TB_IP"))
        Assert.Equal({"127.0.0.1"}, Items(d, "LB_Gateway"))
        Assert.Equal("00-1A-2B-3C-4D-5E", Text(d, "TB_MacSrv"))
        Assert.Equal("6", Text(d, "TB_Channel"))
        Assert.Equal("-55 dB (Excellent)", Text(d, "TB_Signal"))
        Click(d, "BT_OK")
    End Sub

    <Fact>
    Public Sub KeysOfTheWrongLengthAreRefusedWithTheirMessage()
        Dim w As Wifi = OpenWifi()
        Click(w, "BT_New")
        Dim e As Edit_NWDef = Shown(Of Edit_NWDef)()
        Tick(e, "CB_AutomaticEncryptionModeSearch", False)
        For Each c As String() In {({"WPA2", "abcdefg", "WPA-key is invalid: use at least 8 characters"}),
                                   ({"WEP", "abcdef", "WEP-key is invalid: use 5 or 13 ASCII-characters or 10 or 23 HEX-characters!"})}
            SelectItem(e, "LB_Encryption", c(0))
            SetText(e, "TB_SSID", "Pronto-Home")
            SetText(e, "TB_Key", c(1))
            Ui.TakeOutput()
            ClickToBox(e, "BT_OK")
            Ui.Answer("OK")
            Assert.Contains("speech: " & c(2), Ui.TakeOutput())
        Next
        Tick(e, "CB_AutomaticEncryptionModeSearch", True)
        SetText(e, "TB_Key", "abcdef")
        ClickToBox(e, "BT_OK")
        Ui.Answer("OK")
        Assert.Contains("key is invalid: use at least 8 characters for WPA", Ui.TakeOutput())
        Click(e, "BT_cancel")
        Assert.Empty(Items(w, "LB_NWDefinitions"))
    End Sub

    <Fact>
    Public Sub StoredKeysDecryptToWhatWasEncrypted()
        For Each key As String In {"braille2go", "äöü ß 1234567890!"}
            Dim secret As String = clsWLANEncryption.AESEncrypt(key)
            Assert.NotEqual(key, secret)
            Assert.Equal(key, clsWLANEncryption.AESDecrypt(secret))
        Next
        Assert.Equal("", clsWLANEncryption.AESDecrypt("not base64"))
    End Sub

End Class
