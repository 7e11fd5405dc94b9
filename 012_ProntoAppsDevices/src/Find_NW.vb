' Lists the Wi-Fi access points visible to the wireless adapter and lets the user pick one to
' prefill a network definition. When the form is shown, it reads the shared connection status in
' obj, and if the device is connected or partly connected it asks whether to stop that connection
' before scanning. If the user agrees, it clears the preferred list and sets a flag. When the form
' is later deactivated, that flag causes the preferred list to be restored. Choosing an entry
' copies the access point's security and mode settings into a clsNetworkDefinition and hands it to
' obj.frmParam.
Imports ProntoAppsDevices.Wifi
Imports OpenNETCF.Net.NetworkInformation
Imports Pronto
Imports Pronto.StandardDialogs

Public Class Find_NW

    ''' <summary>
    ''' Wraps an access point so the list box shows the ToString text, while the selected item still
    ''' carries the AccessPoint object for BT_UseThis_Click.
    ''' </summary>
    Public Class clsAccessPointDisplay
        Public ap As OpenNETCF.Net.NetworkInformation.AccessPoint
        Public Sub New(ByVal apPara As OpenNETCF.Net.NetworkInformation.AccessPoint)
            ap = apPara
        End Sub
        ''' <summary>
        ''' Builds text in the form "name decibels unit (strength text)". An open network with WEP
        ''' disabled also gets the open-network suffix. If reading a property throws, the text falls
        ''' back to the name alone, and if that fails too, to an empty string.
        ''' </summary>
        Public Overrides Function ToString() As String
            Try
                If ap.AuthenticationMode = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open AndAlso _
                ap.Privacy = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPDisabled Then
                    Return ap.Name & " " & ap.SignalStrength.Decibels.ToString & strings.txt_SignalStrength_Decibels & "(" & obj.GetShowString_SignalStrength(ap.SignalStrength.Strength) & ")" & strings.txt_AccessPointSearch_OpenWifiFound
                Else
                    Return ap.Name & " " & ap.SignalStrength.Decibels.ToString & strings.txt_SignalStrength_Decibels & "(" & obj.GetShowString_SignalStrength(ap.SignalStrength.Strength) & ")"
                End If
            Catch ex As Exception
                Try
                    Return ap.Name
                Catch ex1 As Exception
                    Return ""
                End Try
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Localizes the controls from Wifi.xml and binds the default and cancel buttons in MyNew.
    ''' </summary>
    Private WithEvents FormReader As Pronto.FormReader
    Public m_IsActive As Boolean = False
    Private IsInfo As Boolean = False
    ''' <summary>
    ''' True only after the user answered Yes to stopping the connection. It is reset on Show and
    ''' again in Deactivate once the preferred list has been restored.
    ''' </summary>
    Private m_boStopConnectionDuringAccessPointSearch As Boolean = False

    Public Sub New()
        InitializeComponent()
        MyNew()
    End Sub

    '################################
    '# MyNew
    '################################
    Public Sub MyNew()
        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Wifi.xml", Nothing)
            .SetDefaultButton(Me.BT_UseThis)
            .SetCancelButton(Me.BT_cancel)
        End With
    End Sub

    ''' <summary>
    ''' Clears the flag before the status check, so each showing starts by asking about the
    ''' connection again.
    ''' </summary>
    Public Overloads Sub Show()
        MyBase.Show()
        m_boStopConnectionDuringAccessPointSearch = False
        CheckConnetionSearchProblem()
    End Sub

    Private Sub Find_NW_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Me.m_IsActive = True
    End Sub
    ''' <summary>
    ''' Deactivate also fires when the form hides itself after Use This or Cancel. The flag is
    ''' cleared before the list is restored, so the restore happens once per stop.
    ''' </summary>
    Private Sub Find_NW_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        Try
            Me.m_IsActive = False

            'Wenn der Access-Point.Suchscreen geschlossen wird und der Connectionversuch wurde während der SSID-Suche unterbrochen 
            'dann starten wir den Verbindunsaufbau wieder neu und geben das Preferedlist wieder frei.
            If m_boStopConnectionDuringAccessPointSearch = True Then
                m_boStopConnectionDuringAccessPointSearch = False
                obj.m_FlagClearPreferred = True
                obj.UpdatePreferredList(False)
            End If

        Catch ex As Exception

        End Try
    End Sub


    '################################
    '# BT_Refresh.click
    '################################
    Private Sub BT_Refresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Refresh.Click
        ' While the connection has not been stopped, Refresh repeats the status check and may ask
        ' again. Once it has been stopped, Refresh scans directly.
        If Me.m_boStopConnectionDuringAccessPointSearch = False Then
            CheckConnetionSearchProblem()
        Else
            refresh_list()
        End If
    End Sub

    '################################
    '# BT_UseThis.click
    '################################
    Private Sub BT_UseThis_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_UseThis.Click
        Try
            ' With no selection, reading .ap fails and the outer Catch ends the handler without
            ' any action.
            Dim ap As OpenNETCF.Net.NetworkInformation.AccessPoint = DirectCast(LB_VisibleNW.SelectedItem, clsAccessPointDisplay).ap
            Dim nd As clsNetworkDefinition = New clsNetworkDefinition

            Dim optIM As OpenNETCF.Net.NetworkInformation.InfrastructureMode

            optIM = ap.InfrastructureMode
            Dim IsVaild As Boolean = False
            Try
                Dim IsVaild_8021X As Boolean
                Dim authmode As OpenNETCF.Net.NetworkInformation.AuthenticationMode
                ' These defaults (Open, WEP disabled, AutoUnknown, PEAP) remain if ap is Nothing.
                ' If a property read throws partway, only the values read before the failure are
                ' kept.
                Dim enuWEPStatus As OpenNETCF.Net.NetworkInformation.WEPStatus = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPDisabled
                authmode = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open

                Dim enuInfrastructureMode As OpenNETCF.Net.NetworkInformation.InfrastructureMode = OpenNETCF.Net.NetworkInformation.InfrastructureMode.AutoUnknown

                IsVaild_8021X = False
                Dim enuEapType As OpenNETCF.Net.NetworkInformation.EAPType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP
                Try
                    If ap Is Nothing = False Then
                        authmode = ap.AuthenticationMode
                        enuWEPStatus = ap.Privacy
                        enuInfrastructureMode = ap.InfrastructureMode


                        ' Turns on 802.1X for every WPA-family authentication mode.
                        IsVaild_8021X = Get_NotDetected_8021X(authmode)


                        ' Reached only when every property was read without an exception. This
                        ' value chooses between the Find_UseThis and Find_UseSSID calls below.
                        IsVaild = True
                    End If

                Catch ex As Exception
                End Try
                nd.Encr = enuWEPStatus
                nd.Authentication = authmode
                optIM = enuInfrastructureMode
                nd.EAAPParameters.Enable8021x = IsVaild_8021X

                If enuEapType = 0 Then
                    enuEapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP
                End If

                nd.EAAPParameters.EapType = enuEapType

                ' Only AdHoc maps to False; AutoUnknown and any other mode count as
                ' infrastructure.
                If optIM = OpenNETCF.Net.NetworkInformation.InfrastructureMode.AdHoc Then
                    nd.boInfrastructureMode = False
                Else
                    nd.boInfrastructureMode = True
                End If
            Catch ex As Exception
                IsVaild = False
            End Try


            ' The name is read outside the inner Try, so the SSID is filled in on both paths.
            nd.SSID = ap.Name
            If IsVaild = True Then
                'When logging in to a Access Point through Find_NW screen make sure that we have these settings - self healing
                ''Case Authentication: WPA2PSK; Encryption: AES, Check Box 802.x EAP ON
                ''Case Authentication: WPAPSK; Encryption: TKIP, Check Box 802.x EAP ON
                If nd.Authentication = AuthenticationMode.WPA2PSK AndAlso nd.Encr = WEPStatus.AESEnabled AndAlso nd.EAAPParameters.EapType = EAPType.PEAP Then
                    nd.EAAPParameters.Enable8021x = True
                ElseIf nd.Authentication = AuthenticationMode.WPAPSK AndAlso nd.Encr = WEPStatus.TKIPEnabled AndAlso nd.EAAPParameters.EapType = EAPType.PEAP Then
                    nd.EAAPParameters.Enable8021x = True
                End If
                ' Find_UseThis passes True with the full settings, while Find_UseSSID passes False
                ' and relies mainly on the SSID. Hiding the form then raises Deactivate, which may
                ' restore the preferred list.
                obj.frmParam.Show(Edit_NWDef.enCallType.Find_UseThis, nd, True)
                Me.Hide()
            Else
                obj.frmParam.Show(Edit_NWDef.enCallType.Find_UseSSID, nd, False)
                Me.Hide()
            End If
        Catch ex As Exception

        End Try
    End Sub

    '################################
    '# BT_cancel.click
    '################################
    Private Sub BT_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_cancel.Click
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Returns True for WPA, WPAPSK, WPA2 and WPA2PSK, and False for anything else. For example,
    ''' WPA2PSK gives True and Open gives False.
    ''' </summary>
    Public Function Get_NotDetected_8021X(ByVal enAuthModePara As AuthenticationMode) As Boolean
        Select Case enAuthModePara
            Case AuthenticationMode.WPA
                Get_NotDetected_8021X = True

            Case AuthenticationMode.WPAPSK
                Get_NotDetected_8021X = True

            Case AuthenticationMode.WPA2
                Get_NotDetected_8021X = True

            Case AuthenticationMode.WPA2PSK
                Get_NotDetected_8021X = True

            Case Else
                Get_NotDetected_8021X = False
        End Select
    End Function

    '################################################################################
    '# CheckConnetionSearchProblem
    '################################################################################
    Private Sub CheckConnetionSearchProblem()
        Try
            Dim IsConnected As Boolean = False

            ' CONNECTED, NO_GATEWAY and NO_IP all count as connected. Any other status starts the
            ' scan without asking.
            Select Case obj.m_enWLANConnectionStatus
                Case ENUM_WLANCONNECTIONSTATUS_TYP.CONNECTED
                    IsConnected = True
                Case ENUM_WLANCONNECTIONSTATUS_TYP.NO_GATEWAY
                    IsConnected = True
                Case ENUM_WLANCONNECTIONSTATUS_TYP.NO_IP
                    IsConnected = True
            End Select

            If IsConnected = False Then
                'Starte die Suche
                Call Me.refresh_list()
            Else
                Dim strMsgText As String
                ' The message box reports its answer through the
                ' MB_StopConnectionDuringAccessPointSearch callback, and No is the default button.
                strMsgText = strings.Msg_StopConnectionDuringAccessPointSearch

                'Anzeigen der Messagebox 
                StandardDialogs.MsgBox.Show(strMsgText, StandardDialogs.MsgBox.enButtons.YesNo, StandardDialogs.MsgBox.enDefaultBt.btNo, AddressOf MB_StopConnectionDuringAccessPointSearch)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Yes sets the flag and clears the preferred list so the connection stays stopped during the
    ''' scan. Every answer, including No, then starts the scan.
    ''' </summary>
    Private Sub MB_StopConnectionDuringAccessPointSearch(ByVal result As System.Windows.Forms.DialogResult)
        Try
            Select Case result
                Case DialogResult.Yes
                    m_boStopConnectionDuringAccessPointSearch = True  'Merken wir uns, damit wir beim Wieschließen die Connection starten können

                    obj.ClearPrefferredList()

            End Select

            'Starte die Suche
            Call Me.refresh_list()

        Catch ex As Exception

        End Try
    End Sub

    '################################
    '# refresh_list
    '################################
    Private Sub refresh_list()

        ' Clearing first means that, with no adapter, the list stays empty and Use This ends up
        ' disabled.
        LB_VisibleNW.Items.Clear()

        If Not adapter_WirelessZeroConfigNetworkInterface Is Nothing Then
            Dim apc As OpenNETCF.Net.NetworkInformation.AccessPointCollection = Nothing
            Dim i As Integer = 0
            ' The first pass reads the current list without refreshing. Later passes refresh and
            ' then read again, so i runs from 0 to 4, giving at most five reads and four
            ' refreshes. For example, if the list is empty at first but filled after one refresh,
            ' the loop exits with i = 1.
            Do
                If i > 0 Then
                    adapter_WirelessZeroConfigNetworkInterface.NearbyAccessPoints.Refresh()

                End If
                apc = adapter_WirelessZeroConfigNetworkInterface.NearbyAccessPoints
                If apc.Count > 0 Then Exit Do
                i = i + 1
            Loop While i <= 4
            For Each ap As AccessPoint In apc

                ' Entries reporting NoSignal are left out of the list.
                If ap.SignalStrength.Strength <> OpenNETCF.Net.NetworkInformation.StrengthType.NoSignal Then

                    LB_VisibleNW.Items.Add(New clsAccessPointDisplay(ap))

                End If
            Next
        End If

        If LB_VisibleNW.Items.Count > 0 Then
            Try
                ' Preselecting the first entry lets Use This work immediately.
                LB_VisibleNW.SelectedIndex = 0
            Catch ex As Exception

            End Try
        End If

        ' Use This is enabled only when an entry is selected, which covers the empty-list case.
        BT_UseThis.Enabled = LB_VisibleNW.SelectedIndex >= 0
        LB_VisibleNW.Focus()
    End Sub

End Class
