' Exercises the Wi-Fi configurator and its dialogs by control name and checks both the status text
' and what is stored for a network in Wifi_Settings.xml. OpenWifi prepares each screen test: it
' opens and activates the form and shortens three private timing settings by reflection. It can
' also power the adapter on, and it deletes every network definition. Because the definitions are
' cleared first, Stored reads section ID_1, which in these tests is the network just defined. The
' last two tests reach private members by reflection to check the ping timer and web address
' handling, and the key encryption on its own.
Imports System.Linq
Imports System.Reflection
Imports ProntoAppsDevices

''' <summary>The Wi-Fi configurator (shell: Interface> Wifi...) on the stand-in adapter BGW1, whose
''' nearby access points are Pronto-Home (WPA2, key braille2go), Pronto-Office (WPA, dots12345) and
''' Pronto-Cafe (open).</summary>
Public Class WifiTests

    ''' <summary>Opens Wifi, active, with the short timings a user can set in Wifi_Settings.xml, without
    ''' network definitions (and with the adapter powered on).</summary>
    Private Shared Function OpenWifi(Optional ByVal powered As Boolean = True) As Wifi
        Dev.OpenAnswering("Wifi...")
        Dim w As Wifi = Dev.Shown(Of Wifi)()
        Dev.Activate(w)
        Ui.Run(Sub()
                   ' The settings object is a private field. Each pair names one of its public
                   ' fields and a value parsed with CInt; for example, "500" becomes 500 for the
                   ' status timer on activation.
                   Dim settings As Object = GetType(Wifi).GetField("objclsWifiSettings", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w)
                   For Each s As String() In {({"TimerStatusUpdateOnDialogActivatedInMilliSeconds", "500"}), ({"TimerTicksAutomaticEncryptionModeSearchEachModeDetect", "1"}), ({"SleepingOnWLANStartAfterRemovePreferredNetworksInMilliSeconds", "300"})}
                       settings.GetType().GetField(s(0)).SetValue(settings, CInt(s(1)))
                   Next
               End Sub)
        ' Callers passing False leave the power switch as they found it and do not wait for the
        ' idle status text.
        If powered Then Power(w, True)
        ' Each click removes one definition. The loop ends only when the list is empty.
        Do While Dev.Items(w, "LB_NWDefinitions").Length > 0
            Dev.Click(w, "BT_Delete")
        Loop
        If powered Then Dev.WaitText(w, "TB_Status", "no network defined or active")
        Return w
    End Function

    Private Shared Sub Power(ByVal w As Wifi, ByVal onOff As Boolean)
        ' Returns at once when the box already has the wanted state, so a call that changes
        ' nothing never waits the 30000 ms for a status change.
        If Ui.Run(Function() Dev.Ctl(Of CheckBox)(w, "CB_Power").Checked) = onOff Then Return
        Ui.Post(Sub() Dev.Tick(w, "CB_Power", onOff))
        ' The condition flips with onOff. Switching on waits until the status is no longer "power
        ' is off" (False <> True). Switching off waits until it is (True <> False).
        Assert.True(Ui.WaitFor(Function() (Dev.Ctl(Of Control)(w, "TB_Status").Text = "power is off") <> onOff, 30000))
    End Sub

    ''' <summary>Enters a network in the definition form (automatic encryption mode search on).</summary>
    Private Shared Sub Define(ByVal e As Edit_NWDef, ByVal ssid As String, ByVal key As String)
        ' Only the SSID and key are typed. The search box and encryption list stay as the form has
        ' them, so tests that need the search off tick it themselves first.
        Dev.SetText(e, "TB_SSID", ssid)
        Dev.SetText(e, "TB_Key", key)
        Dev.Click(e, "BT_OK")
    End Sub

    Private Shared Function Stored(ByVal key As String) As String
        ' Reads one value of the first network entry, section ID_1, with "" as the fallback
        ' argument.
        Return Pronto.FormReader.ReadUserData("Wifi_Settings.xml", "ID_1", key, "")
    End Function

    <Fact>
    Public Sub PowerSwitchesTheAdapter()
        Dim w As Wifi = OpenWifi()
        Assert.Equal("no network defined or active", Dev.Text(w, "TB_Status"))
        Power(w, False)
        Assert.Equal("power is off", Dev.Text(w, "TB_Status"))
    End Sub

    <Fact>
    Public Sub NewNetworkIsKeptWithItsKeyEncryptedAndConnects()
        Dim w As Wifi = OpenWifi()
        Dev.Click(w, "BT_New")
        Define(Dev.Shown(Of Edit_NWDef)(), "Pronto-Home", "braille2go")
        Assert.Equal({"Pronto-Home"}, Dev.Items(w, "LB_NWDefinitions"))
        ' The stored WepKey is not the plain key, yet clsWLANEncryption.AESDecrypt turns it back
        ' into it. This holds for a WPA2 network too, under the WepKey name.
        Assert.NotEqual("braille2go", Stored("WepKey"))
        Assert.Equal("braille2go", clsWLANEncryption.AESDecrypt(Stored("WepKey")))
        Assert.Equal("connected to Pronto-Home", Dev.WaitText(w, "TB_Status", "connected to Pronto-Home"))
    End Sub

    <Fact>
    Public Sub EditDeactivateActivateAndDeleteANetwork()
        Dim w As Wifi = OpenWifi(False)
        Dev.Click(w, "BT_New")
        Define(Dev.Shown(Of Edit_NWDef)(), "Pronto-Home", "braille2go")
        Dev.Click(w, "BT_Edit")
        Define(Dev.Shown(Of Edit_NWDef)(), "Pronto-Office", "dots12345")
        Assert.Equal({"Pronto-Office"}, Dev.Items(w, "LB_NWDefinitions"))
        ' Editing overwrites the one entry rather than adding a second: the list holds only the
        ' new SSID, and ID_1 carries it.
        Assert.Equal("Pronto-Office", Stored("SSID"))
        Dev.Click(w, "BT_Deactivate")
        Assert.Equal({"Pronto-Office is inactive"}, Dev.Items(w, "LB_NWDefinitions"))
        Dev.Click(w, "BT_Activate")
        ' activeProfile is stored as the text "True".
        Assert.Equal("True", Stored("activeProfile"))
        Dev.Click(w, "BT_Delete")
        Assert.Empty(Dev.Items(w, "LB_NWDefinitions"))
        ' ID_cnt in section ID counts the stored definitions and falls to "0" once the last one is
        ' deleted.
        Assert.Equal("0", Pronto.FormReader.ReadUserData("Wifi_Settings.xml", "ID", "ID_cnt", ""))
    End Sub

    <Fact>
    Public Sub ActivatedNetworksComeFirstAndADeactivatedOneFollowsThem()
        Dim w As Wifi = OpenWifi(False)
        ' The networks are defined in the order C, B, A with empty keys, and the list order is
        ' checked after each change.
        For Each ssid As String In {"C", "B", "A"}
            Dev.Click(w, "BT_New")
            Define(Dev.Shown(Of Edit_NWDef)(), ssid, "")
        Next
        Dev.SelectItem(w, "LB_NWDefinitions", "A")
        Dev.Click(w, "BT_Deactivate")
        ' Trace: deactivating A leaves the active B and C ahead of it. Deactivating B then puts it
        ' right after the active networks, before A. Activating A moves it to the top, above C.
        Assert.Equal({"B", "C", "A is inactive"}, Dev.Items(w, "LB_NWDefinitions"))
        Dev.SelectItem(w, "LB_NWDefinitions", "B")
        Dev.Click(w, "BT_Deactivate")
        Assert.Equal({"C", "B is inactive", "A is inactive"}, Dev.Items(w, "LB_NWDefinitions"))
        Dev.SelectItem(w, "LB_NWDefinitions", "A is inactive")
        Dev.Click(w, "BT_Activate")
        Assert.Equal({"A", "C", "B is inactive"}, Dev.Items(w, "LB_NWDefinitions"))
    End Sub

    <Fact>
    Public Sub AutomaticSearchFindsTheEncryptionModeOfTheNetwork()
        Dim w As Wifi = OpenWifi()
        Dev.Click(w, "BT_New")
        Define(Dev.Shown(Of Edit_NWDef)(), "Pronto-Office", "dots12345")
        ' Right after OK, the mode search starts from WPA2PSK for this key of eight or more
        ' characters. Only after connecting, within 60000 ms, is the mode that worked (WPAPSK)
        ' stored, together with AutomaticEncryptionModeSearch "2".
        Assert.Equal("WPA2PSK", Stored("EncryptionMode"))
        Assert.Equal("connected to Pronto-Office", Dev.WaitText(w, "TB_Status", "connected to Pronto-Office", 60000))
        Assert.Equal("WPAPSK", Stored("EncryptionMode"))
        Assert.Equal("2", Stored("AutomaticEncryptionModeSearch"))
    End Sub

    <Fact>
    Public Sub FoundNetworkIsUsedWithItsSettings()
        Dim w As Wifi = OpenWifi()
        Dev.Click(w, "BT_New")
        Dim e As Edit_NWDef = Dev.Shown(Of Edit_NWDef)()
        Dev.Click(e, "BT_FindVisibleNW")
        Dim f As Find_NW = Dev.Shown(Of Find_NW)()
        ' Each entry reads the SSID, the signal in dB and a quality word. An open network ends in
        ' "open " with a trailing space, so the selected text must include that space.
        Assert.Equal({"Pronto-Home -55 dB (Excellent)", "Pronto-Office -66 dB (VeryGood)", "Pronto-Cafe -75 dB (Low) open "}, Dev.Items(f, "LB_VisibleNW"))
        Dev.SelectItem(f, "LB_VisibleNW", "Pronto-Cafe -75 dB (Low) open ")
        Dev.Click(f, "BT_UseThis")
        Assert.Equal("Pronto-Cafe", Dev.Text(e, "TB_SSID"))
        Dev.Click(e, "BT_OK")
        ' Taking the found open network stores mode OPEN without any key typed.
        Assert.Equal("OPEN", Stored("EncryptionMode"))
        Assert.Equal("connected to Pronto-Cafe", Dev.WaitText(w, "TB_Status", "connected to Pronto-Cafe"))
    End Sub

    <Fact>
    Public Sub DetailsShowTheConnection()
        Dim w As Wifi = OpenWifi()
        Dev.Click(w, "BT_New")
        Define(Dev.Shown(Of Edit_NWDef)(), "Pronto-Home", "braille2go")
        Dev.WaitText(w, "TB_Status", "connected to Pronto-Home")
        Dev.Click(w, "BT_Details")
        Dim d As Wifi_Details = Dev.Shown(Of Wifi_Details)()
        ' The details show the connection's address, gateway, server MAC, channel and the same
        ' signal text as the search list.
        Assert.Equal("127.0.0.1", Dev.Text(d, "TB_IP"))
        Assert.Equal({"127.0.0.1"}, Dev.Items(d, "LB_Gateway"))
        Assert.Equal("00-1A-2B-3C-4D-5E", Dev.Text(d, "TB_MacSrv"))
        Assert.Equal("6", Dev.Text(d, "TB_Channel"))
        Assert.Equal("-55 dB (Excellent)", Dev.Text(d, "TB_Signal"))
        Dev.Click(d, "BT_OK")
    End Sub

    <Fact>
    Public Sub KeysOfTheWrongLengthAreRefusedWithTheirMessage()
        Dim w As Wifi = OpenWifi(False)
        Dev.Click(w, "BT_New")
        Dim e As Edit_NWDef = Dev.Shown(Of Edit_NWDef)()
        ' The search is switched off, so the mode picked in LB_Encryption is checked against the
        ' key length. Seven characters are too short for WPA2, and six match none of the WEP
        ' lengths 5, 13, 10 or 26.
        Dev.Tick(e, "CB_AutomaticEncryptionModeSearch", False)
        For Each c As String() In {({"WPA2", "abcdefg", "WPA-key is invalid: use at least 8 characters"}),
                                   ({"WEP", "abcdef", "WEP-key is invalid: use 5 or 13 ASCII-characters or 10 or 26 HEX-characters!"})}
            Dev.SelectItem(e, "LB_Encryption", c(0))
            Dev.SetText(e, "TB_SSID", "Pronto-Home")
            Dev.SetText(e, "TB_Key", c(1))
            Ui.TakeOutput()
            Dev.ClickToBox(e, "BT_OK")
            Ui.Answer("OK")
            Assert.Contains("speech: " & c(2), Ui.TakeOutput())
        Next
        ' With the search back on, the six-character key is judged as a too-short WPA key rather
        ' than a WEP key, so a different message text is expected.
        Dev.Tick(e, "CB_AutomaticEncryptionModeSearch", True)
        Dev.SetText(e, "TB_Key", "abcdef")
        Dev.ClickToBox(e, "BT_OK")
        Ui.Answer("OK")
        Assert.Contains("key is invalid: use at least 8 characters for WPA", Ui.TakeOutput())
        ' Cancel after the refusals adds no definition.
        Dev.Click(e, "BT_cancel")
        Assert.Empty(Dev.Items(w, "LB_NWDefinitions"))
    End Sub

    <Fact>
    Public Sub KeyLengthDecidesTheModeTheSearchStartsWith()
        Dim w As Wifi = OpenWifi(False)
        ' Key length picks the first mode. No key gives OPEN, 5 characters give WEP, 8 give
        ' WPA2PSK, and 13 also give WPA2PSK even though 13 is a WEP length.
        For Each c As String() In {({"", "OPEN"}), ({"abcde", "WEP"}), ({"abcdefgh", "WPA2PSK"}), ({"abcdefghijklm", "WPA2PSK"})}
            Dev.Click(w, "BT_New")
            Dim e As Edit_NWDef = Dev.Shown(Of Edit_NWDef)()
            ' The search is on, so the key box is open, also after the form last showed a WEP network.
            Assert.True(Ui.Run(Function() Dev.Ctl(Of Control)(e, "TB_Key").Enabled), "key box before " & c(1))
            Define(e, "Pronto-Lab", c(0))
            Assert.Equal(c(1), Stored("EncryptionMode"))
            ' Shown for editing, the form is left at the network's mode.
            Dev.Click(w, "BT_Edit")
            Dev.Click(e, "BT_cancel")
            ' Each round deletes its definition, so the next Stored call reads the new ID_1 entry.
            Dev.Click(w, "BT_Delete")
        Next
    End Sub

    ''' <summary>A ping interval of 0 in Wifi_Settings.xml switches the ping off; the screen is built as the
    ''' start builds it, and the running one gets its shared state back. A web page address keeps its case.</summary>
    <Fact>
    Public Sub ZeroPingIntervalAndWebPageAddressAreTakenAsGiven()
        ' Only static fields that can be set are kept: constants and read-only fields are left
        ' out. Their values are saved in the same order for the restore below.
        Dim statics As FieldInfo() = GetType(Wifi).GetFields(BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public).Where(Function(f) Not f.IsLiteral AndAlso Not f.IsInitOnly).ToArray()
        Dim saved As Object() = statics.Select(Function(f) f.GetValue(Nothing)).ToArray()
        Pronto.FormReader.WriteUserData(Wifi.XML_USERDEFS, Wifi.XML_USERDEFS_SECTION_SETTINGS, "TimerPingInMilliSeconds", "0")
        Dim w As Wifi = Nothing
        Try
            w = Ui.Run(Function() New Wifi())
            ' TimerPing is a private property read by reflection. With an interval of 0, its timer
            ' must be disabled.
            Assert.False(Ui.Run(Function() CType(GetType(Wifi).GetProperty("TimerPing", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(w), Windows.Forms.Timer).Enabled))
            ' CheckWebPageString must return the address unchanged, including the mixed case in
            ' its host and query.
            Assert.Equal("http://Example.org/Page?Id=AbC", GetType(Wifi).GetMethod("CheckWebPageString", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(w, {"http://Example.org/Page?Id=AbC"}))
        Finally
            ' The setting is written back as 2000, and each static is restored by index from saved
            ' before the new form is disposed.
            Pronto.FormReader.WriteUserData(Wifi.XML_USERDEFS, Wifi.XML_USERDEFS_SECTION_SETTINGS, "TimerPingInMilliSeconds", "2000")
            For i As Integer = 0 To statics.Length - 1
                statics(i).SetValue(Nothing, saved(i))
            Next
            If w IsNot Nothing Then Ui.Run(Sub() w.Dispose())
        End Try
    End Sub

    <Fact>
    Public Sub StoredKeysDecryptToWhatWasEncrypted()
        ' Two keys, one with non-ASCII letters and punctuation, must each differ once encrypted
        ' and decrypt back exactly.
        For Each key As String In {"braille2go", "äöü ß 1234567890!"}
            Dim secret As String = clsWLANEncryption.AESEncrypt(key)
            Assert.NotEqual(key, secret)
            Assert.Equal(key, clsWLANEncryption.AESDecrypt(secret))
        Next
        ' Input that is not base64 decrypts to the empty string instead of throwing.
        Assert.Equal("", clsWLANEncryption.AESDecrypt("not base64"))
    End Sub

End Class
