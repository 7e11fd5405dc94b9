' Code-behind for the Wifi form that keeps the adapter view current, guards the device's power,
' and converts network profiles between an object form and a string form. OnTimer1 refreshes
' adapter, status and preferred list on every tick while the form is active, and less often while
' it is in the background. On every pass it also resets the auto power off counter as long as the
' chip is powered and initialised. TimerPollUnusedWLAN_Tick adds up idle time while the adapter
' runs without a connection, and hands the power-off question to MB_UnusedWLAN through a callback
' message box. On suspend the adapter's preferred networks are removed and all three timers are
' stopped. clsNetworkDefinition holds a profile, clsXML_NWdef maps it to and from strings, and
' CheckNWDefinitionsValues falls back to USER_Mode when the fields do not match the chosen preset
' mode.
Imports System.Threading

Imports ProntoLib
Imports Pronto
Imports Pronto.Audio
Imports Pronto.StandardDialogs

Imports OpenNETCF.Net
Imports OpenNETCF.Net.NetworkInformation
Imports Microsoft.WindowsCE.Forms
Imports System.runtime.InteropServices

Partial Public Class Wifi
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs on each Timer1 tick. While the form is active, or an automatic encryption mode search
    ''' is running, it refreshes adapter, status and preferred list every tick. Otherwise it
    ''' refreshes only adapter and status, and only when the skip counter passes
    ''' TimerTicksStatusUpdateDialogNotActive.
    ''' </summary>
    Private Sub OnTimer1()
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: OnTimer1")
        End If

        ' The timer is stopped for the duration of the work so a slow refresh cannot overlap the
        ' next tick. It is started again after the Try block, so an exception still leaves the
        ' timer running.
        Timer1.Enabled = False

        'Update dialog information, signal strength
        Try

            If IsActive = True Then
                UpdateAdapter()
                UpdateStatus()
                UpdatePreferredList(False)

            Else
                ' The encryption mode search needs fresh status on every tick even in the
                ' background. The counter is zeroed so the slow cadence starts over once the
                ' search ends.
                If m_boAutomaticEncryptionModeSearchActive Then
                    m_intStatusUpdateDialogNotActiveTimerTicksCounter = 0
                    UpdateAdapter()
                    UpdateStatus()
                    UpdatePreferredList(False)
                Else
                    m_intStatusUpdateDialogNotActiveTimerTicksCounter = m_intStatusUpdateDialogNotActiveTimerTicksCounter + 1
                    ' Example: with the setting at 3, the counter reaches 4 on the fourth
                    ' background tick, so adapter and status refresh on every fourth tick. With 0
                    ' they refresh on every tick. CheckReadSettings keeps the setting between 0
                    ' and 60.
                    If m_intStatusUpdateDialogNotActiveTimerTicksCounter > objclsWifiSettings.TimerTicksStatusUpdateDialogNotActive Then
                        m_intStatusUpdateDialogNotActiveTimerTicksCounter = 0
                        ' Without an adapter object UpdateAdapter and UpdateStatus are skipped,
                        ' but the counter is still reset.
                        If adapter_WirelessZeroConfigNetworkInterface IsNot Nothing Then
                            UpdateAdapter()
                            UpdateStatus()
                        End If
                    End If
                End If

                'Update signal strength
                If frmDetails.TB_Signal.Focused AndAlso adapter_WirelessZeroConfigNetworkInterface IsNot Nothing Then
                    Dim NewText As String = _
                        adapter_WirelessZeroConfigNetworkInterface.SignalStrength.Decibels.ToString & _
                        Wifi.strings.txt_SignalStrength_Decibels & "(" & _
                        GetShowString_SignalStrength(adapter_WirelessZeroConfigNetworkInterface.SignalStrength.Strength) & ")"


                    If frmDetails.TB_Signal.Text <> NewText Then
                        frmDetails.TB_Signal.Text = NewText
                        frmDetails.FormReader.ShowActiveControl()
                        FormReader.SpeechOut(NewText)
                    End If
                End If
            End If

            ' Every status except no chip power and not initialised counts as a running adapter.
            ' For those, the auto power off counter is reset on each tick so the device stays
            ' awake.
            If Not m_enWLANConnectionStatus = ENUM_WLANCONNECTIONSTATUS_TYP.NO_WLANCHIP_POWER AndAlso _
              Not m_enWLANConnectionStatus = ENUM_WLANCONNECTIONSTATUS_TYP.NO_INIT Then
                'All case, if the WLANAdapter is running then deativate Auto power off
                UnableAutoPowerOff()
            End If
            ' The interval is set again on each successful pass from the setting, which
            ' CheckReadSettings keeps between 500 and 60000 ms.
            Timer1.Interval = objclsWifiSettings.TimerStatusUpdateOnDialogActivatedInMilliSeconds

        Catch ex As Exception
        End Try
        Timer1.Enabled = True
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: OnTimer1")
        End If
    End Sub

    'Test if Card is initialized but no radio button is active
    Private Sub TimerPollUnusedWLAN_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerPollUnusedWLAN.Tick
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: TimerPollUnusedWLAN_Tick")
        End If

        ' Idle time is summed in milliseconds by adding the timer's own interval on each tick. Any
        ' connected or unpowered status resets the sum, so only an unbroken run of unconnected
        ' ticks can trigger the warning.
        Try


            If IsRunningButNoConnected(m_enWLANConnectionStatus) Then
                ' A value of 0 turns the warning off. The counter is held at zero, and
                ' TimerPollUnusedWLANEnabled keeps this timer disabled in that case.
                If objclsWifiSettings.WarningUnusedInternWLANAdapter = 0 Then
                    'Power off without warning is active
                    m_CounterTimeUnusedWLAN = 0
                Else
                    m_CounterTimeUnusedWLAN += TimerPollUnusedWLAN.Interval
                    ' Example: with a 60000 ms interval and the minimum threshold of 600000 ms,
                    ' the sum is 660000 after 11 unconnected ticks and the message appears.
                    If m_CounterTimeUnusedWLAN > objclsWifiSettings.WarningTimeUnusedInternWLANAdapterInMilliSeconds Then
                        Dim strMsg As String = Wifi.strings.Msg_PowerOffUnusedWLAN
                        ' The counter is cleared before the box is shown. MB_UnusedWLAN clears it
                        ' again on any answer, so a No answer restarts the full waiting period
                        ' before the next warning.
                        m_CounterTimeUnusedWLAN = 0
                        ' The answer comes back asynchronously through MB_UnusedWLAN. The second
                        ' button is preselected as the default.
                        MsgBox.Show(strMsg, MsgBox.enButtons.Yes_No, MsgBox.enDefaultBt.Button2, AddressOf MB_UnusedWLAN)
                    End If
                End If
            Else
                m_CounterTimeUnusedWLAN = 0
            End If


        Catch ex As Exception
        End Try
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: TimerPollUnusedWLAN_Tick")
        End If
    End Sub
    ''' <summary>
    ''' Callback for the unused-WLAN message. Only a Yes answer acts: it clears the switch flag,
    ''' unticks CB_Power and turns the chip off through ProntoLib.WLAN.Power. Every answer resets
    ''' the idle counter.
    ''' </summary>
    Private Sub MB_UnusedWLAN(ByVal result As System.Windows.Forms.DialogResult)
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: MB_UnusedWLAN")
        End If

        Try
            m_CounterTimeUnusedWLAN = 0
            Select Case result
                Case Windows.Forms.DialogResult.Yes
                    ' The flag is cleared before CB_Power.Checked changes, so any code reacting to
                    ' that checkbox already sees it as False.
                    m_boUnusedWLANProcessSwitchWLANChip = False
                    CB_Power.Checked = False
                    If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                        obj.objclsLog.WriteLog("Before ProntoLib.WLAN.Power = False")
                    End If
                    ProntoLib.WLAN.Power = False
                    If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                        obj.objclsLog.WriteLog("Behind ProntoLib.WLAN.Power = False")
                    End If
            End Select
        Catch ex As Exception
        End Try
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: MB_UnusedWLAN")
        End If
    End Sub
    ''' <summary>
    ''' Enables or disables the idle poll. When the warning setting is 0 the timer is always
    ''' switched off, whatever boEnabled says. Otherwise the counter is zeroed so each enable starts
    ''' a fresh waiting period.
    ''' </summary>
    Private Sub TimerPollUnusedWLANEnabled(ByVal boEnabled As Boolean)
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: TimerPollUnusedWLANEnabled")
        End If

        Try
            If objclsWifiSettings.WarningUnusedInternWLANAdapter = 0 Then
                'Power off without warning is active
                TimerPollUnusedWLAN.Enabled = False
            Else
                m_CounterTimeUnusedWLAN = 0
                TimerPollUnusedWLAN.Enabled = boEnabled
            End If
        Catch ex As Exception
        End Try
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: TimerPollUnusedWLANEnabled")
        End If
    End Sub
    ''' <summary>
    ''' Lists the statuses in which the adapter counts as running but not connected, which are the
    ''' only ones that build up idle time in TimerPollUnusedWLAN_Tick. Every other status returns
    ''' False.
    ''' </summary>
    Private Function IsRunningButNoConnected(ByVal enWLANConnectionStatusPara As ENUM_WLANCONNECTIONSTATUS_TYP) As Boolean
        Select Case enWLANConnectionStatusPara
            Case ENUM_WLANCONNECTIONSTATUS_TYP.NO_ADAPTER
                Return True
            Case ENUM_WLANCONNECTIONSTATUS_TYP.NO_ASSOCIATED_ACCESSPOINT
                Return True
            Case ENUM_WLANCONNECTIONSTATUS_TYP.NO_GATEWAY
                Return True
            Case ENUM_WLANCONNECTIONSTATUS_TYP.NO_IP
                Return True
            Case ENUM_WLANCONNECTIONSTATUS_TYP.NO_NETWORK_DEFINED
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' A click on this application's menu entry brings the form up through ShowMe.
    ''' </summary>
    Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles AppManager.On_MenuItemClick
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: AppManager_On_MenuItemClick")
        End If

        ShowMe()

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: AppManager_On_MenuItemClick")
        End If
    End Sub


    ''' <summary>
    ''' Before the device suspends, every preferred network is removed from the adapter and the
    ''' adapter is refreshed. The status is then forced to NO_ADAPTER, and the idle poll, Timer1 and
    ''' the ping timer are all stopped.
    ''' </summary>
    Private Sub AppManager_On_Suspending() Handles AppManager.On_Suspending
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: AppManager_On_Suspending")
        End If

        Try

            'Remove temporary network profils
            If adapter_WirelessZeroConfigNetworkInterface IsNot Nothing Then
                Dim boEntryRemoved As Boolean = False
                For Each ap As AccessPoint In adapter_WirelessZeroConfigNetworkInterface.PreferredAccessPoints
                    ' Each removal has its own Try, so one failing entry does not stop the rest
                    ' from being removed.
                    Try

                        boEntryRemoved = True
                        adapter_WirelessZeroConfigNetworkInterface.RemovePreferredNetwork(ap.Name)

                        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then
                            objclsLog.WriteLog("AppManager_On_Suspending: RemovePreferredNetwork  AP Name = " & ap.Name)
                        End If
                    Catch ex As Exception

                    End Try
                Next
                ' Refresh is called so the adapter object picks up the emptied preferred list.
                adapter_WirelessZeroConfigNetworkInterface.Refresh()
            Else
                If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then
                    objclsLog.WriteLog("AppManager_On_Suspending: No adapter_WirelessZeroConfigNetworkInterface")
                End If
            End If

            ' The status is set before the timers stop, so code reading it after resume starts
            ' from NO_ADAPTER.
            m_enWLANConnectionStatus = ENUM_WLANCONNECTIONSTATUS_TYP.NO_ADAPTER

            TimerPollUnusedWLANEnabled(False)
            Timer1.Enabled = False
            TimerPingEnable(False)
        Catch ex As Exception
        End Try
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: AppManager_On_Suspending")
        End If
    End Sub
    ''' <summary>
    ''' Resets the device's auto power off countdown through AppManager. OnTimer1 calls it on each
    ''' tick while the adapter is running, which keeps the device awake. Errors are ignored.
    ''' </summary>
    Private Sub UnableAutoPowerOff()
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: UnableAutoPowerOff")
        End If

        Try
            AppManager.AutoPowerOff_ResetCounter()
        Catch ex As Exception

        End Try
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: UnableAutoPowerOff")
        End If
    End Sub
    ''' <summary>
    ''' Forces loaded settings into working ranges in place. Tick counts are held to 1..60 and
    ''' 0..60, the dialog refresh to 500..60000 ms, and the post-removal sleep to 300..20000 ms. The
    ''' warning time has only a floor of 600000 ms.
    ''' </summary>
    Private Sub CheckReadSettings(ByRef objclsWifiSettingsPara As Wifi.clsWifiSettings)

        Try

            If objclsWifiSettingsPara.TimerTicksAutomaticEncryptionModeSearchEachModeDetect < 1 Then
                objclsWifiSettingsPara.TimerTicksAutomaticEncryptionModeSearchEachModeDetect = 1
            End If
            If objclsWifiSettingsPara.TimerTicksAutomaticEncryptionModeSearchEachModeDetect > 60 Then
                objclsWifiSettingsPara.TimerTicksAutomaticEncryptionModeSearchEachModeDetect = 60
            End If

            If objclsWifiSettingsPara.TimerTicksStatusUpdateDialogNotActive < 0 Then
                objclsWifiSettingsPara.TimerTicksStatusUpdateDialogNotActive = 0
            End If
            If objclsWifiSettingsPara.TimerTicksStatusUpdateDialogNotActive > 60 Then
                objclsWifiSettingsPara.TimerTicksStatusUpdateDialogNotActive = 60
            End If

            ' A ping interval of 0 or less is left as it is; only positive values below 40 are
            ' raised to 40. For example, 10 becomes 40 and 0 stays 0.
            If objclsWifiSettingsPara.TimerPingInMilliSeconds > 0 Then
                If objclsWifiSettingsPara.TimerPingInMilliSeconds < 40 Then
                    objclsWifiSettingsPara.TimerPingInMilliSeconds = 40
                End If
            End If
            If objclsWifiSettingsPara.TimerStatusUpdateOnDialogActivatedInMilliSeconds < 500 Then
                objclsWifiSettingsPara.TimerStatusUpdateOnDialogActivatedInMilliSeconds = 500
            End If
            If objclsWifiSettingsPara.TimerStatusUpdateOnDialogActivatedInMilliSeconds > 60000 Then
                objclsWifiSettingsPara.TimerStatusUpdateOnDialogActivatedInMilliSeconds = 60000
            End If

            ' There is no upper limit here, so any value of 600000 or more is kept unchanged.
            If objclsWifiSettingsPara.WarningTimeUnusedInternWLANAdapterInMilliSeconds < 600000 Then
                objclsWifiSettingsPara.WarningTimeUnusedInternWLANAdapterInMilliSeconds = 600000
            End If
            If objclsWifiSettingsPara.SleepingOnWLANStartAfterRemovePreferredNetworksInMilliSeconds < 300 Then
                objclsWifiSettingsPara.SleepingOnWLANStartAfterRemovePreferredNetworksInMilliSeconds = 300
            End If
            If objclsWifiSettingsPara.SleepingOnWLANStartAfterRemovePreferredNetworksInMilliSeconds > 20000 Then
                objclsWifiSettingsPara.SleepingOnWLANStartAfterRemovePreferredNetworksInMilliSeconds = 20000
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub BT_Test_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Test.Click

    End Sub

    ''' <summary>
    ''' When the test form reports it is done, this form returns to the front.
    ''' </summary>
    Private Sub OnEvent_frmTest_Done() Handles frmTest.Event_Done
        Me.BringToFront()
    End Sub
    ''' <summary>
    ''' Makes sure a web address starts with "http". A value already starting with "http" in any
    ''' letter case, including "https", is returned unchanged, and an empty string comes back as it
    ''' is. A Nothing input throws on Length, is caught, and comes back as Nothing.
    ''' </summary>
    Private Function CheckWebPageString(ByVal strWebPage As String) As String
        Try
            If strWebPage.Length = 0 Then

                Return strWebPage
            End If
            Dim sTemp As String = strWebPage
            If Not sTemp.ToLower.StartsWith("http") Then
                If Not strWebPage.StartsWith(":") Then
                    If Not strWebPage.StartsWith("//") Then
                        sTemp = "http://" + strWebPage
                    Else
                        sTemp = "http:" + strWebPage
                    End If
                Else
                    sTemp = "http" + strWebPage
                End If
            End If
            Return sTemp
        Catch ex As Exception

        End Try
        Return strWebPage
    End Function
#Region "Pronto.Controls.Keys"
    ''' <summary>
    ''' Device key hook for the form reader. It only logs the D3 key and always leaves Consumed
    ''' False, so every key still reaches its normal handling.
    ''' </summary>
    Private Sub FormReader_ON_DeviceKey(ByVal ctrl As Pronto.FormReader.clsControl, ByVal KeyPara As Pronto.Keyboard.clsDeviceKeys, ByRef Consumed As Boolean) Handles FormReader.ON_DeviceKey
        Select Case KeyPara.DeviceKeyString()
            Case "D3"
                If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                    obj.objclsLog.WriteLog("***FormReader_ON_DeviceKey D3 pressed")
                End If

        End Select
        Consumed = False
    End Sub


    ''' <summary>
    ''' Global key hook that only writes diagnostics at the ALL log level for W3 and W4: the
    ''' foreground window, then the last log error if it is not empty. Consumed stays False, so the
    ''' key is passed on.
    ''' </summary>
    Private Sub APPManager_On_GlobalKeys(ByVal ie As Pronto.Keyboard.clsDeviceKeys, ByRef consumed As Boolean) Handles AppManager.On_GlobalKeys
        Try
            Dim strKey As String = ie.DeviceKeyString.ToString()
            Select Case strKey
                Case "W3"
                    If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                        obj.objclsLog.WriteLog("***APPManager_On_GlobalKeys W3 pressed, ForegroundWindow" & Wifi_Test.CheckForegroundWindow)
                        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                            Dim sTemp As String = objclsLog.LogGetLastError
                            If sTemp.Length > 0 Then
                                objclsLog.WriteLog(sTemp)
                            End If
                        End If

                    End If

                Case "W4"
                    If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                        obj.objclsLog.WriteLog("***APPManager_On_GlobalKeys W2 pressed, ForegroundWindow" & Wifi_Test.CheckForegroundWindow)
                        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                            Dim sTemp As String = objclsLog.LogGetLastError
                            If sTemp.Length > 0 Then
                                objclsLog.WriteLog(sTemp)
                            End If
                        End If

                    End If
            End Select


            consumed = False
        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "internal class clsNetworkDefinition"
    ''' <summary>
    ''' In-memory form of one wireless profile. clsXML_NWdef converts it to and from strings, and
    ''' IsEqual compares two instances.
    ''' </summary>
    Friend Class clsNetworkDefinition
        Public SSID As String = ""
        Public Key As String = ""
        Public IsHexKey As Boolean = False
        ''' <summary>
        ''' Nothing on an enum field gives its zero value. With the authentication name mapping in
        ''' this file, zero is written as "Open".
        ''' </summary>
        Public Encr As OpenNETCF.Net.NetworkInformation.WEPStatus = Nothing
        Public Authentication As OpenNETCF.Net.NetworkInformation.AuthenticationMode = Nothing
        Public activeProfile As Boolean = True
        Public EAAPParameters As OpenNETCF.Net.NetworkInformation.EAPParameters = Nothing
        Public boInfrastructureMode As Boolean = True
        Public EncryptionMode As ENUM_WLANENCRYPTIONMODE_TYP = Wifi.ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode
        ''' <summary>
        ''' Holds an ENUM_DETECTMODE_TYP value as an Integer, and is copied and compared as a plain
        ''' number.
        ''' </summary>
        Public AutomaticEncryptionModeSearch As Integer = ENUM_DETECTMODE_TYP.DO_IT

        ''' <summary>
        ''' The constructor always creates an EAPParameters instance with 802.1X off and no auth
        ''' data. That lets clone and To_clsNWDefinition write into EAAPParameters without a null
        ''' check.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            EAAPParameters = New OpenNETCF.Net.NetworkInformation.EAPParameters
            EAAPParameters.Enable8021x = False
            EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP
            EAAPParameters.EapFlags = &HC0000000

            EAAPParameters.AuthData = New System.IntPtr(0)
            EAAPParameters.AuthDataLen = 0
        End Sub
        ''' <summary>
        ''' Builds a new definition field by field. EAP values are copied into the copy's own
        ''' EAPParameters, so the two objects do not share that instance. AuthData is an IntPtr, so
        ''' both copies hold the same pointer value.
        ''' </summary>
        Function clone() As clsNetworkDefinition
            Dim objclsNetworkDefinition As New clsNetworkDefinition()
            objclsNetworkDefinition.SSID = Me.SSID
            objclsNetworkDefinition.Key = Me.Key
            objclsNetworkDefinition.IsHexKey = Me.IsHexKey
            objclsNetworkDefinition.Encr = Me.Encr
            objclsNetworkDefinition.Authentication = Me.Authentication
            objclsNetworkDefinition.activeProfile = Me.activeProfile
            ' EapFlags is copied here from the source, replacing the value the new object's
            ' constructor set.
            With objclsNetworkDefinition.EAAPParameters
                .AuthData = Me.EAAPParameters.AuthData
                .AuthDataLen = Me.EAAPParameters.AuthDataLen
                .EapFlags = Me.EAAPParameters.EapFlags
                .EapType = Me.EAAPParameters.EapType
                .Enable8021x = Me.EAAPParameters.Enable8021x
            End With
            objclsNetworkDefinition.boInfrastructureMode = Me.boInfrastructureMode
            objclsNetworkDefinition.EncryptionMode = Me.EncryptionMode
            objclsNetworkDefinition.AutomaticEncryptionModeSearch = Me.AutomaticEncryptionModeSearch

            Return objclsNetworkDefinition
        End Function

        ''' <summary>
        ''' The text shown for the profile in lists. An inactive profile shows the localized
        ''' inactive template, with its "_NW_" placeholder replaced by the SSID.
        ''' </summary>
        Public Overrides Function ToString() As String
            If activeProfile = True Then
                Return Me.SSID
            Else
                'display "inactive" hint in brackets
                Return Wifi.strings._NW_IsInactive.Replace("_NW_", Me.SSID)
            End If
        End Function

        'return true, if the given networkdefinition is equal
        Public Function IsEqual(ByVal nw As clsNetworkDefinition) As Boolean
            ' nw must not be Nothing. VB string comparison treats Nothing and "" as equal, so an
            ' unset SSID or Key matches an empty one.
            If Me.SSID <> nw.SSID Then
                Return False
            End If
            If Me.Key <> nw.Key Then
                Return False
            End If
            If Me.IsHexKey <> nw.IsHexKey Then
                Return False
            End If
            If Me.Encr <> nw.Encr Then
                Return False
            End If
            If Me.Authentication <> nw.Authentication Then
                Return False
            End If
            If Me.activeProfile <> nw.activeProfile Then
                Return False
            End If
            ' One side having EAP parameters and the other not counts as different. When both have
            ' them, AuthData and AuthDataLen are not compared, only type, 802.1X and flags.
            If Me.EAAPParameters Is Nothing And Not nw.EAAPParameters Is Nothing Then
                Return False
            End If
            If Not Me.EAAPParameters Is Nothing And nw.EAAPParameters Is Nothing Then
                Return False
            End If

            If Not Me.EAAPParameters Is Nothing And Not nw.EAAPParameters Is Nothing Then
                If Me.EAAPParameters.EapType <> nw.EAAPParameters.EapType Then
                    Return False
                End If
                If Me.EAAPParameters.Enable8021x <> nw.EAAPParameters.Enable8021x Then
                    Return False
                End If
                If Me.EAAPParameters.EapFlags <> nw.EAAPParameters.EapFlags Then
                    Return False
                End If

            End If

            If Me.boInfrastructureMode <> nw.boInfrastructureMode Then
                Return False
            End If
            If Me.EncryptionMode <> nw.EncryptionMode Then
                Return False
            End If
            If Me.AutomaticEncryptionModeSearch <> nw.AutomaticEncryptionModeSearch Then
                Return False
            End If

            'at this point, both definitions are the same
            Return True
        End Function
    End Class

#End Region

#Region "internal class clsXML_NWdef"
    Partial Private Class clsXML_NWdef
        ''' <summary>
        ''' Text form of a network definition. Enum fields are held as names or strings, so a
        ''' profile can be written out and read back through To_clsNWDefinition.
        ''' </summary>
        Public SSID As String = ""
        Public WepKey As String = ""
        Public IsHexKey As Boolean = False
        Public WEPStatus As String = ""
        Public Authenticationmode As String = ""
        Public EAPType As String = ""
        Public Bit_8021x As Boolean = True
        Public activeProfile As Boolean = True
        Public boInfastructureMode As Boolean = True
        Public EncryptionMode As String = ""
        Public AutomaticEncryptionModeSearch As Integer = ENUM_DETECTMODE_TYP.DO_IT

#Region "Sub New"
        Public Sub New()
        End Sub
        ''' <summary>
        ''' Converts each enum field to its string through the GetString_Write helpers. A definition
        ''' without EAP parameters is written as EAP type 25 with 802.1X off, which are the values
        ''' CheckNWDefinitionsValues expects for the WEP preset.
        ''' </summary>
        Public Sub New(ByVal nw As clsNetworkDefinition)
            SSID = nw.SSID
            WepKey = nw.Key
            IsHexKey = nw.IsHexKey
            WEPStatus = GetString_WriteWepStatus(nw.Encr)
            Authenticationmode = GetString_WriteAuthenticationMode(nw.Authentication)
            activeProfile = nw.activeProfile
            boInfastructureMode = nw.boInfrastructureMode
            EncryptionMode = GetString_WriteWLANEncryptionMode(nw.EncryptionMode)
            AutomaticEncryptionModeSearch = nw.AutomaticEncryptionModeSearch

            If nw.EAAPParameters Is Nothing Then
                EAPType = GetString_WriteEAPType(25)
                Bit_8021x = False
            Else
                EAPType = GetString_WriteEAPType(nw.EAAPParameters.EapType)
                Bit_8021x = nw.EAAPParameters.Enable8021x

            End If


        End Sub
#End Region
        ''' <summary>
        ''' Rebuilds a definition from the strings. AuthData, AuthDataLen and EapFlags are not
        ''' stored, so they keep the constructor defaults. CheckNWDefinitionsValues then checks that
        ''' the stored preset mode still matches the fields.
        ''' </summary>
        Public Function To_clsNWDefinition() As clsNetworkDefinition
            Dim objtemp As New clsNetworkDefinition()
            objtemp.SSID = Me.SSID
            objtemp.Key = Me.WepKey
            objtemp.IsHexKey = Me.IsHexKey
            objtemp.Encr = GetString_ReadWepStatus(Me.WEPStatus)
            ' An unknown authentication name reads back as 0, which the writer maps to "Open".
            objtemp.Authentication = CType(GetString_ReadAuthenticationMode(Me.Authenticationmode), OpenNETCF.Net.NetworkInformation.AuthenticationMode)
            objtemp.activeProfile = Me.activeProfile
            objtemp.boInfrastructureMode = Me.boInfastructureMode
            objtemp.EncryptionMode = Me.GetString_ReadWLANEncryptionMode(Me.EncryptionMode)
            objtemp.AutomaticEncryptionModeSearch = Me.AutomaticEncryptionModeSearch
            objtemp.EAAPParameters.EapType = Me.GetString_ReadEAPType(Me.EAPType)
            objtemp.EAAPParameters.Enable8021x = Me.Bit_8021x

            CheckNWDefinitionsValues(objtemp)
            Return objtemp
        End Function

        ''' <summary>
        ''' Keeps a preset encryption mode only if the profile's fields match that preset exactly;
        ''' otherwise the mode becomes USER_Mode. By this file's name mapping, authentication 0, 4
        ''' and 7 are "Open", "WPAPSK" and "WPA2PSK". Example: a WPA2PSK_Mode profile whose
        ''' Authentication is 4 becomes USER_Mode. Modes not listed here are left unchanged.
        ''' </summary>
        Public Sub CheckNWDefinitionsValues(ByRef nw As clsNetworkDefinition)
            Try
                Select Case nw.EncryptionMode
                    ' The open preset checks authentication, Encr and infrastructure mode, but not
                    ' the EAP settings.
                    Case Wifi.ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode
                        If nw.Authentication = 0 AndAlso _
                            nw.Encr = 1 AndAlso _
                            nw.boInfrastructureMode = True Then
                            Return
                        Else
                            nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode
                        End If

                    ' The WEP preset needs EAP type 25 with 802.1X off, which matches what the XML
                    ' constructor writes for a profile without EAP parameters.
                    Case Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode
                        If nw.Authentication = 0 AndAlso _
                            nw.Encr = 0 AndAlso _
                            (nw.EAAPParameters.EapType = 25 And nw.EAAPParameters.Enable8021x = False) AndAlso _
                            nw.boInfrastructureMode = True Then
                            Return
                        Else
                            nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode
                        End If
                    Case Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode
                        If nw.Authentication = 4 AndAlso _
                           nw.Encr = 4 AndAlso _
                           (nw.EAAPParameters.EapType = 25 And nw.EAAPParameters.Enable8021x = True) AndAlso _
                           nw.boInfrastructureMode = True Then
                            Return
                        Else
                            nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode
                        End If
                    Case Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
                        If nw.Authentication = 7 AndAlso _
                           nw.Encr = 6 AndAlso _
                           (nw.EAAPParameters.EapType = 25 And nw.EAAPParameters.Enable8021x = True) AndAlso _
                           nw.boInfrastructureMode = True Then
                            Return
                        Else
                            nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode
                        End If

                    ' The combined WPA and WPA2 preset accepts the same field values as the WPAPSK
                    ' preset; anything else becomes USER_Mode.
                    Case Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_And_WPA2PSK_Mode
                        If nw.Authentication = 4 AndAlso _
                           nw.Encr = 4 AndAlso _
                           (nw.EAAPParameters.EapType = 25 And nw.EAAPParameters.Enable8021x = True) AndAlso _
                           nw.boInfrastructureMode = True Then
                        Else
                            nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode
                        End If
                End Select
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Maps authentication values 0 to 7 to the names that GetString_ReadAuthenticationMode
        ''' reads back. Any other number is written as "Open", so it reads back as 0 instead of its
        ''' original value.
        ''' </summary>
        Public Function GetString_WriteAuthenticationMode(ByVal AuthenticationModePara As Integer) As String
            Try

                Select Case AuthenticationModePara
                    Case 0
                        Return "Open"
                    Case 1
                        Return "Shared"
                    Case 2
                        Return "AutoSwitch"
                    Case 3
                        Return "WPA"
                    Case 4
                        Return "WPAPSK"
                    Case 5
                        Return "WPAAdHoc"
                    Case 6
                        Return "WPA2"
                    Case 7
                        Return "WPA2PSK"
                    Case Else
                        Return "Open"
                End Select
            Catch ex As Exception
                Return "Open"
            End Try
        End Function
        ''' <summary>
        ''' The reverse of the name mapping above. Any string not in the list, including an empty
        ''' string or Nothing, gives 0.
        ''' </summary>
        Public Function GetString_ReadAuthenticationMode(ByVal AuthenticationModePara As String) As Integer
            Try
                Select Case AuthenticationModePara
                    Case "Open"
                        Return 0
                    Case "Shared"
                        Return 1
                    Case "AutoSwitch"
                        Return 2
                    Case "WPA"
                        Return 3
                    Case "WPAPSK"
                        Return 4
                    Case "WPAAdHoc"
                        Return 5
                    Case "WPA2"
                        Return 6
                    Case "WPA2PSK"
                        Return 7
                    Case Else
                        Return 0
                End Select
            Catch ex As Exception
                Return 0
            End Try
        End Function

    End Class
#End Region


End Class
