' Manages the Wifi form's list of network definitions and the wireless adapter behind it. Button
' handlers activate, deactivate, delete or reorder entries of NWdefs, then redraw the list with
' UpdateNWList and save it with WriteToXML. The New, Edit and Details buttons open frmParam and
' frmDetails, and their Event_Done events bring this form forward and redraw the list again.
' UpdateAdapter finds the internal wireless adapter and stores it in
' adapter_WirelessZeroConfigNetworkInterface, which the details view reads and both preferred-list
' routines test for Nothing before use. UpdatePreferredList keeps the adapter's preferred networks
' in step with the active entries of NWdefs, and rebuilds them only when its remembered copy no
' longer matches.
Imports System.Threading
Imports OpenNETCF.Net.NetworkInformation
Imports System.Net


Imports Pronto

Imports System.Collections

Partial Public Class Wifi
    Inherits System.Windows.Forms.Form

#Region " Network List "


#End Region

#Region " NW Functions"

    ''' <summary>
    ''' Fills the text boxes and lists of frmDetails from the current adapter, and from the access
    ''' point it is associated with, then shows that form.
    ''' </summary>
    Private Sub BT_Details_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Details.Click

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: BT_Details_Click")
        End If

        Dim AP As AccessPoint
        Dim flagConnected As Boolean = True

        ' The signal, IP, subnet and MAC lines are outside any Try, so an exception here ends the
        ' handler before frmDetails is shown, for example when no adapter was found.
        frmDetails.TB_Signal.Text = adapter_WirelessZeroConfigNetworkInterface.SignalStrength.Decibels.ToString & strings.txt_SignalStrength_Decibels & "(" & GetShowString_SignalStrength(adapter_WirelessZeroConfigNetworkInterface.SignalStrength.Strength) & ")"

        If flagConnected Then
            frmDetails.TB_IP.Text = adapter_WirelessZeroConfigNetworkInterface.CurrentIpAddress.ToString
        Else
            frmDetails.TB_IP.Text = ""
        End If

        If flagConnected Then
            frmDetails.TB_Subnet.Text = adapter_WirelessZeroConfigNetworkInterface.CurrentSubnetMask.ToString
        Else
            frmDetails.TB_Subnet.Text = ""
        End If

        frmDetails.TB_MacPronto.Text = MacString(adapter_WirelessZeroConfigNetworkInterface.GetPhysicalAddress.GetAddressBytes)

        Try
            ' Each list is cleared before it is filled, so a failure part-way through an
            ' enumeration leaves a partial list, and the empty Catch hides it.
            frmDetails.LB_DHCP.Items.Clear()
            If flagConnected Then
                Dim tempadr As IPAddress
                For Each tempadr In adapter_WirelessZeroConfigNetworkInterface.GetIPProperties.DhcpServerAddresses ' DHCP server address
                    frmDetails.LB_DHCP.Items.Add(tempadr.ToString)
                Next
            Else
                frmDetails.LB_DHCP.Items.Add("")
            End If
        Catch ex As Exception
        End Try

        Try
            frmDetails.LB_Gateway.Items.Clear()
            If flagConnected Then
                Dim gwip As GatewayIPAddressInformation
                For Each gwip In adapter_WirelessZeroConfigNetworkInterface.GetIPProperties.GatewayAddresses ' Gateway
                    frmDetails.LB_Gateway.Items.Add(gwip.Address.ToString)
                Next
            Else
                frmDetails.LB_Gateway.Items.Add("")
            End If
        Catch ex As Exception
        End Try

        Try
            frmDetails.LB_WinsServers.Items.Clear()
            If flagConnected Then
                Dim tempadr As IPAddress
                For Each tempadr In adapter_WirelessZeroConfigNetworkInterface.GetIPProperties.WinsServersAddresses
                    frmDetails.LB_WinsServers.Items.Add(tempadr.ToString)
                Next
            Else
                frmDetails.LB_WinsServers.Items.Add("")
            End If
        Catch ex As Exception
        End Try

        ' Each remaining field has its own Try, so a property that throws leaves only that one
        ' text box unchanged and the others are still filled.
        Try
            frmDetails.TB_Speed.Text = CType(adapter_WirelessZeroConfigNetworkInterface.Speed, String)
        Catch ex As Exception
        End Try
        Try
            frmDetails.TB_RadioFrequency.Text = CStr(adapter_WirelessZeroConfigNetworkInterface.RadioConfiguration.Frequency)
        Catch ex As Exception
        End Try
        Try
            frmDetails.TB_BytesReceived.Text = CStr(adapter_WirelessZeroConfigNetworkInterface.GetIPv4Statistics.BytesReceived)
        Catch ex As Exception
        End Try
        Try
            frmDetails.TB_BytesSent.Text = CStr(adapter_WirelessZeroConfigNetworkInterface.GetIPv4Statistics.BytesSent)
        Catch ex As Exception
        End Try
        Try
            frmDetails.TB_IncomingPacketsWithErrors.Text = CStr(adapter_WirelessZeroConfigNetworkInterface.GetIPv4Statistics.IncomingPacketsWithErrors)
        Catch ex As Exception
        End Try
        Try
            frmDetails.TB_OutputQueueLength.Text = CStr(adapter_WirelessZeroConfigNetworkInterface.GetIPv4Statistics.OutputQueueLength)
        Catch ex As Exception
        End Try
        Try
            frmDetails.TB_DHCPLeaseObtained.Text = Pronto.DateTime.Date2Str(adapter_WirelessZeroConfigNetworkInterface.DhcpLeaseObtained) & " " & Pronto.DateTime.Time2HMSStr(adapter_WirelessZeroConfigNetworkInterface.DhcpLeaseObtained)
        Catch ex As Exception
        End Try
        Try
            frmDetails.TB_DHCPLeaseExpires.Text = Pronto.DateTime.Date2Str(adapter_WirelessZeroConfigNetworkInterface.DhcpLeaseExpires) & " " & Pronto.DateTime.Time2HMSStr(adapter_WirelessZeroConfigNetworkInterface.DhcpLeaseExpires)
        Catch ex As Exception
        End Try
        ' When AssociatedAccessPoint returns Nothing, the access-point MAC and channel are blanked
        ' so that no values remain from an earlier call.
        AP = AssociatedAccessPoint()
        If Not AP Is Nothing Then
            frmDetails.TB_MacSrv.Text = MacString(AP.PhysicalAddress.GetAddressBytes)
            frmDetails.TB_Channel.Text = CType(AP.Channel, String)
        Else
            frmDetails.TB_MacSrv.Text = ""
            frmDetails.TB_Channel.Text = ""
        End If
        TB_Status.Focus()
        frmDetails.Show()
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: BT_Details_Click")
        End If
    End Sub


    Private Sub OnEvent_frmDetailsEvent_Done() Handles frmDetails.Event_Done
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: OnEvent_frmDetailsEvent_Done")
        End If

        ' frmDetails is done, so this form returns to the front and the list is rebuilt from
        ' NWdefs.
        BringToFront()
        UpdateNWList()

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: OnEvent_frmDetailsEvent_Done")
        End If

    End Sub

    Private Sub LB_NWDefinitions_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LB_NWDefinitions.SelectedIndexChanged

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: LB_NWDefinitions_SelectedIndexChanged")
        End If

        ' While FlagInitNWList is set, selection changes are ignored, so iNWdefs and the button
        ' states keep their values.
        If FlagInitNWList = False Then
            iNWdefs = LB_NWDefinitions.SelectedIndex
            UpdateBTVisibility()
        End If

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: LB_NWDefinitions_SelectedIndexChanged")
        End If

    End Sub

    Private Sub BT_New_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_New.Click

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: BT_New_Click")
        End If

        LB_NWDefinitions.Focus()
        ' No definition is passed for a new entry; the list is refreshed later in
        ' OnEvent_frmParamEvent_Done, not here.
        frmParam.Show(Edit_NWDef.enCallType.Wifi_New, Nothing, False)

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: BT_New_Click")
        End If

    End Sub

    Private Sub BT_Edit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Edit.Click

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: BT_Edit_Click")
        End If

        LB_NWDefinitions.Focus()
        ' iNWdefs must be a valid index into NWdefs; the selected definition object itself is
        ' handed to the editor.
        frmParam.Show(Edit_NWDef.enCallType.Wifi_Edit, NWdefs(iNWdefs), False)

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: BT_Edit_Click")
        End If

    End Sub

    Private Sub OnEvent_frmParamEvent_Done() Handles frmParam.Event_Done
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: OnEvent_frmParamEvent_Done")
        End If

        ' The editor has closed, so this form returns to the front and the list is rebuilt.
        BringToFront()
        UpdateNWList()

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: OnEvent_frmParamEvent_Done")
        End If

    End Sub

    Private Sub BT_Deactivate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Deactivate.Click
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: BT_Deactivate_Click")
        End If

        Dim actnw As clsNetworkDefinition
        Dim i As Integer = 0, j As Integer = 0

        ' j ends as the index of the last entry in the leading run of active entries, or 0 if the
        ' first entry is inactive. Example: with [A active, B active, C active, D inactive] and A
        ' selected, j = 2; removing A gives [B, C, D], and inserting at 2 gives [B, C, A, D], so A
        ' becomes the first inactive entry.
        For Each actnw In NWdefs           'search for first entry that is not activated

            If Not actnw.activeProfile Then Exit For

            j = i
            i += 1

        Next
        actnw = NWdefs(iNWdefs)
        actnw.activeProfile = False
        ' Removing first and then inserting at j places the entry directly after the remaining
        ' active entries. Because the selected entry is itself in the counted run, j is already
        ' one less than that run's length.
        NWdefs.Remove(actnw)
        NWdefs.Insert(j, actnw)

        ' The selection follows the moved entry, and the new order is saved only after the list
        ' has been redrawn.
        iNWdefs = j
        UpdateNWList()
        WriteToXML()
        LB_NWDefinitions.Focus()

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: BT_Deactivate_Click")
        End If

    End Sub

    Private Sub BT_Activate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Activate.Click
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: BT_Activate_Click")
        End If

        Dim actnw As clsNetworkDefinition
        ' The activated entry moves to index 0. This keeps active entries at the head of NWdefs,
        ' which the comparison in UpdatePreferredList walks until it meets the first inactive
        ' entry.
        actnw = NWdefs(iNWdefs)
        actnw.activeProfile = True
        NWdefs.Remove(actnw)
        NWdefs.Insert(0, actnw)

        iNWdefs = 0
        UpdateNWList()
        WriteToXML()
        LB_NWDefinitions.Focus()

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: BT_Activate_Click")
        End If

    End Sub


    Private Sub BT_Delete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Delete.Click
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: BT_Delete_Click")
        End If

        Dim actnw As clsNetworkDefinition
        ' The selected entry is removed, and the list is redrawn and saved; the adapter's
        ' preferred networks are not changed here.
        actnw = NWdefs(iNWdefs)
        NWdefs.Remove(actnw)

        UpdateNWList()
        WriteToXML()
        LB_NWDefinitions.Focus()

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: BT_Delete_Click")
        End If

    End Sub

    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: BT_OK_Click")
        End If

        ' Hide keeps the form instance, so NWdefs, the selection and the adapter reference are
        ' still there the next time it is shown.
        Hide()

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: BT_OK_Click")
        End If

    End Sub

#End Region


#Region " Adapter Functions"




    ''' <summary>
    ''' Searches the network interfaces for the internal wireless adapter and stores it in
    ''' adapter_WirelessZeroConfigNetworkInterface, with a short retry loop for the case described
    ''' below.
    ''' </summary>
    Friend Sub UpdateAdapter()
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: UpdateAdapter")
        End If

        'Search WirelessZeroConfigNetworkInterface with Type ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER_TYP.INTERNWLANADAPTER 
        Dim bGetAllNetworkInterfaces_faild As Boolean = False
        Try
            ' The field is cleared first, so when no adapter is found, or an exception is caught,
            ' callers see Nothing rather than an old adapter.
            adapter_WirelessZeroConfigNetworkInterface = Nothing

            Dim tmpNetworkInterfaces As INetworkInterface()

            Try
                tmpNetworkInterfaces = NetworkInterface.GetAllNetworkInterfaces
            Catch ex As Exception
                'not released yet,
                bGetAllNetworkInterfaces_faild = True
            End Try
            Dim bFoundWirelessZeroConfigNetworkInterface As Boolean = False
            If Not bGetAllNetworkInterfaces_faild Then
                For Each NetworkInterface As INetworkInterface In tmpNetworkInterfaces
                    If Not NetworkInterface Is Nothing Then
                        ' The first pass accepts only an internal adapter that is already a
                        ' WirelessZeroConfigNetworkInterface. If the internal adapter is seen in
                        ' another form, the second pass re-enumerates up to five times, waiting
                        ' 200 ms before each.
                        Dim ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER As ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER_TYP = IsInternalWLANAdapterWirelessZeroConfigNetworkInterface(NetworkInterface)
                        If ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER = ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER_TYP.INTERNWLANADAPTER Then
                            adapter_WirelessZeroConfigNetworkInterface = CType(NetworkInterface, WirelessZeroConfigNetworkInterface)
                            ' Returning here on success also skips the end-of-function log line.
                            Exit Sub
                        ElseIf ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER = ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER_TYP.INTERNWLANADAPTER_NOT_WIRELESS_ZEROCONFIG_ERROR Then
                            bFoundWirelessZeroConfigNetworkInterface = True
                        End If
                    End If

                Next
            End If

            If bFoundWirelessZeroConfigNetworkInterface Then
                ' The sleeps add up to at most one second. A try whose enumeration throws is
                ' skipped and the next one follows, and if every try fails the adapter stays
                ' Nothing.
                For i As Integer = 0 To 4
                    Threading.Thread.Sleep(200)
                    bGetAllNetworkInterfaces_faild = False
                    Try
                        tmpNetworkInterfaces = NetworkInterface.GetAllNetworkInterfaces
                    Catch ex As Exception
                        'not released yet,
                        bGetAllNetworkInterfaces_faild = True
                    End Try
                    If Not bGetAllNetworkInterfaces_faild Then
                        For Each NetworkInterface As INetworkInterface In tmpNetworkInterfaces
                            If Not NetworkInterface Is Nothing Then
                                ' In the retry loop IsInternalWLANAdapter alone decides, and the
                                ' result is cast directly; if the cast throws, the outer Catch
                                ' ends the search with the adapter still Nothing.
                                If (IsInternalWLANAdapter(NetworkInterface)) Then
                                    adapter_WirelessZeroConfigNetworkInterface = CType(NetworkInterface, WirelessZeroConfigNetworkInterface)
                                    Exit Sub
                                End If
                            End If
                        Next
                    End If
                Next
            End If

        Catch ex As Exception
        End Try
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: UpdateAdapter")
        End If

    End Sub
    ''' <summary>
    ''' Removes every preferred network from the adapter by name, and does nothing when no adapter
    ''' is set. NWPref in UpdatePreferredList is not reset here.
    ''' </summary>
    Public Sub ClearPrefferredList()
        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: ClearPrefferredList")
        End If

        Try
            If Not adapter_WirelessZeroConfigNetworkInterface Is Nothing Then
                Dim ap As AccessPoint
                Dim flagGetListError As Boolean = False

                For Each ap In adapter_WirelessZeroConfigNetworkInterface.PreferredAccessPoints
                    Try
                        ' Each removal has its own Try, so a name that cannot be removed does not
                        ' stop the removal of the others.
                        adapter_WirelessZeroConfigNetworkInterface.RemovePreferredNetwork(ap.Name)
                    Catch ex As Exception
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: ClearPrefferredList")
        End If

    End Sub



    ''' <summary>
    ''' Makes the adapter's preferred networks match the active entries of NWdefs. It first compares
    ''' them with NWPref, a copy of what was last added; only when they differ, or when
    ''' m_FlagClearPreferred is already set, does it remove all preferred networks and add every
    ''' active entry again.
    ''' </summary>
    Public Sub UpdatePreferredList(ByVal boIsSwitchOn As Boolean)

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***Start function: UpdatePreferredList")
        End If


        ' Static, so NWPref keeps its contents between calls on the same form instance and acts as
        ' the record of the last successful rebuild.
        Static NWPref As New Generic.List(Of clsNetworkDefinition)

        ' Returning here when there is no adapter skips both end log lines, and NWPref stays as it
        ' was.
        If adapter_WirelessZeroConfigNetworkInterface Is Nothing Then Exit Sub ' nothing to do without adapter

        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then objclsLog.WriteLog("UpdatePreferredList: BEGIN ")

        Dim DefaultAP As clsNetworkDefinition
        Dim Change As Boolean = False
        Dim counter As Integer = 0
        Dim prio As Integer = 1

        If m_FlagClearPreferred = False Then   'some changes set FlagClearPreferred = true
            ' The walk compares the leading run of active entries with NWPref at the same index.
            ' Example: NWPref = [A, B] and NWdefs = [A, B, C inactive] gives counter 2 with no
            ' mismatch; if C were active, counter 2 is not below NWPref.Count, so a rebuild is
            ' flagged.
            While (counter < NWdefs.Count) AndAlso NWdefs(counter).activeProfile
                DefaultAP = NWdefs(counter)
                If (counter < NWPref.Count) AndAlso DefaultAP.IsEqual(NWPref(counter)) Then
                Else
                    m_FlagClearPreferred = True
                    Exit While
                End If
                counter += 1

            End While

            ' This catches the case where NWPref is longer than the active run. Example: NWPref =
            ' [A, B] and NWdefs = [A, C inactive] stop at counter 1, and 2 <> 1 forces a rebuild.
            If NWPref.Count <> counter Then    'one network was deleted out of the empty list
                m_FlagClearPreferred = True
            End If

        End If

        If m_FlagClearPreferred Then

            ' new selection

            Dim strWepKey As String
            Dim ap As AccessPoint
            ' APName is cleared and FlagConnectNew is set for every rebuild, and NWPref is emptied
            ' so that it will hold only the entries added below.
            APName = ""
            FlagConnectNew = True

            NWPref.Clear()

            ' Removal errors are swallowed per name, and the next loop logs any names that are
            ' still listed afterwards.
            For Each ap In adapter_WirelessZeroConfigNetworkInterface.PreferredAccessPoints

                Try
                    If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then objclsLog.WriteLog("UpdatePreferredList: RemovePreferredNetwork  AP Name = " & ap.Name)
                    adapter_WirelessZeroConfigNetworkInterface.RemovePreferredNetwork(ap.Name)

                Catch ex As Exception

                End Try

            Next

            For Each ap In adapter_WirelessZeroConfigNetworkInterface.PreferredAccessPoints


                Try
                    If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then objclsLog.WriteLog("UpdatePreferredList: not working RemovePreferredNetwork  AP Name = " & ap.Name)
                Catch ex As Exception

                End Try

            Next


            ' boIsSwitchOn only chooses the wait here: a fixed 300 ms, or the configured start-up
            ' delay when the WLAN is being switched on.
            If Not boIsSwitchOn Then
                'The code crashes sometimes if it is started to close to the "SwitchOff". "Thread.Sleep(300)" does not solve the problem, but the customer have to wait 0,3 seconds. So its ok.
                Threading.Thread.Sleep(300)
            Else
                'If the WLAN automatically activated on start the time two start WLAN is to low. After the reboot it can crash to. In may customers env it crash only once of 200, because only when DHCP is needed.

                Threading.Thread.Sleep(objclsWifiSettings.SleepingOnWLANStartAfterRemovePreferredNetworksInMilliSeconds)

                If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then objclsLog.WriteLog("UpdatePreferredList: done SleepingOnWLANStartAfterRemovePreferredNetworksInMilliSeconds = " & objclsWifiSettings.SleepingOnWLANStartAfterRemovePreferredNetworksInMilliSeconds.ToString)
            End If

            ' The flag is reset so that PrepareAutomaticEncryptionModeSearch is tried again for
            ' each active entry until one of them turns the search on. After that, later entries
            ' in this rebuild skip it.
            m_boAutomaticEncryptionModeSearchActive = False

            counter = NWdefs.Count - 1
            strWepKey = ""
            ' Active entries are added from the end of NWdefs, so NWdefs(0) is added last. prio
            ' stays 1 for every call.
            While (counter >= 0) ' first was last because of prioritiy
                If NWdefs(counter).activeProfile Then

                    DefaultAP = NWdefs(counter)
                    strWepKey = DefaultAP.Key
                    Dim boAdded As Boolean
                    Try
                        If m_boAutomaticEncryptionModeSearchActive = False Then
                            ' Enable searching for right enrcryption
                            PrepareAutomaticEncryptionModeSearch(DefaultAP)
                            If m_boAutomaticEncryptionModeSearchActive Then
                                If m_enAutomaticEncryptionModeCurrentType = ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode Then
                                    Dim boEndSearchForValidWEPkey As Boolean = False
                                    frmParam.GetValidWEPkey(strWepKey, boEndSearchForValidWEPkey)
                                End If
                            End If
                        End If


                    Catch ex As Exception
                    End Try

                    Try
                        ' The key is logged only as *** when it is not empty, and the SSID is
                        ' framed by markers so that leading or trailing spaces can be seen.
                        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then objclsLog.WriteLog("UpdatePreferredList: AddPreferredNetwork PARAM : SSID = XXX__" & DefaultAP.SSID & "__XXX InfrastructureMode = " & DefaultAP.boInfrastructureMode.ToString & " Key = " & If(String.IsNullOrEmpty(strWepKey), "", "***") & " Authentication = " & DefaultAP.Authentication.ToString & " Encryption = " & DefaultAP.Encr.ToString & " 8021x = " & DefaultAP.EAAPParameters.Enable8021x.ToString & " EAP Type = " & DefaultAP.EAAPParameters.EapType.ToString)
                    Catch ex As Exception
                    End Try
                    Try
                        ' An exception from AddPreferredNetwork counts the same as a False result.
                        boAdded = adapter_WirelessZeroConfigNetworkInterface.AddPreferredNetwork(DefaultAP.SSID, DefaultAP.boInfrastructureMode, strWepKey, prio, DefaultAP.Authentication, DefaultAP.Encr, DefaultAP.EAAPParameters)
                    Catch ex As Exception
                        boAdded = False
                    End Try
                    Try
                        If Not boAdded Then
                            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then objclsLog.WriteLog("UpdatePreferredList: AddPreferredNetwork error ")
                        End If
                    Catch ex As Exception
                    End Try

                    If boAdded Then
                        ' A clone is stored, so later edits to the object in NWdefs show up as
                        ' differences in the next comparison. Inserting at 0 while walking
                        ' backwards leaves NWPref in the same order as NWdefs.
                        NWPref.Insert(0, DefaultAP.clone)
                    Else
                        ' A failed entry is deactivated and moved to the end, and the selection
                        ' follows it. Moving it is safe during the backward walk, because entries
                        ' below counter keep their indices and the ones that shift down have
                        ' already been handled. It is also left out of NWPref, so the next
                        ' comparison still matches.
                        NWdefs(counter).activeProfile = False
                        NWdefs.Remove(DefaultAP)
                        NWdefs.Add(DefaultAP)
                        iNWdefs = NWdefs.Count - 1
                        Change = True
                    End If
                    ' Each added or failed active entry is followed by a 200 ms pause before the
                    ' next one is handled.
                    System.Threading.Thread.Sleep(200)
                End If
                counter -= 1
            End While
            ' The flag is cleared only after a full rebuild, so a flag set by other code always
            ' leads to exactly one rebuild on the next call.
            m_FlagClearPreferred = False
        End If

        Try
            ' At the CASE_EXT level both lists are logged with numbers starting at 1, so NWdefs
            ' and NWPref can be compared in the log.
            If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then
                objclsLog.WriteLog("UpdatePreferredList: NWdefs List Start: ")
                counter = 1
                For Each nwDef As clsNetworkDefinition In NWdefs
                    Try
                        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then objclsLog.WriteLog(counter.ToString & " " & nwDef.SSID)
                    Catch ex As Exception
                    End Try
                    counter += 1
                Next
                objclsLog.WriteLog("UpdatePreferredList: NWpref List Start: ")
                counter = 1
                For Each prefDef As clsNetworkDefinition In NWPref
                    Try
                        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.CASE_EXT Then objclsLog.WriteLog(counter.ToString & " " & prefDef.SSID)
                    Catch ex As Exception
                    End Try
                    counter += 1
                Next
            End If
        Catch ex As Exception
        End Try

        ' The list is redrawn only when an entry was deactivated and moved because it could not be
        ' added.
        If Change Then
            UpdateNWList()
        End If

        If objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.BASIC Then objclsLog.WriteLog("UpdatePreferredList: END ")

        If obj.objclsWifiSettings.intWriteLog >= ENUM_LOGLEVEL_TYP.ALL Then
            obj.objclsLog.WriteLog("***End function: UpdatePreferredList")
        End If

    End Sub

#End Region

End Class
