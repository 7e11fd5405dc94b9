Imports System.Linq
Imports System.Reflection
Imports ProntoAppsDevices

''' <summary>The Wi-Fi configurator (shell: Interface> Wifi...) on the stand-in adapter BGW1.</summary>
Public Class WifiTests

    ''' <summary>Opens Wifi, active, with the short timings a user can set in Wifi_Settings.xml.</summary>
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
        Return w
    End Function

    Private Shared Sub Power(ByVal w As Wifi, ByVal onOff As Boolean)
        If Ui.Run(Function() Ctl(Of CheckBox)(w, "CB_Power").Checked) = onOff Then Return
        Ui.Post(Sub() Ctl(Of CheckBox)(w, "CB_Power").Checked = onOff)
        Assert.True(Ui.WaitFor(Function() (Ctl(Of Control)(w, "TB_Status").Text = "power is off") <> onOff AndAlso Not Application.OpenForms.OfType(Of Pronto.StandardDialogs.StatusBox)().Any(), 30000))
    End Sub

    <Fact>
    Public Sub PowerSwitchesTheAdapter()
        Dim w As Wifi = OpenWifi()
        Power(w, True)
        Assert.NotEqual("power is off", Text(w, "TB_Status"))
        Power(w, False)
        Assert.Equal("power is off", Text(w, "TB_Status"))
    End Sub

End Class
