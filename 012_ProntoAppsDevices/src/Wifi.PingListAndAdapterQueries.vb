' Keeps the Wifi form's wireless state in step: a timer pings every gateway of the wireless
' adapter, the network-definition list box and its buttons are rebuilt from NWdefs, and the
' automatic encryption-mode search is stepped through for one SSID. The search pulls the next mode
' from m_queueAutomaticEncryptionMode, writes it into the matching definition through
' Get_WLANEncrytionMode, and either commits it when a mode works or ends the search when the queue
' is empty. The access point and adapter queries all read the shared
' adapter_WirelessZeroConfigNetworkInterface field and treat an SSID as known only when an active
' definition in NWdefs carries it. FlagConnectNew and APName link IsAccessPointFound and
' CheckValidMacAddress to the rest of the form. Logging in every method is gated by intWriteLog,
' with ALL giving entry/exit traces and CASE_EXT giving decision details.
Imports Microsoft.WindowsCE.Forms
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports OpenNETCF.Net.NetworkInformation
Imports OpenNETCF.Net


Partial Public Class Wifi
    Inherits System.Windows.Forms.Form

#Region "Pinging Router"
    ''' <summary>
    ''' Sends one ping to each gateway listed in the adapter's IP properties, using the shared
    ''' buffer, timeout and options fields. Each reply overwrites m_objPingReply, so after the loop
    ''' it holds the reply from the last gateway tried. A failed send on one gateway is logged at
    ''' ALL level and the loop goes on to the next. A failure reading the gateway list itself, such
    ''' as an unset adapter, is dropped without a log entry. With zero gateways no ping is sent.
    ''' </summary>
    Private Sub PingRouterSend()
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: PingRouterSend")
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("Foregroundwindow= " & Wifi_Test.CheckForegroundWindow())
        ' Memory and last-error details are only collected at ALL level, so lower log levels do
        ' not pay for these calls.
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then objclsLog.WriteLog(objclsLog.LogMemory)
        Dim strLogLastError As String
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            strLogLastError = objclsLog.LogGetLastError
            If strLogLastError.Length > 0 Then objclsLog.WriteLog(strLogLastError)
        End If
        Try
            Dim objIf_GatewayIPAddressInformation As GatewayIPAddressInformation
            For Each objIf_GatewayIPAddressInformation In adapter_WirelessZeroConfigNetworkInterface.GetIPProperties.GatewayAddresses
                Try

                    ' This is a blocking send, so the call can take up to m_iPingTimeout for every
                    ' gateway that does not answer.
                    m_objPingReply = m_objPingRouter.Send(objIf_GatewayIPAddressInformation.Address, m_bytePingBuffer, m_iPingTimeout, m_objPingOptions)
                    If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                        ' A separate Try keeps a failure while building the log text from being
                        ' reported as a ping exception by the outer handler.
                        Try
                            objclsLog.WriteLog("PingRouterSend:: Gateway = " & objIf_GatewayIPAddressInformation.Address.ToString & " ReplyStatus = " & m_objPingReply.Status.ToString & " RoundTripTime = " & m_objPingReply.RoundTripTime.ToString)
                        Catch ex As Exception
                        End Try
                    End If

                Catch ex As Exception
                    If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("PingRouterSend::Exception " & ex.ToString)
                End Try
            Next
        Catch ex As Exception
        End Try

        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: PingRouterSend")
    End Sub
#End Region

    ''' <summary>
    ''' Rebinds LB_NWDefinitions to NWdefs, reselects the remembered index and then refreshes the
    ''' buttons. FlagInitNWList stays True for the whole rebind and selection and is cleared before
    ''' UpdateBTVisibility runs.
    ''' </summary>
    Private Sub UpdateNWList()
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: UpdateNWList")
        FlagInitNWList = True
        ' Clearing DataSource first drops the binding, so assigning the same NWdefs object again
        ' makes the list box read its current contents.
        LB_NWDefinitions.DataSource = Nothing
        ' Mono keeps the old position of the same list object; refreshed, it fits a shorter list.
        CType(LB_NWDefinitions.BindingContext(NWdefs), CurrencyManager).Refresh()
        LB_NWDefinitions.DataSource = NWdefs
        ' Clamps the index before selecting. For example, with 5 definitions and iNWdefs = 7, it
        ' becomes 0. With an empty list it also becomes 0; setting SelectedIndex then throws, the
        ' error is caught, and UpdateBTVisibility sees 0 >= Count and disables the edit buttons.
        If iNWdefs < 0 Then iNWdefs = 0
        If iNWdefs >= NWdefs.Count Then iNWdefs = 0
        Try
            LB_NWDefinitions.SelectedIndex = iNWdefs
        Catch ex As Exception
        End Try
        FlagInitNWList = False
        UpdateBTVisibility()
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: UpdateNWList")
    End Sub

#Region "UpdateList_AutomaticEncryptionModeSearchSettingFoundFor"
    ''' <summary>
    ''' Commits a successful encryption-mode search for the given SSID. Only the first definition
    ''' with that SSID is looked at, because of the Exit For. If its flag is not DO_IT, nothing
    ''' changes. Otherwise the flag becomes DONE, the mode last applied by the search is stored, and
    ''' the list is rebound and saved.
    ''' </summary>
    Private Sub UpdateList_AutomaticEncryptionModeSearchSettingFoundFor(ByVal strAutomaticEncryptionModeSearchSSIDPara As String)
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: UpdateList_AutomaticEncryptionModeSearchSettingFoundFor")
        Try
            For Each objNetwork As clsNetworkDefinition In NWdefs
                If objNetwork.SSID = strAutomaticEncryptionModeSearchSSIDPara Then
                    If objNetwork.AutomaticEncryptionModeSearch = ENUM_DETECTMODE_TYP.DO_IT Then
                        objNetwork.AutomaticEncryptionModeSearch = ENUM_DETECTMODE_TYP.DONE
                        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then Wifi.obj.objclsLog.WriteLog("UpdateList_AutomaticEncryptionModeSearchSettingFoundFor:: AutomaticEncryptionModeSearch = ENUM_DETECTMODE_TYP.DONE")

                        ' m_enAutomaticEncryptionModeCurrentType holds the mode most recently
                        ' dequeued by UpdateList_AutomaticEncryptionModeSearchChangeSettingFor,
                        ' which is the mode that just worked.
                        objNetwork.EncryptionMode = m_enAutomaticEncryptionModeCurrentType 'Set correct NW encryption setting
                        If m_enAutomaticEncryptionModeCurrentType = ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode Then
                            ' For WEP only, the definition's key and its hex flag are passed to
                            ' frmParam.GetValidWEPkey before saving.
                            frmParam.GetValidWEPkey(objNetwork.Key, objNetwork.IsHexKey)
                        End If

                        ' The list is rebound before WriteToXML, so the display and the saved file
                        ' both show the DONE state and the new mode.
                        UpdateNWList()
                        WriteToXML()
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: UpdateList_AutomaticEncryptionModeSearchSettingFoundFor")
    End Sub
#End Region

#Region "UpdateList_AutomaticEncryptionModeSearchChangeSettingFor"
    ''' <summary>
    ''' Moves the search for the given SSID one step forward. It works only on the first definition
    ''' with that SSID, and only while its flag is DO_IT. For example, with a queue of WPA2PSK then
    ''' WPAPSK, the first call applies WPA2PSK, the second applies WPAPSK, and the third finds the
    ''' queue empty and ends the search. In both branches the preferred list is then cleared and
    ''' rebuilt, so the adapter picks up the change.
    ''' </summary>
    Private Sub UpdateList_AutomaticEncryptionModeSearchChangeSettingFor(ByVal strAutomaticEncryptionModeSearchSSIDPara As String)
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: UpdateList_AutomaticEncryptionModeSearchChangeSettingFor")
        Try
            Dim boFound As Boolean = False
            For Each objNetwork As clsNetworkDefinition In NWdefs
                If objNetwork.SSID = strAutomaticEncryptionModeSearchSSIDPara Then
                    If objNetwork.AutomaticEncryptionModeSearch = ENUM_DETECTMODE_TYP.DO_IT Then

                        ' An empty queue means every candidate mode has failed. The definition is
                        ' marked DONE and deactivated, the current type falls back to the detected
                        ' type, and the search SSID is cleared.
                        ' m_boSpeak_AutomaticEncryptionModeSearch_ModeNotFound is set for other
                        ' code to act on.
                        If m_queueAutomaticEncryptionMode.Count = 0 Then
                            m_boSpeak_AutomaticEncryptionModeSearch_ModeNotFound = True

                            objNetwork.AutomaticEncryptionModeSearch = ENUM_DETECTMODE_TYP.DONE
                            If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then Wifi.obj.objclsLog.WriteLog("UpdateList_AutomaticEncryptionModeSearchChangeSettingFor:: AutomaticEncryptionModeSearch = ENUM_DETECTMODE_TYP.DONE")

                            objNetwork.activeProfile = False
                            m_enAutomaticEncryptionModeCurrentType = m_enAutomaticEncryptionModeDetectedType
                            m_strAutomaticEncryptionModeSearchSSID = ""
                            If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then Wifi.obj.objclsLog.WriteLog("UpdateList_AutomaticEncryptionModeSearchChangeSettingFor:: m_strAutomaticEncryptionModeSearchSSID = _")
                            boFound = True
                            UpdateNWList()
                            WriteToXML()
                        Else
                            ' Dequeuing removes the mode for good, so each mode is tried at most
                            ' once per filled queue. This branch changes the definition in memory
                            ' only; it is not written to XML here.
                            m_enAutomaticEncryptionModeCurrentType = m_queueAutomaticEncryptionMode.Dequeue()
                            Get_WLANEncrytionMode(m_enAutomaticEncryptionModeCurrentType, objNetwork)
                            boFound = True
                        End If

                        ' Both branches above set boFound, so this block runs whenever the
                        ' definition was still in DO_IT.
                        If boFound Then
                            m_FlagClearPreferred = True
                            UpdatePreferredList(False)
                        End If
                    End If
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: UpdateList_AutomaticEncryptionModeSearchChangeSettingFor")
    End Sub
#End Region

#Region "Get_WLANEncrytionMode"

    ''' <summary>
    ''' Maps an encryption mode to the settings a definition needs. Every listed mode sets
    ''' infrastructure mode and the PEAP EAP type. 802.1x is enabled only for the WPA variants. Open
    ''' and WEP differ only in the WEP status. A mode not listed here leaves nwPara as it was, and
    ''' any exception is swallowed with the fields possibly half written.
    ''' </summary>
    Private Sub Get_WLANEncrytionMode(ByVal encMode As ENUM_WLANENCRYPTIONMODE_TYP, ByVal nwPara As clsNetworkDefinition)
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: Get_WLANEncrytionMode")
        Try
            Select Case encMode
                Case ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode
                    nwPara.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode
                    nwPara.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open
                    nwPara.boInfrastructureMode = True
                    nwPara.EAAPParameters.Enable8021x = False
                    nwPara.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.EncryptionDisabled
                    nwPara.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP

                Case ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode
                    nwPara.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode
                    nwPara.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open
                    nwPara.boInfrastructureMode = True
                    nwPara.EAAPParameters.Enable8021x = False
                    nwPara.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPEnabled
                    nwPara.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP

                Case ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode
                    nwPara.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode
                    nwPara.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WpaPSK
                    nwPara.boInfrastructureMode = True
                    nwPara.EAAPParameters.Enable8021x = True
                    nwPara.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.TkipEnabled
                    nwPara.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP

                Case ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
                    nwPara.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
                    nwPara.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Wpa2PSK
                    nwPara.boInfrastructureMode = True
                    nwPara.EAAPParameters.Enable8021x = True
                    nwPara.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.AesEnabled
                    nwPara.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP

                ' The combined mode keeps its own enum value, but its authentication and cipher
                ' (WPA-PSK with TKIP) are the same as plain WPAPSK_Mode.
                Case ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_And_WPA2PSK_Mode
                    nwPara.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_And_WPA2PSK_Mode
                    nwPara.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WpaPSK
                    nwPara.boInfrastructureMode = True
                    nwPara.EAAPParameters.Enable8021x = True
                    nwPara.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.TkipEnabled
                    nwPara.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP

            End Select

        Catch ex As Exception
        End Try
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: Get_WLANEncrytionMode")
    End Sub

#End Region 'Get_WLANEncrytionMode

    ''' <summary>
    ''' Enables buttons from iNWdefs and the selected definition. When iNWdefs is out of range,
    ''' including when the list is empty, only New is enabled. When it is in range, Edit, Delete and
    ''' New are on, and exactly one of Activate and Deactivate is on. For example, an active profile
    ''' enables Deactivate and disables Activate.
    ''' </summary>
    Private Sub UpdateBTVisibility()
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: UpdateBTVisibility")
        If iNWdefs < 0 Or iNWdefs >= NWdefs.Count Then
            ' No selected definition => disable/enable buttons
            BT_Edit.Enabled = False
            BT_Activate.Enabled = False
            BT_Deactivate.Enabled = False
            BT_Delete.Enabled = False
            BT_New.Enabled = True
        Else
            Dim FlagActive As Boolean
            FlagActive = NWdefs.Item(iNWdefs).activeProfile

            ' Only on existing selection, enable buttons depending on flagActive
            BT_Edit.Enabled = True
            BT_Activate.Enabled = Not FlagActive
            BT_Deactivate.Enabled = FlagActive
            BT_Delete.Enabled = True
            BT_New.Enabled = True
        End If
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: UpdateBTVisibility")
    End Sub

#Region "Shared functions"
    ''' <summary>
    ''' Holds the SSID recorded when IsAccessPointFound or CheckValidMacAddress completes a new
    ''' connection.
    ''' </summary>
    Private Property APName() As String
        Get
            Return m_APName
        End Get
        Set(ByVal value As String)
            m_APName = value
        End Set
    End Property

    Private  Property IsSwitchOnOrOff() As Boolean
        Get
            Return m_IsSwitchOnOrOff
        End Get
        Set(ByVal value As Boolean)
            m_IsSwitchOnOrOff = value
        End Set
    End Property

    ''' <summary>
    ''' Classifies an interface into three cases. It returns NOT_INTERNWLANADAPTER when the name is
    ''' not C_WLAN_ADAPTERNAME_PRONTO, whatever the interface's type. It returns INTERNWLANADAPTER
    ''' when the name matches and the object is both a WirelessNetworkInterface and a
    ''' WirelessZeroConfigNetworkInterface. A matching name with the wrong type, or any exception
    ''' such as a Nothing argument, gives the error value.
    ''' </summary>
    Private Function IsInternalWLANAdapterWirelessZeroConfigNetworkInterface(ByVal objINetworkInterfacePara As INetworkInterface) As Wifi.ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER_TYP
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: IsInternalWLANAdapterWirelessZeroConfigNetworkInterface")
        Try
            If Not (C_WLAN_ADAPTERNAME_PRONTO = objINetworkInterfacePara.Name) Then
                Return ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER_TYP.NOT_INTERNWLANADAPTER ' No internal WLAN adapter
            Else
                'The pronto has an internal WLAN adapater
                If TypeOf objINetworkInterfacePara Is OpenNETCF.Net.NetworkInformation.WirelessNetworkInterface AndAlso TypeOf objINetworkInterfacePara Is OpenNETCF.Net.NetworkInformation.WirelessZeroConfigNetworkInterface Then
                    Return ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER_TYP.INTERNWLANADAPTER
                Else
                    'ERROR situtaion: Pronto has no WirelessZeroConfigNetworkInterface
                    Return ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER_TYP.INTERNWLANADAPTER_NOT_WIRELESS_ZEROCONFIG_ERROR
                End If
            End If
        Catch ex As Exception
            Return ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER_TYP.INTERNWLANADAPTER_NOT_WIRELESS_ZEROCONFIG_ERROR
        End Try
    End Function

    ''' <summary>
    ''' Boolean form of the check above, with the type checked before the name. It is True only when
    ''' both types and the name match. A wrong type, a different name and an exception all return
    ''' the same False, so the error case cannot be told apart here.
    ''' </summary>
    Private Function IsInternalWLANAdapter(ByVal objINetworkInterfacePara As INetworkInterface) As Boolean
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: IsInternalWLANAdapter")
        Try
            If TypeOf objINetworkInterfacePara Is OpenNETCF.Net.NetworkInformation.WirelessNetworkInterface Then
                If TypeOf objINetworkInterfacePara Is OpenNETCF.Net.NetworkInformation.WirelessZeroConfigNetworkInterface Then
                    If (C_WLAN_ADAPTERNAME_PRONTO = objINetworkInterfacePara.Name) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs a chain of checks, and the first one that fails returns False. The adapter must be set,
    ''' the signal must be neither NoSignal nor NotAWirelessAdapter, the associated access point
    ''' name must exist, and that name must belong to an active definition. When FlagConnectNew is
    ''' False this is enough. Otherwise the new-connection block runs and may clear FlagConnectNew
    ''' and set APName. Because of these side effects, calling this method changes form state.
    ''' </summary>
    Private Function IsAccessPointFound() As Boolean
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: IsAccessPointFound")
        Dim FlagAPFound As Boolean
        Dim iCount As Integer = 0

        If adapter_WirelessZeroConfigNetworkInterface Is Nothing Then
            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then objclsLog.WriteLog("IsAccessPointFound:: adapter_WirelessZeroConfigNetworkInterface Is Nothing")
            If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: IsAccessPointFound")
            Return False
        Else
            If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("adapter_WirelessZeroConfigNetworkInterface not nothing")
        End If

        Dim SignalStrength As OpenNETCF.Net.NetworkInformation.StrengthType = adapter_WirelessZeroConfigNetworkInterface.SignalStrength.Strength
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("SignalStrength=" & SignalStrength.ToString)
        ' The next two blocks only log details at CASE_EXT level; the decision to stop is taken
        ' after them.
        If SignalStrength = OpenNETCF.Net.NetworkInformation.StrengthType.NoSignal Then
            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                objclsLog.WriteLog("IsAccessPointFound:: adapter_WirelessZeroConfigNetworkInterface.SignalStrength.Strength = OpenNETCF.Net.NetworkInformation.StrengthType.NoSignal")
                If adapter_WirelessZeroConfigNetworkInterface.AssociatedAccessPoint IsNot Nothing Then objclsLog.WriteLog("IsAccessPointFound:: AssociatedAccessPoint with no signal = " & adapter_WirelessZeroConfigNetworkInterface.AssociatedAccessPoint)
            End If
        End If
        If SignalStrength = OpenNETCF.Net.NetworkInformation.StrengthType.NotAWirelessAdapter Then
            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                objclsLog.WriteLog("IsAccessPointFound:: adapter_WirelessZeroConfigNetworkInterface.SignalStrength.Strength = OpenNETCF.Net.NetworkInformation.StrengthType.NotAWirelessAdapter")
                If adapter_WirelessZeroConfigNetworkInterface.AssociatedAccessPoint IsNot Nothing Then objclsLog.WriteLog("IsAccessPointFound:: AssociatedAccessPoint with NotAWirelessAdapter = " & adapter_WirelessZeroConfigNetworkInterface.AssociatedAccessPoint)
            End If
        End If
        If SignalStrength = OpenNETCF.Net.NetworkInformation.StrengthType.NoSignal Or SignalStrength = OpenNETCF.Net.NetworkInformation.StrengthType.NotAWirelessAdapter Then
            If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: IsAccessPointFound")
            Return False
        End If

        If adapter_WirelessZeroConfigNetworkInterface.AssociatedAccessPoint Is Nothing Then
            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then objclsLog.WriteLog("IsAccessPointFound:: AssociatedAccessPoint Is Nothing")
            If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: IsAccessPointFound")
            Return False
        Else
            If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("adapter_WirelessZeroConfigNetworkInterface.AssociatedAccessPoint Is not Nothing")
        End If


        ' This exit skips the end-of-function trace that the other early returns write.
        If Not IsAccessPointDefined(adapter_WirelessZeroConfigNetworkInterface.AssociatedAccessPoint) Then
            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then objclsLog.WriteLog("IsAccessPointFound:: IsAccessPointDefined(adapter_WirelessZeroConfigNetworkInterface.AssociatedAccessPoint = False)")
            Return False
        End If

        iCount = 1
        iCount = 2
        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then objclsLog.WriteLog("IsAccessPointFound:: ok")

        If Not FlagConnectNew Then
            Return True
        End If

        ' The associated access point is read again, this time through the nearby list's
        ' associated adapter, and must also be an active definition.
        Dim strAPName As String = adapter_WirelessZeroConfigNetworkInterface.NearbyAccessPoints.AssociatedAdapter.AssociatedAccessPoint

        If Not IsAccessPointDefined(strAPName) Then
            'No connection for new access point
            Return False
        End If

        If Not (strAPName = "") Then
            ' try to get mac address of access point
            For Each MyAP As AccessPoint In adapter_WirelessZeroConfigNetworkInterface.NearbyAccessPoints

                If MyAP.Name = strAPName Then
                    ' The MAC string is built from the adapter's own physical address, not from
                    ' MyAP. Any address with at least one byte counts, so a name match is normally
                    ' what decides this.
                    If Not (MacString(adapter_WirelessZeroConfigNetworkInterface.GetPhysicalAddress.GetAddressBytes) = "") Then
                        ' Access point found
                        FlagConnectNew = False
                        APName = strAPName
                        Return True
                    End If
                End If
            Next
        End If

        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: IsAccessPointFound")
        ' The method also returns True when no nearby access point matched the name;
        ' FlagConnectNew then stays set for a later call.
        Return True
    End Function

    ''' <summary>
    ''' Repeats the new-connection part of IsAccessPointFound without the signal and association
    ''' checks. It returns False only when the associated access point is not an active definition.
    ''' It needs adapter_WirelessZeroConfigNetworkInterface to be set, because that field is read
    ''' without a Nothing check.
    ''' </summary>
    Private Function CheckValidMacAddress() As Boolean
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: CheckValidMacAddress")

        If Not FlagConnectNew Then
            ' No new connection of access point
            Return True
        End If

        Dim strAPName As String = adapter_WirelessZeroConfigNetworkInterface.NearbyAccessPoints.AssociatedAdapter.AssociatedAccessPoint

        If Not IsAccessPointDefined(strAPName) Then
            'No connection for new access point
            Return False
        End If

        If Not (strAPName = "") Then
            ' try to get mac address of access point
            For Each MyAP As AccessPoint In adapter_WirelessZeroConfigNetworkInterface.NearbyAccessPoints

                If MyAP.Name = strAPName Then
                    If Not (MacString(adapter_WirelessZeroConfigNetworkInterface.GetPhysicalAddress.GetAddressBytes) = "") Then
                        ' Access point found
                        FlagConnectNew = False
                        APName = strAPName
                        Return True
                    End If
                End If
            Next
        End If

        Return True
    End Function

    Private Function IsAdapterConnected() As Boolean
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: IsAdapterConnected")
        If adapter_WirelessZeroConfigNetworkInterface.CurrentIpAddress.ToString = "0.0.0.0" Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns False only when the gateway list is read successfully and is empty. An exception
    ''' while reading it counts as connected.
    ''' </summary>
    Private Function IsAdapterConnectedWithGateway() As Boolean
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: IsAdapterConnectedWithGateway")
        Try
            If adapter_WirelessZeroConfigNetworkInterface.GetIPProperties.GatewayAddresses.Count = 0 Then Return False
        Catch ex As Exception
            Return True
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Scans NWdefs for any definition with this SSID and activeProfile set. When SSIDs are
    ''' duplicated, one active entry is enough. An empty NWdefs, or an SSID with only inactive
    ''' entries, gives False.
    ''' </summary>
    Private Function IsAccessPointDefined(ByVal APNamePara As String) As Boolean
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: IsAccessPointDefined")
        For Each myAP As clsNetworkDefinition In NWdefs
            'For AP to be found, it needs to be activated in the setup
            If (myAP.SSID = APNamePara) And myAP.activeProfile = True Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Formats the first six bytes as two-digit uppercase hex joined by dashes, and ignores any
    ''' later bytes. For example, bytes 10, 255 and 0 give "0A-FF-00", because Hex(10) = "A" is
    ''' padded to "0A". An empty array gives "".
    ''' </summary>
    Private Function MacString(ByVal mac() As Byte) As String
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: MacString")
        Dim sresult As String = ""
        Dim scurr As String
        Dim i As Integer = 0
        For Each mm As Byte In mac
            If i < 6 Then
                If sresult.Length > 0 Then sresult &= "-"
                scurr = Hex(mm)
                If scurr.Length = 0 Then
                    scurr = "00"
                ElseIf scurr.Length = 1 Then
                    scurr = "0" & scurr
                End If
                sresult &= scurr
            End If
            i += 1
        Next
        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***End function: MacString")
        Return sresult
    End Function

    ''' <summary>
    ''' Returns the nearby AccessPoint object whose Name equals the associated access point name. It
    ''' returns Nothing when IsAccessPointFound fails or when the name is not in the nearby list. It
    ''' inherits the FlagConnectNew and APName side effects of IsAccessPointFound.
    ''' </summary>
    Private Function AssociatedAccessPoint() As AccessPoint

        If Wifi.obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then Wifi.obj.objclsLog.WriteLog("***Start function: AssociatedAccessPoint")
        If IsAccessPointFound() Then
            For Each MyAP As AccessPoint In adapter_WirelessZeroConfigNetworkInterface.NearbyAccessPoints
                If MyAP.Name = adapter_WirelessZeroConfigNetworkInterface.AssociatedAccessPoint Then
                    Return MyAP
                End If
            Next
        End If

        Return Nothing
    End Function
#End Region

    ''' <summary>
    ''' The timer is stopped while the ping runs, so slow sends cannot stack up ticks. It is
    ''' switched back on even after an exception, because the call is wrapped in Try.
    ''' </summary>
    Private Sub TimerPing_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerPing.Tick
        TimerPing.Enabled = False
        Try
            OnTimerPing()
        Catch ex As Exception
        End Try
        TimerPing.Enabled = True
    End Sub

    Private Sub OnTimerPing()
        PingRouterSend()
    End Sub

    ''' <summary>
    ''' A TimerPingInMilliSeconds of 0 turns pinging off: enable and disable requests are then
    ''' ignored and the timer keeps its current state.
    ''' </summary>
    Private Sub TimerPingEnable(ByVal boEnable As Boolean)
        If objclsWifiSettings.TimerPingInMilliSeconds = 0 Then
            Exit Sub
        End If
        TimerPing.Enabled = boEnable
    End Sub

    ''' <summary>
    ''' Passes each tick straight to OnTimer1, without the stop and restart guard used for
    ''' TimerPing.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        OnTimer1()
    End Sub


End Class
