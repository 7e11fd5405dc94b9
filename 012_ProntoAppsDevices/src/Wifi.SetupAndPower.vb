' Keeps the saved list of network definitions, builds the Wifi form and its settings, and switches
' the internal WLAN chip on or off. Saved networks are written as numbered XML sections with
' AES-encrypted keys and read back the same way. The constructor runs MyNew, which loads settings
' and saved networks, creates the child dialogs, timers and ping objects, and picks a log level.
' ShowMe refreshes adapter and status each time the form is shown. A change of the power checkbox
' goes through SwitchWLANChip to a status box that runs MyStartWLANChip or MyStopWLANChip. The
' shared methods reach the form only through obj, so MyNew must have run first.
Option Explicit On

Imports ProntoLib
Imports System.Runtime.InteropServices
Imports OpenNETCF.Net
Imports OpenNETCF.Net.NetworkInformation
Imports System.Threading
Imports System.Net.Sockets
Imports System.Text

Partial Public Class Wifi
    Inherits System.Windows.Forms.Form
    '****************************************************************************
    ' Variables for the Test Network
    '****************************************************************************
    Private m_intTestTick As Integer = 0
    Private m_TestStatus As Integer = 0
    Private m_intTestTickCounter As Integer = 0
    'Test Answer Var
    Private m_lBytesReceived As Long = 0
    Private m_lBytesSend As Long = 0
    Private m_lBytesReceivedStart As Long = 0
    Private m_lBytesSendStart As Long = 0
    Private m_lTestPosition As Long = 0
    ''' <summary>
    ''' WithEvents lets this form handle events from the FormReader and AppManager objects that
    ''' MyNew creates.
    ''' </summary>
    Private WithEvents FormReader As Pronto.FormReader
    Private WithEvents AppManager As Pronto.AppManager
    '   Other DIALOG
    Public WithEvents frmParam As Edit_NWDef
    Public WithEvents frmTest As Wifi_Test

    ' INIT FLAG
    Private FlagInitPower As Boolean = True
    Private FlagInitNWList As Boolean = False
    Public m_FlagClearPreferred As Boolean = True
    Private FlagConnectNew As Boolean = False
    ''' <summary>
    ''' Public, so code outside this form can read and set the current and previous connection
    ''' status; both start as NO_INIT.
    ''' </summary>
    Public m_enWLANConnectionStatus As ENUM_WLANCONNECTIONSTATUS_TYP = ENUM_WLANCONNECTIONSTATUS_TYP.NO_INIT
    Public m_enWLANConnectionPreviousStatus As ENUM_WLANCONNECTIONSTATUS_TYP = ENUM_WLANCONNECTIONSTATUS_TYP.NO_INIT
    'AutomaticEncryptionModeSearch
    Private m_boAutomaticEncryptionModeSearchActive As Boolean = False
    Private m_strAutomaticEncryptionModeSearchSSID As String = ""
    Private m_intAutomaticEncryptionModeSearchCounter As Integer = 0
    Private m_intAutomaticEncryptionModeSearchCounterNoAccessPointFound As Integer = 0
    ''' <summary>
    ''' Current and detected encryption mode both start at WPA2PSK until an automatic mode search
    ''' changes them.
    ''' </summary>
    Private m_enAutomaticEncryptionModeCurrentType As ENUM_WLANENCRYPTIONMODE_TYP = ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
    Private m_enAutomaticEncryptionModeDetectedType As ENUM_WLANENCRYPTIONMODE_TYP = ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
    Private m_boSpeak_AutomaticEncryptionModeSearch_ModeNotFound As Boolean = False

    'Callback SwitchWLANChip
    Private m_strLastChengedProfileSSID As String = ""
    '
    Private m_intStatusUpdateDialogNotActiveTimerTicksCounter As Integer = 0
    Private m_CounterTimeUnusedWLAN As Integer = 0
    ''' <summary>
    ''' Assigned to TimerPollUnusedWLAN.Interval in MyNew; 6000 * 100 = 600000, which is ten minutes
    ''' if the timer counts in milliseconds.
    ''' </summary>
    Private m_IntervalTimeUnusedWLAN As Integer = 6000 * 100
    ''' <summary>
    ''' While this is True, a power checkbox change switches the chip. When it is False,
    ''' CB_Power_CheckStateChanged sets it back to True and ignores that one change. Setting it
    ''' False therefore suppresses exactly the next power toggle.
    ''' </summary>
    Private m_boUnusedWLANProcessSwitchWLANChip As Boolean = True
    '
    Private m_CounterTimePossibleErrorInternWLANAdapterWrongKey As Integer = 0
    Private m_strLastFoundSSID As String = ""

    ''' <summary>
    ''' Each key is AES-encrypted in place only for the write, then put back from tmpPass, so NWdefs
    ''' keeps the plain keys. Entries go to sections ID_1..ID_n. With three definitions, tmpcounter
    ''' ends at 4 and ID_cnt is written as "3". An empty list writes "0".
    ''' </summary>
    Public Shared Sub WriteToXML()
        Dim tmpcounter As Integer = 1
        For Each netdefinition As clsNetworkDefinition In NWdefs
            Dim tmpPass As String = netdefinition.Key
            ' A key of length zero is written unchanged, with no encryption.
            If netdefinition.Key.Length > 0 Then
                netdefinition.Key = clsWLANEncryption.AESEncrypt(netdefinition.Key)
            End If
            Pronto.FormReader.WriteUserData(New clsXML_NWdef(netdefinition), XML_USERDEFS, "ID_" & tmpcounter)
            netdefinition.Key = tmpPass
            tmpcounter += 1
        Next
        ' The count is written after the entries; ReadFromXML uses it to know how many ID_
        ' sections to read.
        Pronto.FormReader.WriteUserData(XML_USERDEFS, "ID", "ID_cnt", CStr(tmpcounter - 1))
    End Sub

    ''' <summary>
    ''' Mirrors WriteToXML. NWdefs is cleared first, so reading again replaces the list instead of
    ''' appending. Each section is loaded into a clsXML_NWdef, where the key arrives as WepKey. The
    ''' key is decrypted only when non-empty, and the entry is converted back with
    ''' To_clsNWDefinition.
    ''' </summary>
    Private Sub ReadFromXML()
        ' read the list of favourites
        Dim xCnt As Integer
        Dim cnt As Integer = 0
        NWdefs.Clear()
        Try
            ' A missing or non-numeric ID_cnt ends in the Catch and counts as 0, so the loop below
            ' runs zero times and the list stays empty.
            cnt = Convert.ToInt32(Pronto.FormReader.ReadUserData(XML_USERDEFS, "ID", "ID_cnt", "0"))
        Catch ex As Exception
            cnt = 0
        End Try
        For xCnt = 1 To cnt
            Dim netdefinition As New clsXML_NWdef
            Pronto.FormReader.ReadUserData(netdefinition, XML_USERDEFS, "ID_" & xCnt)
            If netdefinition.WepKey.Length > 0 Then
                netdefinition.WepKey = clsWLANEncryption.AESDecrypt(netdefinition.WepKey)
            End If
            NWdefs.Add(netdefinition.To_clsNWDefinition)
        Next
    End Sub

    ' Timer for Throughput Test
    Private IsActive As Boolean = False
    Private m_IsSwitchOnOrOff As Boolean = False
    ' #####################################
    ' Pingbuffer for Speed Test.
    Private m_bytePingBuffer As Byte() = System.Text.Encoding.ASCII.GetBytes("aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa")
    Private m_iPingTimeout As Integer = 10
    ' #####################################
    Private m_APName As String = ""

    ''' <summary>
    ''' InitializeComponent must run before MyNew, because MyNew sets properties on designer
    ''' controls such as BT_OK, TimerPing and CB_Power.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        '
        ' Der Windows Form-Designer erfordert diesen Aufruf.
        '
        InitializeComponent()
        ' ####################################################################
        ' Hauptprogramm-Code zur Initialisierung des Forms nach dem Aufrufen von InitializeComponent()
        ' ####################################################################
        '
        Call MyNew()

    End Sub

    Public Sub MyNew()
        ' Shared members such as SwitchWLANChip and MyStartWLANChip work through obj, so this
        ' assignment must come before any of them is called.
        obj = Me

        strings = New Wifi_Strings
        NWdefs = New List(Of clsNetworkDefinition)
        ' Needs NWdefs created on the line above, because ReadFromXML starts with NWdefs.Clear().
        ReadFromXML()

        ''Log
        objclsLog = New clsLog
        ''Settings
        objclsWifiSettings = New clsWifiSettings

        ' Init Form System
        AppManager = New Pronto.AppManager(Me)
        FormReader = New Pronto.FormReader(Me, False)

        With FormReader
            .LocalizeControls(C_WIFI_LANG_XML, Nothing)
            .SetDefaultButton(Me.BT_OK)
            ' Default and cancel button are both BT_OK, so the same button answers either key.
            .SetCancelButton(Me.BT_OK)
            .LocalizeStrings(strings, C_WIFI_LANG_XML, "")
        End With

        'Read Settings
        Pronto.FormReader.ReadUserData(objclsWifiSettings, Wifi.XML_USERDEFS, Wifi.XML_USERDEFS_SECTION_SETTINGS)
        ' Settings are loaded and then checked before any of their values are used below.
        Call CheckReadSettings(objclsWifiSettings)
        ' Setting Checked here raises CheckStateChanged when the value changes, and that handler
        ' writes the settings straight back.
        Me.CB_NotifyBackgroundStatusChangesAsSystemMsg.Checked = objclsWifiSettings.boBackgroundStatusChangeAsSystemMsg
        ' A non-zero TimerPingInMilliSeconds becomes the ping interval. Zero keeps the designer
        ' interval and disables the timer instead.
        If objclsWifiSettings.TimerPingInMilliSeconds <> 0 Then Me.TimerPing.Interval = objclsWifiSettings.TimerPingInMilliSeconds
        If objclsWifiSettings.TimerPingInMilliSeconds = 0 Then
            Me.TimerPing.Enabled = False
        End If

        '   Init our little child forms
        frmDetails = New Wifi_Details
        frmParam = New Edit_NWDef
        frmFind = New Find_NW
        frmTest = New Wifi_Test

        m_queueAutomaticEncryptionMode = New Queue

        ' Timer Poll UnusedWLAN Init
        Me.TimerPollUnusedWLAN.Interval = m_IntervalTimeUnusedWLAN
        ' The interval is set before the timer is enabled, so the first poll already uses the
        ' ten-minute value.
        TimerPollUnusedWLANEnabled(True)

        'Btn Hide
        Me.BT_Test.Visible = False
        Me.BT_Test.Enabled = False

        ' If creating Ping or PingOptions throws, the exception is swallowed and construction
        ' carries on.
        Try
            m_objPingRouter = New Ping
            m_objPingOptions = New PingOptions()
            m_objPingOptions.DontFragment = True
        Catch ex As Exception
        End Try

        'Det Log Level
        Try
            ' The marker files are checked in the order Basic, CaseExt, All, and a later match
            ' overwrites an earlier one. If both the Basic and All files exist, the level ends as
            ' ALL. A marker file also overrides the level read from the settings XML.
            If System.IO.File.Exists(Pronto.Strings.Pathes.User() & "\Wifi_Log_Level_Basic.xml") Then
                objclsWifiSettings.intWriteLog = ENUM_LOGLEVEL_TYP.BASIC
            End If
        Catch ex As Exception
        End Try
        Try
            If System.IO.File.Exists(Pronto.Strings.Pathes.User() & "\Wifi_Log_Level_CaseExt.xml") Then
                objclsWifiSettings.intWriteLog = ENUM_LOGLEVEL_TYP.CASE_EXT
            End If
        Catch ex As Exception
        End Try
        Try
            If System.IO.File.Exists(Pronto.Strings.Pathes.User() & "\Wifi_Log_Level_All.xml") Then
                objclsWifiSettings.intWriteLog = ENUM_LOGLEVEL_TYP.ALL
            End If
        Catch ex As Exception
        End Try
        '
        Try
            ' Logging starts only at level BASIC or above; lower levels never call StartLog.
            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then
                objclsLog.StartLog()
            End If
        Catch ex As Exception
        End Try
    End Sub
    '************************************************
    '   Show MyInstance
    '************************************************
    Public Sub ShowMe()
        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            objclsLog.WriteLog("***Start function: ShowMe")
        End If
        If Not Me.Visible Then
            Me.Show()
        End If
        Me.BringToFront()

        ' The adapter is refreshed first, because the power checkbox below is derived from whether
        ' adapter_WirelessZeroConfigNetworkInterface was found.
        UpdateAdapter()

        ' FlagInitPower is held True while Checked is set, so CB_Power_CheckStateChanged ignores
        ' this change and does not switch the chip just to reflect its state.
        FlagInitPower = True
        Me.CB_Power.Checked = Not (adapter_WirelessZeroConfigNetworkInterface Is Nothing)
        FlagInitPower = False

        UpdateStatus()
        ' While the form is shown, Timer1 runs at the interval configured for an active dialog.
        Timer1.Interval = objclsWifiSettings.TimerStatusUpdateOnDialogActivatedInMilliSeconds
        Timer1.Enabled = True

        UpdateNWList()

        ' Focus goes to the power checkbox when WLAN is off, and to the status box otherwise.
        If Not Me.CB_Power.Checked Then
            Me.CB_Power.Focus()
        Else
            Me.TB_Status.Focus()
        End If
        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            objclsLog.WriteLog("***End function: ShowMe")
        End If
    End Sub

    Private Sub Wifi_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            objclsLog.WriteLog("***Start function: Wifi_Activated")
        End If
        Me.IsActive = True
        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
            objclsLog.WriteLog("Wifi_Activated:: IsActive = True")
        End If
        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            objclsLog.WriteLog("***End function: Wifi_Activated")
        End If
    End Sub

    Private Sub Wifi_Deactivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            objclsLog.WriteLog("***Start function: Wifi_Deactivated")
        End If
        Me.IsActive = False
        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
            objclsLog.WriteLog("Wifi_Deactivated:: IsActive = False")
        End If
        ' The counter is set one below TimerTicksStatusUpdateDialogNotActive (a setting of 10
        ' gives 9), so a single further increment reaches the configured count.
        m_intStatusUpdateDialogNotActiveTimerTicksCounter = objclsWifiSettings.TimerTicksStatusUpdateDialogNotActive - 1
        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            objclsLog.WriteLog("***End function: Wifi_Deactivated")
        End If
    End Sub

    ''' <summary>
    ''' Callback, a timeout count of 20 and success = False are stored in shared fields before the
    ''' status box opens. The status box then runs MyStartWLANChip or MyStopWLANChip as its work
    ''' routine.
    ''' </summary>
    Friend Shared Sub SwitchWLANChip(ByVal SwitchON As Boolean, ByVal Callback As SwitchWLANChip_Ready)
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: SwitchWLANChip")
        End If
        SwitchWLANChip_Callback = Callback
        SwitchWLANChip_TimeoutCnt = 20
        SwitchWLANChip_success = False

        obj.IsSwitchOnOrOff = True
        Dim TXT As String
        If SwitchON Then
            TXT = strings.Msg_StartInternalWLANChip
            Call Pronto.StandardDialogs.StatusBox.Show(TXT, TXT, New Pronto.StandardDialogs.StatusBox.fnDoWork(AddressOf MyStartWLANChip), 1, Nothing, Nothing, 500, 0, 500)
        Else
            TXT = strings.Msg_StopInternalWLANChip
            Call Pronto.StandardDialogs.StatusBox.Show(TXT, TXT, New Pronto.StandardDialogs.StatusBox.fnDoWork(AddressOf MyStopWLANChip), 1, Nothing, Nothing, 500, 0, 500)
        End If

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: SwitchWLANChip")
        End If
    End Sub

    ''' <summary>
    ''' Powers the chip on, re-enables the unused-WLAN poll timer, then refreshes adapter, status
    ''' and preferred list in that order, so the list sees the new adapter. Any exception is
    ''' swallowed. IsSwitchOnOrOff is reset after the Try, so it returns to False even on failure.
    ''' </summary>
    Private Shared Sub MyStartWLANChip(ByVal objCookie As Object)
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: MyStartWLANChip")
        End If
        obj.IsSwitchOnOrOff = True
        Try
            If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                obj.objclsLog.WriteLog("Before ProntoLib.WLAN.Power = True")
            End If
            ProntoLib.WLAN.Power = True
            If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                obj.objclsLog.WriteLog("Berhinr ProntoLib.WLAN.Power = True")
            End If

            obj.TimerPollUnusedWLANEnabled(True)

            obj.UpdateAdapter()
            obj.UpdateStatus()
            obj.UpdatePreferredList(True)
        Catch ex As Exception
        End Try

        obj.IsSwitchOnOrOff = False
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: MyStartWLANChip")
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as MyStartWLANChip for power off, except that the unused-WLAN timer is not
    ''' touched and the preferred list is updated with False.
    ''' </summary>
    Private Shared Sub MyStopWLANChip(ByVal objCookie As Object)
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: MyStopWLANChip")
        End If
        obj.IsSwitchOnOrOff = True
        Try
            If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                obj.objclsLog.WriteLog("Before ProntoLib.WLAN.Power = False")
            End If
            ProntoLib.WLAN.Power = False
            If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                obj.objclsLog.WriteLog("Behind ProntoLib.WLAN.Power = False")
            End If

            obj.UpdateAdapter()
            obj.UpdateStatus()
            obj.UpdatePreferredList(False)
        Catch ex As Exception
        End Try
        obj.IsSwitchOnOrOff = False
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: MyStopWLANChip")
        End If
    End Sub

    ''' <summary>
    ''' Passes the shared SwitchWLANChip_success to the callback stored by SwitchWLANChip. If that
    ''' callback is Nothing or throws, the exception lands in the empty Catch.
    ''' </summary>
    Private Shared Sub SwitchWLANCHip_MsgBoxCallback(ByVal result As System.Windows.Forms.DialogResult)
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: SwitchWLANCHip_MsgBoxCallback")
        End If
        Try
            SwitchWLANChip_Callback.Invoke(SwitchWLANChip_success)
        Catch ex As Exception

        End Try
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: SwitchWLANCHip_MsgBoxCallback")
        End If
    End Sub

    ''' <summary>
    ''' Hides the form whatever value success has.
    ''' </summary>
    Private Sub StatusBox_Callback(ByVal success As Boolean)
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: StatusBox_Callback")
        End If
        Me.Hide()
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: StatusBox_Callback")
        End If
    End Sub

    Private Sub CB_NotifyBackgroundStatusChangesAsSystemMsg_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_NotifyBackgroundStatusChangesAsSystemMsg.CheckStateChanged
        Try
            If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
                obj.objclsLog.WriteLog("***Start function: CB_NotifyBackgroundStatusChangesAsSystemMsg_CheckStateChanged")
            End If
            Me.objclsWifiSettings.boBackgroundStatusChangeAsSystemMsg = Me.CB_NotifyBackgroundStatusChangesAsSystemMsg.Checked
            ' The setting is saved at once on every toggle, not on closing the form.
            Pronto.FormReader.WriteUserData(Me.objclsWifiSettings, Wifi.XML_USERDEFS, Wifi.XML_USERDEFS_SECTION_SETTINGS)
        Catch ex As Exception
        End Try
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: CB_NotifyBackgroundStatusChangesAsSystemMsg_CheckStateChanged")
        End If
    End Sub
    '************************************************
    ' Check / set wireless status
    '************************************************
    Private Sub CB_Power_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Power.CheckStateChanged
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: CB_Power_CheckStateChanged")
        End If
        ' Changes made while FlagInitPower is True, as ShowMe does, skip the whole switching
        ' logic.
        If FlagInitPower = False Then
            '
            If Not m_boUnusedWLANProcessSwitchWLANChip Then
                ' Flag to Set False Routine IN CB_Power_CheckStateChanged on WLAN vs. on..
                m_boUnusedWLANProcessSwitchWLANChip = True
                ' This early exit also skips the closing log line.
                Exit Sub
            End If
            '
            If Me.CB_Power.Checked = True Then
                ' m_FlagClearPreferred is set before the chip is switched on.
                m_FlagClearPreferred = True
                SwitchWLANChip(True, New SwitchWLANChip_Ready(AddressOf StatusBox_Callback))
                Pronto.Audio.BusyBeep_Start(ThreadPriority.Highest, "Progress.wav", False)
                ' Sleep blocks this thread for three seconds while the busy beep plays.
                Thread.Sleep(3000)
                Pronto.Audio.BusyBeep_Stop(False)
                If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then
                    objclsLog.WriteLog("CB_Power_CheckStateChanged:  Switch On End")
                End If
            Else
                'DISABLE
                Dim boRemovePreferredNetworkExecuted As Boolean = False
                Try
                    If Not adapter_WirelessZeroConfigNetworkInterface Is Nothing Then
                        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then
                            objclsLog.WriteLog("CB_Power_CheckStateChanged: Before WLAN Switch Off RemovePreferredNetwork Start")
                        End If
                        For Each objAccessPoint As AccessPoint In adapter_WirelessZeroConfigNetworkInterface.PreferredAccessPoints
                            Try
                                ' The flag is set before the removal attempt, so even a failed
                                ' removal causes the three-second wait below. It stays False only
                                ' when there is no adapter or no preferred access point.
                                boRemovePreferredNetworkExecuted = True
                                Try
                                    If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then
                                        objclsLog.WriteLog("CB_Power_CheckStateChanged: Before WLAN Switch Off RemovePreferredNetwork AP Name = " & objAccessPoint.Name)
                                    End If
                                Catch ex As Exception
                                End Try
                                adapter_WirelessZeroConfigNetworkInterface.RemovePreferredNetwork(objAccessPoint.Name)
                            Catch ex As Exception
                            End Try
                        Next
                        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then
                            objclsLog.WriteLog("CB_Power_CheckStateChanged: Before WLAN Switch Off RemovePreferredNetwork End")
                        End If
                    End If
                Catch ex As Exception
                End Try

                Pronto.Audio.BusyBeep_Start(ThreadPriority.Highest, "Progress.wav", False)
                ' The three-second pause runs only when the loop above handled at least one
                ' preferred network.
                If boRemovePreferredNetworkExecuted Then
                    Thread.Sleep(3000)
                End If
                SwitchWLANChip(False, New SwitchWLANChip_Ready(AddressOf StatusBox_Callback))
                ' After the switch-off call, the beep runs one more second before stopping.
                Thread.Sleep(1000)
                Pronto.Audio.BusyBeep_Stop(False)
                If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then
                    objclsLog.WriteLog("CB_Power_CheckStateChanged:  Switch Off End")
                End If
            End If
        End If
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: CB_Power_CheckStateChanged")
        End If
    End Sub
    '************************************************
    ' Convert the sigal strengh into readable text.
    '************************************************
    Public Function GetShowString_SignalStrength(ByVal SignalStrengthPara As StrengthType) As String
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: GetShowString_SignalStrength")
        End If
        Try
            Select Case SignalStrengthPara
                Case OpenNETCF.Net.NetworkInformation.StrengthType.Excellent
                    Return strings.txt_SignalStrength_Excellent
                Case OpenNETCF.Net.NetworkInformation.StrengthType.VeryGood
                    Return strings.txt_SignalStrength_VeryGood
                Case OpenNETCF.Net.NetworkInformation.StrengthType.Good
                    Return strings.txt_SignalStrength_Good
                Case OpenNETCF.Net.NetworkInformation.StrengthType.Low
                    Return strings.txt_SignalStrength_Low
                Case OpenNETCF.Net.NetworkInformation.StrengthType.VeryLow
                    Return strings.txt_SignalStrength_VeryLow
                Case OpenNETCF.Net.NetworkInformation.StrengthType.NoSignal
                    Return strings.txt_SignalStrength_NoSignal
                Case OpenNETCF.Net.NetworkInformation.StrengthType.NotAWirelessAdapter
                    Return strings.txt_SignalStrength_NotAWirelessAdapter
                Case Else
                    Return strings.txt_SignalStrength_NoSignal
            End Select
        Catch ex As Exception
            Return strings.txt_SignalStrength_NoSignal
        End Try
    End Function
End Class
