' Edits or creates one Wi-Fi network definition and stores it in the shared NWdefs list. The
' constructor localizes the form and fills four list boxes: a simple encryption list, and
' authentication, WEP-status and EAP-type lists whose items wrap OpenNETCF enum values. Show loads
' a clsNetworkDefinition into the controls, and OnOK builds a new definition from them, checks its
' key, and either saves it or first asks before overwriting an entry with the same SSID. Which
' controls are enabled depends on the automatic-search checkbox and on whether the last encryption
' entry ("extended") is selected. FlagEditSelected, set by Show and cleared on save or cancel,
' decides whether saving replaces the entry at iNWdefs or inserts at the top.
Imports System.Runtime.InteropServices
Imports Pronto
Imports Pronto.StandardDialogs
Imports System.IO


Partial Public Class Edit_NWDef


    ''' <summary>
    ''' List item that pairs an authentication mode with its display text; ToString returns the text
    ''' so the ListBox shows it, while Fill_LB_extended and Read_LB_extended match and read the enum
    ''' field.
    ''' </summary>
    Public Class clsAuthenticationModeDisplay

        Public strAuthentificationMode As String
        Public enAuthMode As OpenNETCF.Net.NetworkInformation.AuthenticationMode

        Sub New(ByVal enAuthModePara As OpenNETCF.Net.NetworkInformation.AuthenticationMode, ByVal strAuthentificationPara As String)
            strAuthentificationMode = strAuthentificationPara
            enAuthMode = enAuthModePara
        End Sub


        Public Overrides Function ToString() As String
            Return strAuthentificationMode
        End Function
    End Class

    ''' <summary>
    ''' List item for LB_WEPStat pairing a WEPStatus value with its text, used the same way as the
    ''' authentication item.
    ''' </summary>
    Public Class clsWEPStatusDisplay

        Public strWEPStatus As String
        Public enWEPStatus As OpenNETCF.Net.NetworkInformation.WEPStatus

        Sub New(ByVal enWEPStatusPara As OpenNETCF.Net.NetworkInformation.WEPStatus, ByVal strWEPStatusPara As String)
            strWEPStatus = strWEPStatusPara
            enWEPStatus = enWEPStatusPara
        End Sub

        Public Overrides Function ToString() As String
            Return strWEPStatus
        End Function
    End Class

    ''' <summary>
    ''' List item for LB_EAPType pairing an EAP type with its text, used the same way as the
    ''' authentication item.
    ''' </summary>
    Public Class clsEAPTypeDisplay

        Public strEAPType As String
        Public enEAPType As OpenNETCF.Net.NetworkInformation.EAPType

        Sub New(ByVal enEAPTypePara As OpenNETCF.Net.NetworkInformation.EAPType, ByVal strEAPTypePara As String)
            strEAPType = strEAPTypePara
            enEAPType = enEAPTypePara
        End Sub


        Public Overrides Function ToString() As String
            Return strEAPType
        End Function
    End Class

    ''' <summary>
    ''' Default display texts; MyNew passes an instance to LocalizeStrings, which may replace them
    ''' from Wifi.xml before any list item copies them.
    ''' </summary>
    Public Class Edit_NWDef_Strings

        Public txt_Modus_Open As String = "open"
        Public txt_Modus_WEP As String = "WEP"
        Public txt_Modus_WPA As String = "WPA"
        Public txt_Modus_WPA2 As String = "WPA2"
        Public txt_Modus_WPA_And_WPA2 As String = "WPA + WPA2"
        Public txt_Modus_Extended As String = "extended"


        ''' <summary>
        ''' Authentication, WEP-status and EAP texts default to the enum member names produced by
        ''' ToString.
        ''' </summary>
        Public txt_AuthenticationMode_Open As String = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open.ToString
        Public txt_AuthenticationMode_Shared As String = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Shared.ToString
        Public txt_AuthenticationMode_Autoswitch As String = OpenNETCF.Net.NetworkInformation.AuthenticationMode.AutoSwitch.ToString
        Public txt_AuthenticationMode_WPA As String = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA.ToString
        Public txt_AuthenticationMode_WPAPSK As String = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPAPSK.ToString
        Public txt_AuthenticationMode_WPAAdHoc As String = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPAAdHoc.ToString
        Public txt_AuthenticationMode_WPA2 As String = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2.ToString
        Public txt_AuthenticationMode_WPA2PSK As String = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2PSK.ToString

        Public txt_WEPStatus_WEPEnabled As String = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPEnabled.ToString
        Public txt_WEPStatus_WEPDisabled As String = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPDisabled.ToString
        Public txt_WEPStatus_WEPKeyAbsent As String = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPKeyAbsent.ToString
        Public txt_WEPStatus_WEPNotSupported As String = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPNotSupported.ToString
        Public txt_WEPStatus_TKIPEnabled As String = OpenNETCF.Net.NetworkInformation.WEPStatus.TKIPEnabled.ToString
        Public txt_WEPStatus_TKIPKeyAbsent As String = OpenNETCF.Net.NetworkInformation.WEPStatus.TKIPKeyAbsent.ToString
        Public txt_WEPStatus_AESEnabled As String = OpenNETCF.Net.NetworkInformation.WEPStatus.AESEnabled.ToString
        Public txt_WEPStatus_AESKeyAbsent As String = OpenNETCF.Net.NetworkInformation.WEPStatus.AESKeyAbsent.ToString

        Public txt_EAPType_MD5 As String = OpenNETCF.Net.NetworkInformation.EAPType.MD5.ToString
        Public txt_EAPType_MSCHAPv2 As String = OpenNETCF.Net.NetworkInformation.EAPType.MSCHAPv2.ToString
        Public txt_EAPType_PEAP As String = OpenNETCF.Net.NetworkInformation.EAPType.PEAP.ToString
        Public txt_EAPType_TLS As String = OpenNETCF.Net.NetworkInformation.EAPType.TLS.ToString

    End Class

#Region "Events"
    ''' <summary>
    ''' Raised after the form has hidden itself, both after a save and after cancel.
    ''' </summary>
    Event Event_Done()
#End Region

#Region "enums"
    ''' <summary>
    ''' Only Wifi_Edit changes state in Show (it sets FlagEditSelected); the other values only
    ''' choose which control gets focus.
    ''' </summary>
    Enum enCallType As Integer
        Wifi_New = 0
        Wifi_Edit
        Find_UseThis
        Find_UseSSID
        Find_Cancel
    End Enum
#End Region

#Region "Private Parts"

    Dim FlagEditSelected As Boolean = False         'Flag showing that Edit_NWDef was called by edit-button
    ''' <summary>
    ''' True while the "extended" entry (index 5) of LB_Encryption is selected; OnOK then reads the
    ''' detailed lists instead of the simple encryption list.
    ''' </summary>
    Dim FlagShowExtended As Boolean = False
    ''' <summary>
    ''' Holds the definition built by OnOK while the asynchronous overwrite question is open;
    ''' MsgBox_Overwrite_Done saves it.
    ''' </summary>
    Private MsgBox_nw As clsNetworkDefinition = Nothing
    ''' <summary>
    ''' Mirrors the automatic-search checkbox; SetVisibilityAutomaticEncrytionModeSearch keeps it in
    ''' step with the control states.
    ''' </summary>
    Private boAutomaticEncrytionModeSearchVisibility As Boolean = True
    Public objEdit_NWDef_Strings As Edit_NWDef_Strings 'Text in Programmcode statt in language.xml, da CF 2.0 kein access von CP 1252 kann, language System.Windows.Forms.Label //20091024

    ''' <summary>
    ''' Set from boDetectedSettings in each Show call; when True, OnOK in automatic mode starts from
    ''' the m_Detectet_ snapshot below instead of fixed WPA2-PSK defaults.
    ''' </summary>
    Private m_Detectet_Values_Exist As Boolean = False 'Flag showing if sopported values beside the defaults exists
    ''' <summary>
    ''' Show overwrites this and the following snapshot fields on each call made with detected
    ''' settings; otherwise they keep their initial or last stored values.
    ''' </summary>
    Private m_Detectet_WLANEncryptionMode As ENUM_WLANENCRYPTIONMODE_TYP = ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode 'Default Value
    Private m_Detectet_WepStatus As OpenNETCF.Net.NetworkInformation.WEPStatus = OpenNETCF.Net.NetworkInformation.WEPStatus.AESEnabled 'Default Value
    Private m_Detectet_AuthenticationMode As OpenNETCF.Net.NetworkInformation.AuthenticationMode = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2PSK 'Default Value
    Private m_Detectet_EAPTyp As OpenNETCF.Net.NetworkInformation.EAPType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP 'Default Value
    Private m_Detectet_x8021 As Boolean = True 'Default Value
    Private m_Detectet_InfrastuctureMode As Boolean = True 'Default Value

#End Region

#Region "Constructor"
    ''' <summary>
    ''' The designer controls must exist before MyNew adds list items and localizes them.
    ''' </summary>
    Sub New()
        InitializeComponent()
        MyNew()
    End Sub

    ''' <summary>
    ''' Order matters: the strings object must be localized before the list items are built, because
    ''' each item copies its text when it is constructed.
    ''' </summary>
    Sub MyNew()

        objEdit_NWDef_Strings = New Edit_NWDef_Strings
        FormReader = New FormReader(Me, False)


        With FormReader
            .LocalizeControls("Wifi.xml", Nothing)
            .LocalizeStrings(objEdit_NWDef_Strings, "Wifi.xml", "")
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_cancel)
        End With


        ' Adding order fixes the indexes 0 open, 1 WEP, 2 WPA, 3 WPA2, 4 WPA + WPA2, 5 extended;
        ' Read_LB_Encr and SetVisibility use these numbers, and Fill_LB_Encr selects the index
        ' equal to the integer value of the encryption mode.
        LB_Encryption.Items.Add(objEdit_NWDef_Strings.txt_Modus_Open)
        LB_Encryption.Items.Add(objEdit_NWDef_Strings.txt_Modus_WEP)
        LB_Encryption.Items.Add(objEdit_NWDef_Strings.txt_Modus_WPA)
        LB_Encryption.Items.Add(objEdit_NWDef_Strings.txt_Modus_WPA2)
        LB_Encryption.Items.Add(objEdit_NWDef_Strings.txt_Modus_WPA_And_WPA2)
        LB_Encryption.Items.Add(objEdit_NWDef_Strings.txt_Modus_Extended)

        ' Open must stay the first authentication item, because SetVisibility treats LB_Auth index
        ' 0 as open authentication.
        Dim obj_clsAuthenticationModeOpen As New clsAuthenticationModeDisplay(OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open, objEdit_NWDef_Strings.txt_AuthenticationMode_Open)
        LB_Auth.Items.Add(obj_clsAuthenticationModeOpen)

        Dim obj_clsAuthenticationModeShared As New clsAuthenticationModeDisplay(OpenNETCF.Net.NetworkInformation.AuthenticationMode.Shared, objEdit_NWDef_Strings.txt_AuthenticationMode_Shared)
        LB_Auth.Items.Add(obj_clsAuthenticationModeShared)

        Dim obj_clsAuthenticationModeAutoswitch As New clsAuthenticationModeDisplay(OpenNETCF.Net.NetworkInformation.AuthenticationMode.AutoSwitch, objEdit_NWDef_Strings.txt_AuthenticationMode_Autoswitch)
        LB_Auth.Items.Add(obj_clsAuthenticationModeAutoswitch)

        Dim obj_clsAuthenticationModeWPA As New clsAuthenticationModeDisplay(OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA, objEdit_NWDef_Strings.txt_AuthenticationMode_WPA)
        LB_Auth.Items.Add(obj_clsAuthenticationModeWPA)

        Dim obj_clsAuthenticationModeWPAPSK As New clsAuthenticationModeDisplay(OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPAPSK, objEdit_NWDef_Strings.txt_AuthenticationMode_WPAPSK)
        LB_Auth.Items.Add(obj_clsAuthenticationModeWPAPSK)


        Dim obj_clsAuthenticationModeWPAAdHoc As New clsAuthenticationModeDisplay(OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPAAdHoc, objEdit_NWDef_Strings.txt_AuthenticationMode_WPAAdHoc)
        LB_Auth.Items.Add(obj_clsAuthenticationModeWPAAdHoc)

        Dim obj_clsAuthenticationModeWPA2 As New clsAuthenticationModeDisplay(OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2, objEdit_NWDef_Strings.txt_AuthenticationMode_WPA2)
        LB_Auth.Items.Add(obj_clsAuthenticationModeWPA2)

        Dim obj_clsAuthenticationModeWPA2PSK As New clsAuthenticationModeDisplay(OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2PSK, objEdit_NWDef_Strings.txt_AuthenticationMode_WPA2PSK)
        LB_Auth.Items.Add(obj_clsAuthenticationModeWPA2PSK)

        ' WEPDisabled must stay the second item, because SetVisibility treats LB_WEPStat index 1
        ' as no encryption.
        Dim obj_clsWEPStatusEnabled As New clsWEPStatusDisplay(OpenNETCF.Net.NetworkInformation.WEPStatus.WEPEnabled, objEdit_NWDef_Strings.txt_WEPStatus_WEPEnabled)
        LB_WEPStat.Items.Add(obj_clsWEPStatusEnabled)

        Dim obj_clsWEPStatusDisabled As New clsWEPStatusDisplay(OpenNETCF.Net.NetworkInformation.WEPStatus.WEPDisabled, objEdit_NWDef_Strings.txt_WEPStatus_WEPDisabled)
        LB_WEPStat.Items.Add(obj_clsWEPStatusDisabled)

        Dim obj_clsWEPStatusKeyAbsent As New clsWEPStatusDisplay(OpenNETCF.Net.NetworkInformation.WEPStatus.WEPKeyAbsent, objEdit_NWDef_Strings.txt_WEPStatus_WEPKeyAbsent)
        LB_WEPStat.Items.Add(obj_clsWEPStatusKeyAbsent)

        Dim obj_clsWEPStatusNotSupported As New clsWEPStatusDisplay(OpenNETCF.Net.NetworkInformation.WEPStatus.WEPNotSupported, objEdit_NWDef_Strings.txt_WEPStatus_WEPNotSupported)
        LB_WEPStat.Items.Add(obj_clsWEPStatusNotSupported)

        Dim obj_clsWEPStatusEnabledTKIP As New clsWEPStatusDisplay(OpenNETCF.Net.NetworkInformation.WEPStatus.TKIPEnabled, objEdit_NWDef_Strings.txt_WEPStatus_TKIPEnabled)
        LB_WEPStat.Items.Add(obj_clsWEPStatusEnabledTKIP)

        Dim obj_clsWEPStatusKeyAbsentTKIP As New clsWEPStatusDisplay(OpenNETCF.Net.NetworkInformation.WEPStatus.TKIPKeyAbsent, objEdit_NWDef_Strings.txt_WEPStatus_TKIPKeyAbsent)
        LB_WEPStat.Items.Add(obj_clsWEPStatusKeyAbsentTKIP)

        Dim obj_clsWEPStatusEnabledAES As New clsWEPStatusDisplay(OpenNETCF.Net.NetworkInformation.WEPStatus.AESEnabled, objEdit_NWDef_Strings.txt_WEPStatus_AESEnabled)
        LB_WEPStat.Items.Add(obj_clsWEPStatusEnabledAES)

        Dim obj_clsWEPStatusKeyAbsentAES As New clsWEPStatusDisplay(OpenNETCF.Net.NetworkInformation.WEPStatus.AESKeyAbsent, objEdit_NWDef_Strings.txt_WEPStatus_AESKeyAbsent)
        LB_WEPStat.Items.Add(obj_clsWEPStatusKeyAbsentAES)


        ' EAP items are added last; Fill_LB_extended selects among them by comparing enEAPType
        ' with the definition's EAP type.
        Dim obj_clsEAPtypeMD5 As New clsEAPTypeDisplay(OpenNETCF.Net.NetworkInformation.EAPType.MD5, objEdit_NWDef_Strings.txt_EAPType_MD5)
        LB_EAPType.Items.Add(obj_clsEAPtypeMD5)

        Dim obj_clsEAPtypeMSChapv2 As New clsEAPTypeDisplay(OpenNETCF.Net.NetworkInformation.EAPType.MSCHAPv2, objEdit_NWDef_Strings.txt_EAPType_MSCHAPv2)
        LB_EAPType.Items.Add(obj_clsEAPtypeMSChapv2)

        Dim obj_clsEAPtypeEAP_PEAP As New clsEAPTypeDisplay(OpenNETCF.Net.NetworkInformation.EAPType.PEAP, objEdit_NWDef_Strings.txt_EAPType_PEAP)
        LB_EAPType.Items.Add(obj_clsEAPtypeEAP_PEAP)

        Dim obj_clsEAPtypeEAP_TLS As New clsEAPTypeDisplay(OpenNETCF.Net.NetworkInformation.EAPType.TLS, objEdit_NWDef_Strings.txt_EAPType_TLS)
        LB_EAPType.Items.Add(obj_clsEAPtypeEAP_TLS)

    End Sub
#End Region
    ''' <summary>
    ''' Declared WithEvents so that events raised by the shared FormReader reach this form.
    ''' </summary>
    Private WithEvents FormReader As FormReader

    ' boDetectedSettings: True = try to set autodetect and autoset parameters if available. Else: File all settig values manually as defaults
    Friend Overloads Sub Show(ByVal CallType As enCallType, Optional ByVal nw As clsNetworkDefinition = Nothing, Optional ByVal boDetectedSettings As Boolean = False)
        ' Loads nw into the controls and records the detected snapshot. With boDetectedSettings
        ' the caller's definition object gets its EncryptionMode recomputed from its detailed
        ' fields.
        If CallType = enCallType.Wifi_Edit Then
            FlagEditSelected = True
        End If

        ' The form is shown before any Focus call, because a hidden control cannot take focus.
        MyBase.Show()
        Me.BringToFront()

        ' Without a definition an empty one is created so the loading steps below work; the focus
        ' set here is replaced by the Select Case at the end.
        If nw IsNot Nothing Then
            TB_SSID.Focus()
        Else
            BT_FindVisibleNW.Focus()
            nw = New clsNetworkDefinition
        End If

        TB_SSID.Text = nw.SSID
        ' Keys stored as hex-converted text are decoded back to the typed characters before
        ' display.
        TB_Key.Text = GetKeyFromNw(nw)
        If boDetectedSettings Then
            ' Maps the detailed fields onto one of the simple modes, or USER_Mode ("extended")
            ' when no fixed combination matches.
            nw.EncryptionMode = Get_EncryptionMode(nw)
        End If
        ' Selecting the encryption entry fires SetVisibility before the detailed lists are filled,
        ' so its key-box decision can use stale list indexes; the
        ' SetVisibilityAutomaticEncrytionModeSearch call below runs it again once the lists are
        ' set.
        Fill_LB_Encr(nw)
        Fill_LB_extended(nw)


        ' Only DO_IT turns automatic search on; any other value turns it off.
        If nw.AutomaticEncryptionModeSearch = ENUM_DETECTMODE_TYP.DO_IT Then
            boAutomaticEncrytionModeSearchVisibility = True
        Else
            boAutomaticEncrytionModeSearchVisibility = False
        End If

        ' Setting the check state raises CheckStateChanged only when the value changes (under Mono
        ' only CheckState does), so the enabled state of the lists and the key box is reapplied here
        ' as well, over what Fill_LB_Encr left.
        CB_AutomaticEncryptionModeSearch.CheckState = If(boAutomaticEncrytionModeSearchVisibility, CheckState.Checked, CheckState.Unchecked)
        SetVisibilityAutomaticEncrytionModeSearch(boAutomaticEncrytionModeSearchVisibility)

        ' The encryption mode is taken from the list index, not from nw, so a mode that
        ' Fill_LB_Encr could not select ends up as index 0 (open); for example a WPA2PSK_Mode
        ' definition selects index 3 and stores mode value 3.
        m_Detectet_Values_Exist = boDetectedSettings
        If m_Detectet_Values_Exist Then
            m_Detectet_WLANEncryptionMode = CType(LB_Encryption.SelectedIndex, ENUM_WLANENCRYPTIONMODE_TYP)
            m_Detectet_WepStatus = nw.Encr
            m_Detectet_AuthenticationMode = nw.Authentication
            m_Detectet_EAPTyp = nw.EAAPParameters.EapType
            m_Detectet_x8021 = nw.EAAPParameters.Enable8021x
            m_Detectet_InfrastuctureMode = nw.boInfrastructureMode
        End If

        ' Final focus: after a found network is chosen the key box is preferred, unless it is
        ' disabled, for example because the network is open.
        Select Case CallType
            Case enCallType.Wifi_New
                BT_FindVisibleNW.Focus()
            Case enCallType.Wifi_Edit
                TB_SSID.Focus()
            Case enCallType.Find_UseThis
                If TB_Key.Enabled Then TB_Key.Focus() Else BT_OK.Focus()
            Case enCallType.Find_UseSSID
                TB_SSID.Focus()
            Case Else
                TB_SSID.Focus()
        End Select
    End Sub

    Private Sub BT_FindVisibleNW_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_FindVisibleNW.Click
        ' Focus moves to the SSID box before the search form opens, so it is there when this form
        ' is active again.
        TB_SSID.Focus()
        frmFind.Show()
    End Sub


    ''' <summary>
    ''' The OK button and the default button set by FormReader both end up in OnOK.
    ''' </summary>
    Private Sub BT_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        OnOK()
    End Sub

    ''' <summary>
    ''' Builds a fresh definition from the controls, checks it, and either shows one error or saves.
    ''' Error codes: 1 empty SSID, 2 invalid WEP key, 3 WPA key shorter than 8 characters, 4 key
    ''' that fits neither WEP nor WPA.
    ''' </summary>
    Private Sub OnOK()


        Dim iError As Integer = 0 'For errorhandling

        Dim nw As New clsNetworkDefinition
        nw.SSID = TB_SSID.Text
        If nw.SSID.Length = 0 Then
            iError = 1
        Else
            ' Both Read_ methods also set EncryptionMode; the extended reader always sets
            ' USER_Mode.
            If FlagShowExtended Then Read_LB_extended(nw) Else Read_LB_Encr(nw)
            If CB_AutomaticEncryptionModeSearch.Checked Then
                nw.AutomaticEncryptionModeSearch = ENUM_DETECTMODE_TYP.DO_IT
            Else
                nw.AutomaticEncryptionModeSearch = ENUM_DETECTMODE_TYP.DO_NOT
            End If

            Dim Key As String = TB_Key.Text
            Dim IsHex As Boolean = False

            ' Automatic mode: the key is stored as typed and never hex-converted; the encryption
            ' settings start from the detected snapshot or fixed WPA2-PSK/AES defaults and are
            ' then adjusted to the shape of the key.
            If nw.AutomaticEncryptionModeSearch = ENUM_DETECTMODE_TYP.DO_IT Then
                nw.Key = Key
                nw.IsHexKey = IsHex


                If m_Detectet_Values_Exist Then
                    nw.EncryptionMode = m_Detectet_WLANEncryptionMode
                    ' A snapshot in extended mode is not kept; it is replaced by WPA2-PSK with AES
                    ' and 802.1x on, keeping only the detected EAP type and infrastructure flag.
                    If nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode Then
                        nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
                        nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.AESEnabled
                        nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2PSK
                        nw.EAAPParameters.EapType = m_Detectet_EAPTyp
                        nw.EAAPParameters.Enable8021x = True
                        nw.boInfrastructureMode = m_Detectet_InfrastuctureMode
                    Else
                        nw.Encr = m_Detectet_WepStatus
                        nw.Authentication = m_Detectet_AuthenticationMode
                        nw.EAAPParameters.EapType = m_Detectet_EAPTyp
                        nw.EAAPParameters.Enable8021x = m_Detectet_x8021
                        nw.boInfrastructureMode = m_Detectet_InfrastuctureMode

                    End If
                Else
                    nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
                    nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.AESEnabled
                    nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2PSK
                    nw.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP
                    nw.EAAPParameters.Enable8021x = True
                    nw.boInfrastructureMode = True

                End If

                'Umwandlung der LB_Encryption- in Encryption-Modes


                If CheckCouldBeKey(Key) = False Then    'No Key -> Open
                    ' An empty key forces open mode whatever was detected.
                    nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode
                    nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPDisabled
                    nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open
                    nw.EAAPParameters.Enable8021x = False
                Else
                    ' A WEP mode whose key is not WEP-shaped but has at least 8 characters
                    ' switches to WPA2-PSK; for example "abcdefgh" (8 characters, not 5, 10, 13 or
                    ' 26) becomes WPA2-PSK with AES.
                    If nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode Then
                        If Not CheckCouldWEPKey(Key) Then   'Disallowed WEP-Values
                            'kein WEP
                            If CheckCouldBeWPAOrWPA2Key(Key) Then   'May be WPA/WPA2 Key ?
                                nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
                                nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.AESEnabled
                                nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2PSK
                                nw.EAAPParameters.Enable8021x = True
                            Else
                                iError = 4
                            End If
                        End If
                    Else
                        ' Any other mode with a key shorter than 8 characters falls back to WEP if
                        ' the key is WEP-shaped: "abcde" becomes WEP with open authentication,
                        ' while "abc" gives error 4.
                        If Not CheckCouldBeWPAOrWPA2Key(Key) Then
                            If CheckCouldWEPKey(Key) Then   'maybe wep possible
                                nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode
                                nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPEnabled
                                nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open
                                nw.EAAPParameters.Enable8021x = False
                            Else
                                iError = 4
                            End If
                        End If
                    End If

                End If
            Else
                ' Manual mode: the key is checked against the settings just read from the lists. A
                ' valid textual WEP key is replaced by its hex form, and IsHexKey records that;
                ' for example "abcde" is stored as "6162636465".
                If nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPEnabled Then
                    If GetValidWEPkey(Key, IsHex) Then
                        nw.Key = Key
                        nw.IsHexKey = IsHex
                    Else
                        iError = 2
                    End If
                ElseIf nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA Or
                    nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2 Or
                    nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPAPSK Or
                    nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2PSK Then
                    If Key.Length >= 8 Then
                        nw.Key = Key
                        nw.IsHexKey = False
                    Else
                        iError = 3
                    End If
                End If
            End If
        End If


        ' On an error the form stays open with focus on the field at fault, and nothing is saved.
        If iError <> 0 Then
            'Errormessage
            Dim sErr As String = "" 'For errormessage

            Select Case iError
                Case 1
                    sErr = strings.Err_SSIDInvalid
                    TB_SSID.Focus()
                Case 2
                    sErr = strings.Err_WepKeyInvalid
                    TB_Key.Focus()
                Case 3
                    sErr = strings.Err_WPAKeyInvalid
                    TB_Key.Focus()
                Case 4
                    sErr = strings.Err_KeyInvalid
                    TB_Key.Focus()
            End Select

            MsgBox.Show(sErr)
        Else
            'No Error until now

            'Check for existing SSID
            Dim iSSID As Integer = 0
            ' iSSID follows the list index; when editing, the entry at iNWdefs is the one being
            ' edited, so keeping its SSID does not count as a duplicate.
            Dim FlagOverwriteSSID As Boolean = False
            For Each clsNW As clsNetworkDefinition In NWdefs
                If clsNW.SSID = nw.SSID And (Not FlagEditSelected Or Not iSSID = iNWdefs) Then
                    'Network-SSID already exists --> asking for overwrite
                    MsgBox_nw = nw
                    ' The message box answers through a callback, so OnOK stops here and
                    ' MsgBox_Overwrite_Done finishes the save after a Yes.
                    MsgBox.Show(strings.Msg_OverwriteExistingItem, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.second, AddressOf MsgBox_Overwrite_Done)
                    Exit Sub
                End If
                iSSID += 1
            Next

            'No existing SSID: save and exit 
            SaveAndExit(nw)

        End If
    End Sub
#Region "Extended"
    ''' <summary>
    ''' True for keys of 8 or more characters. A Nothing key throws inside the Try, and the function
    ''' then returns its default False.
    ''' </summary>
    Function CheckCouldBeWPAOrWPA2Key(ByVal Key As String) As Boolean
        Try
            If Key.Length >= 8 Then
                CheckCouldBeWPAOrWPA2Key = True
            Else
                CheckCouldBeWPAOrWPA2Key = False
            End If
        Catch ex As Exception
            'errorhandling
        End Try


    End Function
    ''' <summary>
    ''' True for 5 or 13 characters in the range from space to 0x7F, or for 10 or 26 hex digits;
    ''' "12345" and "0123456789" pass, "012345678g" fails. It applies the same rules as
    ''' GetValidWEPkey but does not convert the key.
    ''' </summary>
    Function CheckCouldWEPKey(ByVal Key As String) As Boolean
        Try
            Dim c As Char
            Dim iCode As Integer
            Dim flagTextuell As Boolean = True
            Dim flaghexuell As Boolean = True
            For Each c In Key
                iCode = AscW(c)
                If iCode >= AscW(" ") And iCode <= AscW(ChrW(&H7F)) Then 'SP = Space DEL=ChrW(&H7F)
                    ' VB evaluates And before Or, so this tests the three ranges '0'-'9', 'a'-'f'
                    ' and 'A'-'F'.
                    If Not (iCode >= &H30 And iCode <= &H39 Or iCode >= &H61 And iCode <= &H66 Or iCode >= &H41 And iCode <= &H46) Then
                        flaghexuell = False
                    End If
                Else
                    flagTextuell = False
                    flaghexuell = False
                End If
            Next

            ' Each length is tied to its character class: a 10-character printable key that is not
            ' all hex digits fails.
            If (Key.Length = 5) Or (Key.Length = 13) Then
                If flagTextuell Then
                    Return True
                End If
            ElseIf (Key.Length = 10) Or (Key.Length = 26) Then
                If flaghexuell Then
                    Return True
                End If
            End If
            Return False

        Catch ex As Exception
            Return False
        End Try


    End Function

    ' True if Key is longer as 0. Else False
    Function CheckCouldBeKey(ByVal Key As String) As Boolean
        Try
            ' A Nothing key throws on Length, and the function then returns its default False.
            If Key.Length > 0 Then
                CheckCouldBeKey = True
            Else
                CheckCouldBeKey = False
            End If
        Catch ex As Exception
            'ErrorHandling
        End Try


    End Function
#End Region
    ''' <summary>
    ''' Editing replaces the entry at iNWdefs but keeps its activeProfile flag; a new entry is
    ''' inserted at the top and becomes the current entry. The list is then written to XML before
    ''' the form hides and reports Done.
    ''' </summary>
    Private Sub SaveAndExit(ByVal nw As clsNetworkDefinition)
        If FlagEditSelected Then
            nw.activeProfile = NWdefs(iNWdefs).activeProfile
            NWdefs.Item(iNWdefs) = nw

        Else
            NWdefs.Insert(0, nw)
            iNWdefs = 0
        End If
        WriteToXML()
        FlagEditSelected = False
        Me.Hide()
        RaiseEvent Event_Done()
    End Sub


    ''' <summary>
    ''' After Yes, every other entry with the same SSID is removed and the pending definition is
    ''' saved; after No the form stays open with focus on the SSID box.
    ''' </summary>
    Private Sub MsgBox_Overwrite_Done(ByVal DlgResult As DialogResult)
        If DlgResult = DialogResult.Yes Then
            'Overwrite
            Dim i As Integer
            If Not MsgBox_nw Is Nothing Then
                ' Walking backwards means removals do not shift entries not yet visited. iNWdefs
                ' is lowered for each removal at or before it, so while editing it still points at
                ' the edited entry; for example, editing index 3 with a duplicate at index 1
                ' leaves iNWdefs at 2.
                For i = (NWdefs.Count - 1) To 0 Step -1
                    If NWdefs(i).SSID = MsgBox_nw.SSID And
                        (Not FlagEditSelected Or Not (i = iNWdefs)) Then

                        NWdefs.RemoveAt(i)
                        If Not i > iNWdefs Then
                            iNWdefs -= 1
                        End If
                    End If
                Next
                SaveAndExit(MsgBox_nw)
            End If
        Else
            TB_SSID.Focus()
        End If
    End Sub

    Private Sub BT_cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_cancel.Click
        ' Cancel clears the edit flag so the next Show starts in new-entry mode unless Wifi_Edit
        ' is passed again; nothing is saved.
        FlagEditSelected = False
        Me.Hide()
        RaiseEvent Event_Done()
    End Sub


    Private Sub LB_Encryption_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LB_Encryption.SelectedIndexChanged
        SetVisibility()
    End Sub

    ''' <summary>
    ''' Only index 5 ("extended") enables the detailed controls. The key box is disabled for open
    ''' mode (index 0), and in extended mode for open authentication (index 0) combined with
    ''' WEPDisabled (index 1).
    ''' </summary>
    Private Sub SetVisibility()
        FlagShowExtended = LB_Encryption.SelectedIndex = 5 'USER_Mode


        LB_Auth.Enabled = FlagShowExtended
        LB_WEPStat.Enabled = FlagShowExtended
        LB_EAPType.Enabled = FlagShowExtended
        CB_8021x.Enabled = FlagShowExtended
        CB_InfrastructureMode.Enabled = FlagShowExtended

        Dim FlagKeyAllowed As Boolean = True
        If LB_Encryption.SelectedIndex = 0 Then 'OPEN_Mode
            FlagKeyAllowed = False
        End If
        If FlagShowExtended And LB_Auth.SelectedIndex = 0 And LB_WEPStat.SelectedIndex = 1 Then
            FlagKeyAllowed = False
        End If

        TB_Key.Enabled = FlagKeyAllowed
    End Sub


    ''' <summary>
    ''' Automatic search disables every mode control and always allows a key; turning it off enables
    ''' the encryption list and lets SetVisibility decide the rest.
    ''' </summary>
    Private Sub SetVisibilityAutomaticEncrytionModeSearch(ByVal boAutomaticEncrytionModeSearchVisibilityPara As Boolean)
        Try


            boAutomaticEncrytionModeSearchVisibility = boAutomaticEncrytionModeSearchVisibilityPara

            If boAutomaticEncrytionModeSearchVisibility Then
                LB_Encryption.Enabled = False
                LB_Auth.Enabled = False
                LB_WEPStat.Enabled = False
                LB_EAPType.Enabled = False
                CB_8021x.Enabled = False
                CB_InfrastructureMode.Enabled = False

                TB_Key.Enabled = True
            Else
                LB_Encryption.Enabled = True
                SetVisibility()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Uses CheckStateChanged rather than CheckedChanged; Show also applies the state directly,
    ''' because this event fires only when the value really changes.
    ''' </summary>
    Private Sub CB_AutomaticEncryptionModeSearch_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_AutomaticEncryptionModeSearch.CheckStateChanged


        Try
            SetVisibilityAutomaticEncrytionModeSearch(CB_AutomaticEncryptionModeSearch.Checked)

        Catch ex As Exception
        End Try
    End Sub


    'Check if key is made of alloed WEP keys
    Function GetValidWEPkey(ByRef key As String, ByRef IsKeyHexconverted As Boolean) As Boolean
        ' Same classification as CheckCouldWEPKey. Key and IsKeyHexconverted are ByRef because a
        ' valid textual key is rewritten to hex for the caller.
        Dim c As Char
        Dim iCode As Integer
        Dim flagTextuell As Boolean = True
        Dim flaghexuell As Boolean = True
        For Each c In key
            iCode = AscW(c)
            If iCode >= AscW(" ") And iCode <= AscW(ChrW(&H7F)) Then 'SP = Space DEL=ChrW(&H7F)
                If Not (iCode >= &H30 And iCode <= &H39 Or iCode >= &H61 And iCode <= &H66 Or iCode >= &H41 And iCode <= &H46) Then
                    flaghexuell = False
                End If
            Else
                flagTextuell = False
                flaghexuell = False
            End If
        Next

        Dim hexKey As String
        ' Each character lies between 0x20 and 0x7F, so Hex gives exactly two uppercase digits per
        ' character and 5 or 13 characters become 10 or 26 digits. For an invalid key both ByRef
        ' arguments are left unchanged and the result is False.
        If (key.Length = 5) Or (key.Length = 13) Then
            If flagTextuell Then
                'its a textual key
                hexKey = key
                key = ""
                For Each c In hexKey
                    key = key & Hex(AscW(c))
                Next
                IsKeyHexconverted = True
                Return True
            End If
        ElseIf (key.Length = 10) Or (key.Length = 26) Then
            If flaghexuell Then
                IsKeyHexconverted = False
                Return True
            End If
        End If
        Return False

    End Function


    ''' <summary>
    ''' Reverses the textual-to-hex conversion: each pair of hex digits becomes one character, so
    ''' "6162636465" becomes "abcde". Pairs with a non-hex digit are dropped and an odd final digit
    ''' is ignored. Keys typed as hex are stored with IsHexKey False and are returned as they are.
    ''' </summary>
    Private Function GetKeyFromNw(ByVal nw As clsNetworkDefinition) As String

        Dim Hexstr As String = "0123456789abcdef"
        Dim txt As String = ""
        If nw.IsHexKey Then
            Dim i As Integer, i1, i2 As Integer
            For i = 0 To nw.Key.Length - 2 Step 2
                i1 = Hexstr.IndexOf(Char.ToLower(nw.Key.Chars(i)))
                i2 = Hexstr.IndexOf(Char.ToLower(nw.Key.Chars(i + 1)))
                If i1 >= 0 And i2 >= 0 Then
                    txt &= ChrW(16 * i1 + i2)
                End If
            Next
        Else
            txt = nw.Key
        End If

        Return txt

    End Function


    ''' <summary>
    ''' Each simple entry maps to one fixed combination. "WPA + WPA2" is stored with WPAPSK and
    ''' TKIP, so only its EncryptionMode tells it apart from plain WPA. Index 5 or no selection
    ''' leaves nw unchanged, but OnOK calls this only outside extended mode.
    ''' </summary>
    Private Sub Read_LB_Encr(ByVal nw As clsNetworkDefinition)
        Try
            Select Case LB_Encryption.SelectedIndex
                Case 0 'OPEN_Mode
                    nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open
                    nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPDisabled
                    nw.boInfrastructureMode = True
                    nw.EAAPParameters.Enable8021x = False
                    nw.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP
                    nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode
                Case 1 'WEP_Mode
                    nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open
                    nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPEnabled
                    nw.boInfrastructureMode = True
                    nw.EAAPParameters.Enable8021x = False
                    nw.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP
                    nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode
                Case 2 'WPAPSK_Mode
                    nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPAPSK
                    nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.TKIPEnabled
                    nw.boInfrastructureMode = True
                    nw.EAAPParameters.Enable8021x = True
                    nw.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP
                    nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode
                Case 3 'WPA2PSK_Mode
                    nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2PSK
                    nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.AESEnabled
                    nw.boInfrastructureMode = True
                    nw.EAAPParameters.Enable8021x = True
                    nw.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP
                    nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
                Case 4 'WPAPSK_And_WPA2PSK_Mode
                    nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPAPSK
                    nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.TKIPEnabled
                    nw.boInfrastructureMode = True
                    nw.EAAPParameters.Enable8021x = True
                    nw.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP
                    nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_And_WPA2PSK_Mode
                Case Else
            End Select
        Catch ex As Exception
        End Try


    End Sub
    ''' <summary>
    ''' Relies on each detailed list having a selected item, which Fill_LB_extended ensures by
    ''' selecting index 0 first; with no selection the cast gives Nothing, the catch ends the
    ''' method, and the remaining fields, including EncryptionMode, are left unset.
    ''' </summary>
    Private Sub Read_LB_extended(ByVal nw As clsNetworkDefinition)
        Try
            nw.Authentication = CType(LB_Auth.SelectedItem, clsAuthenticationModeDisplay).enAuthMode
            nw.Encr = CType(LB_WEPStat.SelectedItem, clsWEPStatusDisplay).enWEPStatus
            nw.EAAPParameters.EapType = CType(LB_EAPType.SelectedItem, clsEAPTypeDisplay).enEAPType
            nw.EAAPParameters.Enable8021x = CB_8021x.Checked
            nw.boInfrastructureMode = CB_InfrastructureMode.Checked
            nw.EncryptionMode = ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode
        Catch ex As Exception
        End Try


    End Sub


    ''' <summary>
    ''' Tests the fixed combinations in order, and the first match wins. The open test ignores the
    ''' EAP settings, while the others also require PEAP with the matching 802.1x flag and
    ''' infrastructure mode. No combination maps to WPAPSK_And_WPA2PSK_Mode, so an entry saved as
    ''' "WPA + WPA2" (WPAPSK, TKIP) comes back as WPAPSK_Mode.
    ''' </summary>
    Private Function Get_EncryptionMode(ByVal nw As clsNetworkDefinition) As ENUM_WLANENCRYPTIONMODE_TYP
        Try

            'Open-Mode
            If nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open _
            AndAlso nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPDisabled _
            AndAlso nw.boInfrastructureMode = True Then
                Return ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode
            End If

            'WEP-Mode
            If nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.Open _
            AndAlso nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.WEPEnabled _
            AndAlso (nw.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP And nw.EAAPParameters.Enable8021x = False) _
            AndAlso nw.boInfrastructureMode = True Then
                Return ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode
            End If

            'WPAPSK_Mode
            If nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPAPSK _
            AndAlso nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.TKIPEnabled _
            AndAlso (nw.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP And nw.EAAPParameters.Enable8021x = True) _
            AndAlso nw.boInfrastructureMode = True Then
                Return ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode
            End If

            'WPA2PSK_Mode
            If nw.Authentication = OpenNETCF.Net.NetworkInformation.AuthenticationMode.WPA2PSK _
            AndAlso nw.Encr = OpenNETCF.Net.NetworkInformation.WEPStatus.AESEnabled _
            AndAlso (nw.EAAPParameters.EapType = OpenNETCF.Net.NetworkInformation.EAPType.PEAP And nw.EAAPParameters.Enable8021x = True) _
            AndAlso nw.boInfrastructureMode = True Then
                Return ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
            End If

            Return ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode
        Catch ex As Exception
            Return ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode
        End Try


    End Function
    'Return True if can set LB_Encryption to EncryptionMode, else False
    Private Function Fill_LB_Encr(ByVal nw As clsNetworkDefinition) As Boolean

        ' Selects the list index equal to the integer value of the mode, which fires
        ' SetVisibility. An index outside the list throws and keeps the previous selection. The
        ' Boolean result, False for USER_Mode, is not used by Show.
        Dim i As Integer
        Dim FlagCanSet As Boolean = True

        i = nw.EncryptionMode
        If i = ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode Then
            FlagCanSet = False
        End If

        Try
            LB_Encryption.SelectedIndex = i
        Catch ex As Exception

        End Try

        ' When no entry could be selected, falls back to index 0 (open) so that a selection always
        ' exists.
        If LB_Encryption.SelectedIndex < 0 Then
            Try
                LB_Encryption.SelectedIndex = 0
            Catch ex As Exception

            End Try
        End If

        Return FlagCanSet

    End Function

    ''' <summary>
    ''' Each detailed list is first set to index 0 so it always has a selection, then to the item
    ''' whose enum matches nw; for example Encr = TKIPEnabled selects the fifth WEP-status item.
    ''' </summary>
    Private Sub Fill_LB_extended(ByVal nw As clsNetworkDefinition)

        Try

            Dim clsWEPStatus As clsWEPStatusDisplay

            Try
                LB_WEPStat.SelectedIndex = 0
                For Each clsWEPStatus In LB_WEPStat.Items
                    If clsWEPStatus.enWEPStatus = nw.Encr Then
                        LB_WEPStat.SelectedItem = clsWEPStatus
                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try

            Dim clsAuthentcationMode As clsAuthenticationModeDisplay

            Try
                LB_Auth.SelectedIndex = 0
                For Each clsAuthentcationMode In LB_Auth.Items
                    If clsAuthentcationMode.enAuthMode = nw.Authentication Then
                        LB_Auth.SelectedItem = clsAuthentcationMode
                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try

            Dim clsEAPType As clsEAPTypeDisplay

            Try
                LB_EAPType.SelectedIndex = 0
                For Each clsEAPType In LB_EAPType.Items
                    If clsEAPType.enEAPType = nw.EAAPParameters.EapType Then
                        LB_EAPType.SelectedItem = clsEAPType
                        Exit For
                    End If
                Next
            Catch ex As Exception

            End Try

            ' The checkboxes are set even if a list lookup above failed, since each lookup has its
            ' own Try.
            CB_8021x.Checked = nw.EAAPParameters.Enable8021x
            CB_InfrastructureMode.Checked = nw.boInfrastructureMode

        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Returns the localized text of a mode for other forms. WPAPSK_And_WPA2PSK_Mode and unknown
    ''' values fall to Case Else and return an empty string.
    ''' </summary>
    Public Function GetLocalizeString_WLANEncryptionMode(ByVal enWLANEncryptionModePara As ENUM_WLANENCRYPTIONMODE_TYP) As String
        Try
            Select Case enWLANEncryptionModePara
                Case ENUM_WLANENCRYPTIONMODE_TYP.OPEN_Mode
                    Return (objEdit_NWDef_Strings.txt_Modus_Open)
                Case ENUM_WLANENCRYPTIONMODE_TYP.WEP_Mode
                    Return (objEdit_NWDef_Strings.txt_Modus_WEP)
                Case ENUM_WLANENCRYPTIONMODE_TYP.WPAPSK_Mode
                    Return (objEdit_NWDef_Strings.txt_Modus_WPA)
                Case ENUM_WLANENCRYPTIONMODE_TYP.WPA2PSK_Mode
                    Return (objEdit_NWDef_Strings.txt_Modus_WPA2)
                Case ENUM_WLANENCRYPTIONMODE_TYP.USER_Mode
                    Return (objEdit_NWDef_Strings.txt_Modus_Extended)
                Case Else
                    Return ("")
            End Select
        Catch ex As Exception
            Return ("")

        End Try

    End Function

End Class
