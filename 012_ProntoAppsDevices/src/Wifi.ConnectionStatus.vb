' Tracks the form's wireless connection state on each UpdateStatus call and runs an automatic
' search for the encryption mode of one network. PrepareAutomaticEncryptionModeSearch fills
' m_queueAutomaticEncryptionMode with candidate modes for an SSID and makes the first one current.
' UpdateStatus then counts the ticks spent in the NO_IP, NO_GATEWAY or NO_ASSOCIATED_ACCESSPOINT
' states, and it calls UpdateList_AutomaticEncryptionModeSearchChangeSettingFor once a mode has
' used up its ticks. The search ends when the state reaches CONNECTED. UpdateStatus stores the
' previous status before it calls CheckPossibleInternWLANAdapterErrorWrongKey, which times a drop
' from NO_IP to NO_ASSOCIATED_ACCESSPOINT and offers a dialog; a Yes answer lets DeactiveProfile
' move that profile out of the leading group of active profiles. Status text goes to TB_Status, to
' speech output and, while the form is in the background, to a system message.
Option Strict Off
Option Explicit On

Imports System.Data.Sql
Imports OpenNETCF.WindowsCE
Imports OpenNETCF.Net
Imports OpenNETCF.Net.NetworkInformation
Imports Pronto.Audio
Imports ProntoAppsFunctions
Imports Pronto
Imports ProntoAppsMainFunc.Pronto.Main

Partial Public Class Wifi
    Inherits System.Windows.Forms.Form

    ' SSID named in the open wrong-key dialog.
    Private m_strWrongKeyDialogSSID As String = ""


    ''' <summary>
    ''' Starts or continues an encryption-mode search for dPara.SSID. It sets the shared search
    ''' fields that UpdateStatus reads on every tick: the active flag, the SSID, the detected type,
    ''' the current type and the tick counter. It also builds the ordered queue of modes to try, in
    ''' which the stored mode of the definition comes first.
    ''' </summary>
    Private Sub PrepareAutomaticEncryptionModeSearch(ByRef dPara As clsNetworkDefinition)

        'prepare preparedefiniton: clicked on button: search stage for encryptionmode detect
        Dim boSSIDActiveInAutoSearch As Boolean
        ' Only serves as the loop variable for logging the queue contents.
        Dim enEncryptionModeNo As Wifi.ENUM_WLANENCRYPTIONMODE_TYP

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: PrepareAutomaticEncryptionModeSearch")
        End If
        Try
            boSSIDActiveInAutoSearch = False
            ' Only a definition marked DO_IT starts a search. Any other detect mode returns at
            ' once and leaves every search field unchanged. Leaving through Exit Sub inside the
            ' Try also skips the closing log line.
            If dPara.AutomaticEncryptionModeSearch <> ENUM_DETECTMODE_TYP.DO_IT Then
                'if activate as external: only on definieren: retunr:
                'for deactivate don't do nothing
                'can add from external
                If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                    objclsLog.WriteLog("PrepareAutomaticEncryptionModeSearch:: dPara.AutomaticEncryptionModeSearch = Wifi.ENUM_DETECTMODE_TYP.DO_IT")
                End If
                Exit Sub
            End If

            If m_strAutomaticEncryptionModeSearchSSID = dPara.SSID Then
                boSSIDActiveInAutoSearch = True
                If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                    objclsLog.WriteLog("PrepareAutomaticEncryptionModeSearch:: BoInUse = True")
                End If
            End If
            ' These fields are written even for a repeated request. The stored encryption mode of
            ' the definition therefore replaces m_enAutomaticEncryptionModeDetectedType every
            ' time, but a repeated request does not rebuild the queue from it.
            m_boAutomaticEncryptionModeSearchActive = True
            m_strAutomaticEncryptionModeSearchSSID = dPara.SSID
            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                objclsLog.WriteLog("PrepareAutomaticEncryptionModeSearch:: m_strAutomaticEncryptionModeSearchSSID = " & dPara.SSID)
            End If
            m_enAutomaticEncryptionModeDetectedType = dPara.EncryptionMode

            If boSSIDActiveInAutoSearch Then
                Exit Sub
            End If

            ' The queue is rebuilt from scratch for a new SSID, so candidates left over from an
            ' earlier search for another network cannot be tried.
            m_queueAutomaticEncryptionMode.Clear()

            ' Each branch tries the stored mode first and then the others. A mode is queued only
            ' when the matching frmParam check accepts dPara.Key, and OPEN_Mode is queued only
            ' when CheckCouldBeKey rejects the key. For example, a stored WEP_Mode whose key
            ' passes both the WEP check and the WPA check gives the order WEP, WPA2, WPA.
            Select Case m_enAutomaticEncryptionModeDetectedType
                'add key
                Case Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_And_WPA2PSK_Mode
                    If frmParam.CheckCouldBeWPAOrWPA2Key(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode)
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode)
                    End If
                    If frmParam.CheckCouldWEPKey(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode)
                    End If
                    If frmParam.CheckCouldBeKey(dPara.Key) = False Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode)

                    End If
                Case Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
                    If frmParam.CheckCouldBeWPAOrWPA2Key(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode)
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode)
                    End If
                    If frmParam.CheckCouldWEPKey(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode)
                    End If
                    If frmParam.CheckCouldBeKey(dPara.Key) = False Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode)
                    End If
                ' The only branch that tries WPA before WPA2, because WPA is the stored mode here.
                Case Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode
                    If frmParam.CheckCouldBeWPAOrWPA2Key(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode)
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode)
                    End If
                    If frmParam.CheckCouldWEPKey(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode)
                    End If
                    If frmParam.CheckCouldBeKey(dPara.Key) = False Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode)
                    End If
                Case Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode
                    If frmParam.CheckCouldWEPKey(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode)
                    End If
                    If frmParam.CheckCouldBeWPAOrWPA2Key(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode)
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode)
                    End If
                    If frmParam.CheckCouldBeKey(dPara.Key) = False Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode)
                    End If
                ' For a stored open network, OPEN is tried first, but only when the key does not
                ' look like any key. A definition that still holds a key-like string goes straight
                ' to the keyed modes.
                Case Wifi.ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode
                    If frmParam.CheckCouldBeKey(dPara.Key) = False Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode)
                    End If
                    If frmParam.CheckCouldBeWPAOrWPA2Key(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode)
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode)
                    End If
                    If frmParam.CheckCouldWEPKey(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode)
                    End If
                Case Else
                    If frmParam.CheckCouldBeWPAOrWPA2Key(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode)
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode)
                    End If
                    If frmParam.CheckCouldWEPKey(dPara.Key) Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode)
                    End If
                    If frmParam.CheckCouldBeKey(dPara.Key) = False Then
                        m_queueAutomaticEncryptionMode.Enqueue(Wifi.ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode)
                    End If
            End Select

            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                For Each enEncryptionModeNo In m_queueAutomaticEncryptionMode
                    objclsLog.WriteLog("PrepareAutomaticEncryptionModeSearch:: queueAutomaticEncryptionMode : " & enEncryptionModeNo.ToString)
                Next
            End If
            ' The first queued mode becomes the mode under test, and the rest stay in the queue.
            ' If no check accepted the key, the queue is empty and Dequeue throws. The empty Catch
            ' then ends the method without resetting the tick counter.
            m_enAutomaticEncryptionModeCurrentType = CType(m_queueAutomaticEncryptionMode.Dequeue, Wifi.ENUM_WLANENCRYPTIONMODE_TYP)
            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                objclsLog.WriteLog("PrepareAutomaticEncryptionModeSearch:: m_enAutomaticEncryptionModeCurrentType = " & m_enAutomaticEncryptionModeCurrentType.ToString)
            End If
            ' Restarts the per-mode tick count that UpdateStatus compares with
            ' TimerTicksAutomaticEncryptionModeSearchEachModeDetect.
            m_intAutomaticEncryptionModeSearchCounter = 0

        Catch exp As Exception
        End Try

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: PrepareAutomaticEncryptionModeSearch")
        End If

    End Sub
    ''' <summary>
    ''' Called once per UpdateStatus pass, after m_enWLANConnectionPreviousStatus has been updated.
    ''' It treats each call as one Timer1.Interval of elapsed time. While the last state change was
    ''' from NO_IP to NO_ASSOCIATED_ACCESSPOINT, it adds up that time and then offers the wrong-key
    ''' dialog.
    ''' </summary>
    Private Sub CheckPossibleInternWLANAdapterErrorWrongKey()

        'check possible known error:
        '-Wrong key

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: CheckPossibleInternWLANAdapterErrorWrongKey")
        End If
        Try

            'check possible WLAN adapter error
            ' TI Wlan Utility:  show warning "wrong key"
            ' check state change from "NO_IP" to "NO_ASSOCIATED_ACCESSPOINT"
            If objclsWifiSettings.WarningPossibleErrorInternWLANAdapterWrongKey = Wifi.ENUM_WARNINGPOSSIBLEERRORINTERNWLANADAPTER_TYP.No_Warning Then
                ' A warning setting of No_Warning turns the check off completely. The counter is
                ' then neither advanced nor reset, and the closing log line is skipped.
                Exit Sub
            End If

            ' The previous status changes only when the status changes. This pair therefore stays
            ' true on every tick the adapter remains without an access point after having had
            ' NO_IP. For example, with a 1000 ms interval and a 5000 ms limit, the sixth such tick
            ' reaches 6000 and opens the dialog.
            If m_enWLANConnectionPreviousStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_IP AndAlso _
               m_enWLANConnectionStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_ASSOCIATED_ACCESSPOINT Then

                m_CounterTimePossibleErrorInternWLANAdapterWrongKey += Timer1.Interval
                If m_CounterTimePossibleErrorInternWLANAdapterWrongKey > objclsWifiSettings.WarningPossibleErrorInternWLANAdapterWrongKeyInMilliSeconds Then
                    ' Resetting the previous status to NO_INIT breaks the condition above. The
                    ' next tick takes the Else branch and clears the counter, so the dialog opens
                    ' only once for each NO_IP to NO_ASSOCIATED_ACCESSPOINT transition.
                    m_enWLANConnectionPreviousStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_INIT
                    Dim nwDef As clsNetworkDefinition
                    ' A dialog is shown for each NWdefs entry whose SSID equals the last network
                    ' that reached NO_IP and that is still marked active. Inactive matches are
                    ' ignored.
                    For Each nwDef In Me.NWdefs
                        If nwDef.SSID = Me.m_strLastFoundSSID Then
                            If nwDef.activeProfile Then
                                ' Stores the SSID for the callback, because UpdateStatus may
                                ' overwrite m_strLastFoundSSID before the user answers.
                                m_strWrongKeyDialogSSID = m_strLastFoundSSID
                                Pronto.StandardDialogs.MsgBox.Show(strings.Msg_PossibleInternWLANAdapterErrorWrongKey.Replace("_NW_", m_strLastFoundSSID), _
                                                                   Pronto.StandardDialogs.MsgBox.enButtons.YesNo, _
                                                                   Pronto.StandardDialogs.MsgBox.enDefaultBt.Button1, _
                                                                   AddressOf MB_PossibleInternWLANAdapterErrorWrongKeyDone)
                            End If
                        End If
                    Next
                End If
            Else
                ' Any other pair of states restarts the timing, so only an unbroken run of ticks
                ' counts towards the limit.
                m_CounterTimePossibleErrorInternWLANAdapterWrongKey = 0
            End If


        Catch exp As Exception
        End Try

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: CheckPossibleInternWLANAdapterErrorWrongKey")
        End If
    End Sub
    ''' <summary>
    ''' Completion callback handed to MsgBox.Show by CheckPossibleInternWLANAdapterErrorWrongKey. It
    ''' receives the user's choice for the recorded SSID.
    ''' </summary>
    Private Sub MB_PossibleInternWLANAdapterErrorWrongKeyDone(ByVal result As Windows.Forms.DialogResult)

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: MB_PossibleInternWLANAdapterErrorWrongKeyDone")
        End If


        ' The SSID is the one recorded when the dialog opened, so a later change of
        ' m_strLastFoundSSID by UpdateStatus does not matter. Only Yes changes anything.
        Select Case result
            Case Windows.Forms.DialogResult.Yes
                'delete activeprofile
                Me.DeactiveProfile(Me.m_strWrongKeyDialogSSID)
        End Select

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: MB_PossibleInternWLANAdapterErrorWrongKeyDone")
        End If

    End Sub
    ''' <summary>
    ''' Clears the active flag of the first NWdefs entry whose SSID matches and reorders the list
    ''' around it. Nothing changes when no entry matches.
    ''' </summary>
    Private Sub DeactiveProfile(ByVal strSSID As String)

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: DeactiveProfile")
        End If
        Try
            ' if strssid active profile
            ' delete strssid active profile
            ' add strssid after last active profile
            Dim boFound As Boolean
            Dim counter As Integer = 0
            Dim activeCounter As Integer = 0
            Dim indexFound As Integer = 0
            Dim indexActive As Integer = 0
            ' find alll active profiles
            Dim dWifi As clsNetworkDefinition
            boFound = False
            ' Counts the unbroken run of active profiles at the start of the list. indexActive
            ' ends on the last index of that run, and it stays 0 when the list starts with an
            ' inactive entry.
            For Each dWifi In Me.NWdefs
                If dWifi.activeProfile = False Then
                    Exit For
                End If
                indexActive = activeCounter
                activeCounter += 1
            Next
            ' Only the first entry with a matching SSID is found. Later duplicates keep their
            ' flags.
            For Each dWifi In Me.NWdefs
                If dWifi.SSID = strSSID Then
                    indexFound = counter
                    boFound = True
                    Exit For
                End If
                counter += 1
            Next
            If boFound = False Then
                Exit Sub
            End If

            ' Removing the entry first shifts the later active entries down by one, so inserting
            ' at indexActive puts it directly behind the remaining active ones. For example, with
            ' the list A*, B*, C*, D (where * marks active), deactivating A gives indexActive 2
            ' and the order B, C, A, D.
            dWifi = NWdefs(indexFound)
            dWifi.activeProfile = False
            Me.NWdefs.Remove(dWifi)
            Me.NWdefs.Insert(indexActive, dWifi)
            ' Points iNWdefs at the moved entry's new position before UpdateNWList and WriteToXML
            ' run on the reordered list.
            iNWdefs = indexActive
            UpdateNWList()
            WriteToXML()

        Catch exp As Exception
        End Try

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: DeactiveProfile")
        End If

    End Sub
    ''' <summary>
    ''' Works out the connection state of this pass with a fixed chain of checks: power, adapter,
    ''' defined network, access point, IP, gateway and finally connected. It advances or ends the
    ''' encryption-mode search, records state changes for the wrong-key check, and updates the
    ''' status text, speech and background messages.
    ''' </summary>
    Private Sub UpdateStatus()

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: UpdateStatus")
        End If

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("Foregroundwindow= " & Wifi_Test.CheckForegroundWindow())
        End If

        Try
            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                ' The test tick count grows only while CASE_EXT logging is on, so it counts logged
                ' passes rather than all passes.
                m_intTestTick += 1
                objclsLog.WriteLog("UpdateStatus:: m_intTestTick = " & m_intTestTick.ToString & " intervall = " & Timer1.Interval.ToString)
            End If

            Dim strStatus As String = ""
            Dim strChangeState As String = ""
            Dim strLastStatus As Wifi.ENUM_WLANCONNECTIONSTATUS_TYP
            Dim CheckStatusChanged As Boolean
            ' Holds the state from the previous pass despite its str prefix. Comparing it with the
            ' new state drives CheckStatusChanged and the NO_ASSOCIATED_ACCESSPOINT search branch.
            strLastStatus = m_enWLANConnectionStatus

            If CB_Power.Checked = False Then
                strStatus = strings.Msg_StatusPowerOff
                m_enWLANConnectionStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_WLANCHIP_POWER
            Else
                If adapter_WirelessZeroConfigNetworkInterface Is Nothing Then
                    m_enWLANConnectionStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_ADAPTER
                    strStatus = strings.Msg_StatusNoWifiFound
                Else


                    ' Only the first entry is checked, because active profiles are kept at the
                    ' front of NWdefs, as DeactiveProfile does. An empty list or an inactive first
                    ' entry therefore means no network is defined.
                    If Me.NWdefs.Count < 1 OrElse _
                       Me.NWdefs.Item(0).activeProfile = False Then
                        m_enWLANConnectionStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_NETWORK_DEFINED
                        strStatus = strings.Msg_StatusNoNetworkDefined
                        'Warning: no wrong key possible while "no network defined" -> other warnings start with state no_ip
                    ElseIf Me.IsAccessPointFound() = False OrElse APName = "" Then
                        m_enWLANConnectionStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_ASSOCIATED_ACCESSPOINT
                        strStatus = strings.Msg_StatusTryingToConnect
                        If m_boAutomaticEncryptionModeSearchActive = True Then
                            If strLastStatus = m_enWLANConnectionStatus Then
                                If m_enAutomaticEncryptionModeCurrentType = Wifi.ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode Then
                                    'only valid for tiwlan
                                    ' at WPA2 the key will be accept with wrong key
                                    ' and the state then change to No_ip 
                                    ' and change search mode to wpa:
                                    ' wrong correction
                                    m_intAutomaticEncryptionModeSearchCounterNoAccessPointFound += 1
                                    strChangeState = " " & strings.txt_AutomaticEncryptionModeSearch_Search & " " _
                                                & m_strAutomaticEncryptionModeSearchSSID & " " _
                                                & strings.txt_AutomaticEncryptionModeSearch_CurrentTestMode & " " _
                                                & frmParam.GetLocalizeString_WLANEncryptionMode(m_enAutomaticEncryptionModeCurrentType) & " " _
                                                & strings.txt_AutomaticEncryptionModeSearch_TimerTick & " " _
                                                & m_intAutomaticEncryptionModeSearchCounterNoAccessPointFound.ToString
                                    ' This counter gets four more ticks than the NO_IP and
                                    ' NO_GATEWAY counter. With a setting of 10, the mode changes
                                    ' on the fifteenth pass in a row without an access point.
                                    If m_intAutomaticEncryptionModeSearchCounterNoAccessPointFound > objclsWifiSettings.TimerTicksAutomaticEncryptionModeSearchEachModeDetect + 4 Then
                                        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then
                                            objclsLog.WriteLog("Status NO_ASSOCIATED_ACCESSPOINT AutomaticEncryptionModeSearchActive Change Modus")
                                        End If
                                        ' Clears the shared NO_IP/NO_GATEWAY counter too, so the
                                        ' next mode starts counting from zero in those states.
                                        m_intAutomaticEncryptionModeSearchCounter = 0
                                        Me.UpdateList_AutomaticEncryptionModeSearchChangeSettingFor(m_strAutomaticEncryptionModeSearchSSID)
                                        'dont change the state - let try to connect at the "no network" state
                                    End If
                                End If
                            End If
                        End If

                    ElseIf Not Me.IsAdapterConnected Then
                        m_enWLANConnectionStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_IP
                        strStatus = strings.Msg_StatusNetworkFound.Replace("_NW_", APName)
                        ' Remembers the network that reached NO_IP, so the wrong-key dialog can
                        ' name it after the adapter drops back to NO_ASSOCIATED_ACCESSPOINT.
                        m_strLastFoundSSID = APName
                        If m_boAutomaticEncryptionModeSearchActive = True Then
                            ' NO_IP and NO_GATEWAY add to the same counter, and it is not reset
                            ' when the state moves between them. Ticks in both states count
                            ' together towards the limit.
                            m_intAutomaticEncryptionModeSearchCounter += 1
                            strChangeState = " " & strings.txt_AutomaticEncryptionModeSearch_Search & " " _
                                             & m_strAutomaticEncryptionModeSearchSSID & " " _
                                             & strings.txt_AutomaticEncryptionModeSearch_CurrentTestMode & " " _
                                             & frmParam.GetLocalizeString_WLANEncryptionMode(m_enAutomaticEncryptionModeCurrentType) & " " _
                                             & strings.txt_AutomaticEncryptionModeSearch_TimerTick & " " _
                                             & m_intAutomaticEncryptionModeSearchCounter.ToString
                            ' The limit is exceeded, not reached, before switching. With a setting
                            ' of 10, the eleventh counted pass changes the mode.
                            If m_intAutomaticEncryptionModeSearchCounter > objclsWifiSettings.TimerTicksAutomaticEncryptionModeSearchEachModeDetect Then
                                'not detected: change mode
                                m_intAutomaticEncryptionModeSearchCounter = 0
                                Me.UpdateList_AutomaticEncryptionModeSearchChangeSettingFor(m_strAutomaticEncryptionModeSearchSSID)
                            End If
                        End If
                    Else
                        If Not IsAdapterConnectedWithGateway() Then
                            m_enWLANConnectionStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_GATEWAY
                            strStatus = strings.Msg_StatusNoGateway.Replace("_NW_", APName)
                            If m_boAutomaticEncryptionModeSearchActive = True Then
                                m_intAutomaticEncryptionModeSearchCounter += 1
                                strChangeState = " " & strings.txt_AutomaticEncryptionModeSearch_Search & " " _
                                                 & m_strAutomaticEncryptionModeSearchSSID & " " _
                                                 & strings.txt_AutomaticEncryptionModeSearch_CurrentTestMode & " " _
                                                 & frmParam.GetLocalizeString_WLANEncryptionMode(m_enAutomaticEncryptionModeCurrentType) & " " _
                                                 & strings.txt_AutomaticEncryptionModeSearch_TimerTick & " " _
                                                 & m_intAutomaticEncryptionModeSearchCounter.ToString
                                If m_intAutomaticEncryptionModeSearchCounter > objclsWifiSettings.TimerTicksAutomaticEncryptionModeSearchEachModeDetect Then
                                    'not detected: change mode
                                    m_intAutomaticEncryptionModeSearchCounter = 0
                                    Me.UpdateList_AutomaticEncryptionModeSearchChangeSettingFor(m_strAutomaticEncryptionModeSearchSSID)
                                End If
                            End If
                        Else
                            ' Only this branch ends a search. Reaching CONNECTED is taken as proof
                            ' that the current mode works.
                            m_enWLANConnectionStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.CONNECTED
                            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                                objclsLog.WriteLog("UpdateStatus:: IP = " & adapter_WirelessZeroConfigNetworkInterface.CurrentIpAddress.ToString)
                                objclsLog.WriteLog("UpdateStatus:: InterfaceOperationalStatus = " & adapter_WirelessZeroConfigNetworkInterface.InterfaceOperationalStatus.ToString)
                                If adapter_WirelessZeroConfigNetworkInterface.GetIPProperties().GatewayAddresses.Count = 0 Then
                                    objclsLog.WriteLog("UpdateStatus:: No Gateway = ")
                                Else
                                    Dim GatewayIPAddressInfo As OpenNETCF.Net.NetworkInformation.GatewayIPAddressInformation
                                    For Each GatewayIPAddressInfo In adapter_WirelessZeroConfigNetworkInterface.GetIPProperties().GatewayAddresses()
                                        objclsLog.WriteLog("UpdateStatus:: Gateway = " & GatewayIPAddressInfo.Address.ToString)
                                    Next
                                End If
                            End If

                            If m_boAutomaticEncryptionModeSearchActive = True Then
                                ' The found mode is reported only if the connected network is the
                                ' one being searched. Connecting to any network still ends the
                                ' search and clears its SSID.
                                If m_strAutomaticEncryptionModeSearchSSID = APName Then
                                    Me.UpdateList_AutomaticEncryptionModeSearchSettingFoundFor(m_strAutomaticEncryptionModeSearchSSID)
                                End If
                                m_boAutomaticEncryptionModeSearchActive = False
                                m_strAutomaticEncryptionModeSearchSSID = ""
                                If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                                    objclsLog.WriteLog("UpdateStatus:: AdapterConnected ")
                                    objclsLog.WriteLog("UpdateStatus:: m_strAutomaticEncryptionModeSearchSSID = _")
                                    ' The extra logging has its own Try, so an error while reading
                                    ' adapter details cannot skip setting strStatus below.
                                    Try
                                        objclsLog.WriteLog("UpdateStatus:: IP = " & adapter_WirelessZeroConfigNetworkInterface.CurrentIpAddress.ToString)
                                        objclsLog.WriteLog("UpdateStatus:: InterfaceOperationalStatus = " & adapter_WirelessZeroConfigNetworkInterface.InterfaceOperationalStatus.ToString)

                                        If adapter_WirelessZeroConfigNetworkInterface.GetIPProperties().GatewayAddresses.Count = 0 Then
                                            objclsLog.WriteLog("UpdateStatus:: No Gateway = ")
                                        Else
                                            Dim GatewayIPAddressInfo As OpenNETCF.Net.NetworkInformation.GatewayIPAddressInformation
                                            For Each GatewayIPAddressInfo In adapter_WirelessZeroConfigNetworkInterface.GetIPProperties().GatewayAddresses()
                                                objclsLog.WriteLog("UpdateStatus:: Gateway = " & GatewayIPAddressInfo.Address.ToString)
                                            Next
                                        End If
                                    Catch ex1 As Exception
                                    End Try
                                End If
                            End If

                            strStatus = strings.Msg_StatusConnected.Replace("_NW_", APName)
                        End If
                    End If

                End If
            End If

            ' Ping checks run only while fully connected and stop in every other state.
            If Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.CONNECTED = m_enWLANConnectionStatus Then
                TimerPingEnable(True)
            Else
                TimerPingEnable(False)
            End If

            ' Relies on the enum order: NO_GATEWAY and every later value enable the details
            ' button.
            If m_enWLANConnectionStatus >= Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_GATEWAY Then
                'no gateway (and all later states)
                BT_Details.Enabled = True
            Else
                BT_Details.Enabled = False
            End If

            If strLastStatus = m_enWLANConnectionStatus Then
                CheckStatusChanged = False
            Else
                CheckStatusChanged = True
                m_enWLANConnectionPreviousStatus = strLastStatus
                Try
                    If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then
                        objclsLog.WriteLog("Status changed to = " & m_enWLANConnectionStatus.ToString)
                    End If
                Catch ex1 As Exception
                End Try
            End If

            ' Restarts the WPA2 no-access-point count whenever this pass is in any other state.
            If Not m_enWLANConnectionStatus = Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.NO_ASSOCIATED_ACCESSPOINT Then
                m_intAutomaticEncryptionModeSearchCounterNoAccessPointFound = 0
            End If

            Me.CheckPossibleInternWLANAdapterErrorWrongKey()

            Dim boSpeak As Boolean
            boSpeak = False
            ' strChangeState is filled only on passes that counted a search tick. On such a pass
            ' the status box always shows the state text followed by the search progress.
            If m_boAutomaticEncryptionModeSearchActive AndAlso strChangeState.Length > 0 Then
                boSpeak = True
                ' When the state has just changed, the plain state text is spoken. Otherwise only
                ' the progress part is spoken, so repeated ticks do not repeat the full status. In
                ' both cases speech happens only while the form is active.
                If CheckStatusChanged Then
                    If Me.IsActive Then
                        FormReader.SpeechOut(strStatus, False, Nothing, False)
                        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                            objclsLog.WriteLog("speak " & strStatus)
                        End If
                    End If
                    strStatus &= strChangeState
                    Me.TB_Status.Text = strStatus
                    If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                        objclsLog.WriteLog("show " & strStatus)
                    End If
                Else
                    If Me.IsActive Then
                        FormReader.SpeechOut(strChangeState, False, Nothing, False)
                        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                            objclsLog.WriteLog("speak " & strChangeState)
                        End If
                    End If
                    strStatus &= strChangeState
                    Me.TB_Status.Text = strStatus
                    If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                        objclsLog.WriteLog("show " & strStatus)
                    End If
                End If
            End If
            ' Without search progress, the text box is rewritten only when the text differs. It is
            ' spoken only if the box has focus and the form is active, so an unchanged status
            ' stays silent.
            If Not boSpeak Then
                If Me.TB_Status.Text <> strStatus Then
                    Me.TB_Status.Text = strStatus
                    If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                        objclsLog.WriteLog("show " & strStatus)
                    End If
                    If Me.TB_Status.Focused AndAlso Me.IsActive Then
                        FormReader.SpeechOut(strStatus, False, Nothing, False)
                        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                            objclsLog.WriteLog("speak " & strStatus)
                        End If
                    End If
                End If
            End If

            ' A one-shot flag set elsewhere. The message is spoken once on the next pass whatever
            ' the form's activity, and then the flag is cleared.
            If m_boSpeak_AutomaticEncryptionModeSearch_ModeNotFound Then
                m_boSpeak_AutomaticEncryptionModeSearch_ModeNotFound = False
                Dim strTextOut As String
                strTextOut = strings.txt_Speak_AutomaticEncryptionModeSearch_ModeNotFound.Replace("_NW_", APName)
                FormReader.SpeechOut(strTextOut, False, Nothing, False)
                If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                    objclsLog.WriteLog("speak " & strTextOut)
                End If
            End If

            ' The background system message needs all of these: no switching in progress, the form
            ' inactive, the setting on, a state change on this pass, and frmFind not active.
            If Me.IsSwitchOnOrOff = False Then
                Dim strSystemMessage As String = strings.txt_Status & " " & strStatus
                If Not Me.IsActive Then
                    If objclsWifiSettings.boBackgroundStatusChangeAsSystemMsg Then
                        If CheckStatusChanged AndAlso frmFind.m_IsActive = False Then
                            strSystemMessage = strings.Msg_SystemMessage_WLAN_Application & " " & strSystemMessage
                            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                                objclsLog.WriteLog("UpdateStatus:: boBackgroundStatusChangeAsSystemMsg = True" & strSystemMessage)
                            End If
                            Pronto.StandardDialogs.MsgBox.ShowMessage(strSystemMessage, Pronto.StandardDialogs.MsgBox.enMessageType.WinWarning)
                        End If
                    End If
                End If
            End If
            ' Relies on the enum order: every state below CONNECTED sets FlagConnectNew to True.
            FlagConnectNew = m_enWLANConnectionStatus < Wifi.ENUM_WLANCONNECTIONSTATUS_TYP.CONNECTED
        Catch exp As Exception
        End Try

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: UpdateStatus")
        End If

    End Sub

End Class
