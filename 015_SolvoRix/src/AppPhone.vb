''' <summary>
''' Main form of the mobile-phone application: it connects to a phone over a Bluetooth or serial
''' port, shows connection, signal and battery status, and opens dialogs for calls and SMS. User
''' actions and menu items go through gate checks such as IsPhoneActionPossible into the shared
''' clsPhoneGlobal objects: objclsphoneDeviceLevel drives the port, and objvsclsATCommandManager
''' raises AT-command result events that come back here as handlers. Those handlers write messages
''' to a capped info list and refresh a status line built from STATUSDISPLAY_* strings in
''' objclsPhoneSettingData. Connecting always passes through a retry loop (DoSetPort or DoStartPort)
''' that depends on ph_OnPortError setting a flag, and it is blocked while GPRS is running.
''' boStatusDlgActivate, set on Activated and cleared on Deactivate, decides whether new messages
''' also move focus to the info list so they are read out.
''' </summary>
Public Class AppPhone

#Region "Definitions"

    ''' <summary>
    ''' Number of attempts DoSetPort and DoStartPort make when the port reports that it cannot be
    ''' opened; ph_OnPortError shows its error text only on the last attempt, when the counter is 2.
    ''' </summary>
    Public Const C_CONNECTIONTRYS_MAX As Integer = 3

    Private Const C_SECTION_APP_APPPHONE As String = "APP_APPPHONE"
    Private Const C_SECTION_FORM_APPPHONE_COMPONENT As String = "FORM_APPPHONE_COMPONENT"
    Private Const C_SECTION_FORM_APPPHONE_MENU As String = "FORM_APPPHONE_MENU"
    Private Const C_SECTION_FORM_APPPHONE_COMPONENT_SHORTCUT As String = "FORM_APPPHONE_COMPONENT_SHORTCUT"

    ''' <summary>
    ''' Compared exactly with the port error string in ph_OnPortError, and as a prefix in
    ''' GetExceptionTextLang, so it must match the text produced by the device layer.
    ''' </summary>
    Private Const C_EXCEPTION_MESSAGE_CANNOTOPENCOMPORT As String = "Cannot open COM port"

    ''' <summary>
    ''' Exception messages that start with this text are reported through
    ''' NoticeExceptionPhoneNotReady instead of the generic NoticeException.
    ''' </summary>
    Private Const C_EXCEPTION_MESSAGE_PHONENOTREADY As String = "Phone not ready"

    Private WithEvents FormReader As Pronto.FormReader
    Private WithEvents AppManager As Pronto.AppManager
    Private objclsStr As AppPhone_Strings

    Private WithEvents varfrmAppPhoneConfig As frmAppPhoneConfig

    Private WithEvents objfrmSendSMSWrite As frmSendSMSWrite
    Private WithEvents objfrmSendSMS As frmSendSMS
    Private WithEvents objfrmSMS As frmSMS
    Private WithEvents objfrmPhoneCall As frmPhoneCall
    Private WithEvents objfrmDevelopHelper As frmDeveloperHelper


    Private Event Event_StartPort(ByVal strPhonePortLangName As String, ByVal strPhoneName As String)

    ''' <summary>
    ''' Scratch text for the last composed info message; it is overwritten by SetPort, StartPort,
    ''' Manage_StartPort and ATCommandManager_ATCommand_PhoneReady, and several methods shadow it
    ''' with a local of the same name.
    ''' </summary>
    Public strInfo As String = ""
    ''' <summary>
    ''' Shared scratch buffer for localized text that is being put together before it goes into the
    ''' info list; it carries no state between calls.
    ''' </summary>
    Private strRead As String = ""

#End Region

#Region "public phone send string interface"
    ''' <summary>
    ''' Delegate registered with AppConnectionDial.RegisterDial in AppPhone_Load, so other parts of
    ''' the system can ask this form to dial, open the call dialog or write an SMS through ph_Dial.
    ''' </summary>
    Public Del_ph_Dial As Pronto.Applications.Connection.Del_Dial = New Pronto.Applications.Connection.Del_Dial(AddressOf ph_Dial)

#End Region

#Region "Phone: Status"
    ''' <summary>
    ''' Kind of port that is usable at the moment: SetPort and StartPort set SERIAL as soon as the
    ''' port is set, while BLUETOOTH is set only when the phone reports ready.
    ''' </summary>
    Private Enum enPort
        EN_PORT_NONE
        EN_PORT_BLUETOOTH
        EN_PORT_SERIAL
    End Enum

    ''' <summary>
    ''' Remembers whether the newest info-list entry was the "Bluetooth not started" notice, so
    ''' AppPhone_Activated can post a fresh entry once Bluetooth is running again.
    ''' </summary>
    Private Enum enShowInfo
        EN_SHOWINFO_STANDARD
        EN_SHOWINFO_BLUETOOTH_NOT_STARTED
    End Enum

    'last status of the port
    Private Shared strStatusPhonePort As String = "None"

    ''' <summary>
    ''' Backing field of propStatusPhoneConnection; every disconnect path resets it to EN_PORT_NONE
    ''' before it changes the port.
    ''' </summary>
    Private intStatusPhoneConnection As enPort = enPort.EN_PORT_NONE

    'this status k is mainly used to choice the tutor speec strings
    'and to set the buttons enable
    Private intConnectionDisplayStatus As Integer = 0

    ''' <summary>
    ''' Step counter of PhoneConnectionTimer_Tick; it runs 0 to 5 and picks a battery query at value
    ''' 1 and a signal-quality query at every other value.
    ''' </summary>
    Private intTimerCounter As Integer = 0

    ''' <summary>
    ''' Counts suspend requests in a row, so only the first one tears the connection down;
    ''' On_Suspending and OnWakeUp set it back to 0.
    ''' </summary>
    Private intRequestSuspendCounter As Integer = 0

    'in the case, that the port is not ready, it has to be trys
    '3 times to establish the connection
    Private boErrorCanNotOpenPortHappens As Boolean = False
    ''' <summary>
    ''' Attempt index read by ph_OnPortError, which is raised while SetPort or StartPort runs, so
    ''' the cannot-open message appears only on the final try.
    ''' </summary>
    Private intConnectionTryCounter As Integer = 0


    Private boBluetoothConfigChange As Boolean = False

    Private m_boExpectedBTConnection As Boolean = False

    'default boStatusDlgActivate=false
    'in once the statusDlg is once been open it is true 
    'after a deactivate it is false
    Private boIgnoreNextRowResponse As Boolean = False

    ''' <summary>
    ''' True while this form is the active window; handlers then move focus to the info list so the
    ''' new entry is spoken, and when it is False they only append the entry.
    ''' </summary>
    Private boStatusDlgActivate As Boolean = False

    Private enShowInfoLast As enShowInfo = enShowInfo.EN_SHOWINFO_STANDARD

#End Region

#Region "Phone: number"
    Private objclsCurrentPhoneNumberData As clsCurrentPhoneNumberData
#End Region

#Region "SMS"
    Public strSMSText As String = ""
#End Region

#Region "close the form"
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        ' Status is cleared before the port is released, so nothing treats the phone as usable
        ' during shutdown; errors while releasing are ignored so closing cannot fail.
        propStatusPhoneConnection = enPort.EN_PORT_NONE
        Try
            clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting = "None"
            ChangePhPort()
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "GPRS"

    'called, when suspend mode is started and there are GPRS request (counter>0)
    '
    Private Sub On_RequestSuspend(ByRef deny As Boolean) Handles AppManager.On_RequestSuspend
        ' Only the first request of a series prepares suspend by dropping the connection; later
        ' requests before On_Suspending or OnWakeUp only raise the counter, so the port is not
        ' torn down twice. deny is left unchanged, so suspend is never refused.
        If intRequestSuspendCounter = 0 Then
            'first request in a row
            intRequestSuspendCounter += 1
            'prepare suspend mode, disconnect connection for suspend mode
            OnSuspendModeStart()
        Else
            intRequestSuspendCounter += 1
        End If
    End Sub

    'set back m_intRequestSuspendCounter when SuspendMode has got the pm and pronto goes down to go to suspend mode
    Private Sub On_Suspending() Handles AppManager.On_Suspending
        ' The counter goes back to 0 so that the next suspend attempt starts a new series and
        ' disconnects again.
        intRequestSuspendCounter = 0
    End Sub

    'set back m_intRequestSuspendCounter when SuspendMode has got the power management event and going on to wake up
    Private Sub OnWakeUp() Handles AppManager.On_WakeUp
        intRequestSuspendCounter = 0
    End Sub
#End Region


#Region "New"
    Private Sub MyNew()
        'called by sub new()

        AddHandler Deactivate, AddressOf OnMyDeactivate

        'localisation class data declaration
        clsPhoneGlobal.objclsGlobalStr = New clsPhoneGlobal.AppPhoneGlobal_Strings()
        ' Both string objects must exist before FormReader is created, because the LocalizeStrings
        ' calls below fill them from Phone.XML.
        objclsStr = New AppPhone_Strings()

        AppManager = New Pronto.AppManager(Me)
        ' Adds this application to the main menu; selecting it raises On_MenuItemClick, which
        ' brings the form forward through ShowMe.
        AppManager.AddMenuItem("Phone o+B9B7B8", Pronto.AppManager.MenuSection.Main, 1000)

        FormReader = New Pronto.FormReader(Me, False)
        'localize also what might be in PronoMenu section
        FormReader.LocalizeStrings(clsPhoneGlobal.objclsGlobalStr, "Phone.XML", "")

        With FormReader
            .LocalizeControls("Phone.XML", Nothing)
            .LocalizeStrings(objclsStr, "Phone.XML", "")
        End With

        ' The button starts with the plain connect label; ChangePhPort later adds the port name,
        ' and OnPortSwitch tells connect from disconnect by this text's prefix.
        PortSwitchButton.Text = objclsStr.Control_PortSwitchButton_Connect

        'need to localize a label, because localisator has found lack
        Try
            FormReader.LocalisationData(PortSwitchButton).speech = clsGlobalVS.ArrangeString(objclsStr.Control_PortSwitchButton_Connect, clsGlobalVS.ENUM_CONTROL_TYP.LABEL)
            FormReader.LocalisationData(PortSwitchButton).braille = clsGlobalVS.ArrangeString(objclsStr.Control_PortSwitchButton_Connect, clsGlobalVS.ENUM_CONTROL_TYP.LABEL)
        Catch ex As Exception

        End Try

        'create data receive dialog
        Try
            ' The settings dialog is created once and kept hidden, so its
            ' Event_PhoneConfig_ValueChanged and Event_Done handlers are in place before
            ' On_Setting shows it.
            If varfrmAppPhoneConfig Is Nothing Then
                varfrmAppPhoneConfig = New frmAppPhoneConfig()
            End If
            varfrmAppPhoneConfig.Hide()
        Catch ex As Exception

        End Try

        ' Global configuration and setting objects may already exist from earlier; only a missing
        ' config object is created, and the phone settings are reset to their defaults.
        If clsPhoneGlobal.objConnectionConfigData Is Nothing Then
            clsPhoneGlobal.objConnectionConfigData = New ConnectionConfigData()
        End If
        clsPhoneGlobal.objclsPhoneSettingData.Init_PhoneSettingData()

        AddHandler ProntoLib.BluetoothEx.OnDisconnection, AddressOf OnEventDisconnection
        AddHandler ProntoLib.BluetoothEx.OnConnection, AddressOf OnEventConnection

        objclsCurrentPhoneNumberData = New clsCurrentPhoneNumberData("", "")

        ' The device layer must be created before the handlers below are attached to it and before
        ' the AT command manager, whose timeout tick is given this object.
        clsPhoneGlobal.objclsphoneDeviceLevel = New PhoneDeviceLevel()

        '===========================================
        ' Interface for the class phone device
        '===========================================

        AddHandler clsPhoneGlobal.objclsphoneDeviceLevel.OnPhoneLostConnection, AddressOf ph_OnPhoneLostConnection
        AddHandler clsPhoneGlobal.objclsphoneDeviceLevel.OnConnectionDislayStatusChange, AddressOf OnConnectionDislayStatusChange
        AddHandler clsPhoneGlobal.objclsphoneDeviceLevel.OnPortError, AddressOf ph_OnPortError
        AddHandler clsPhoneGlobal.objclsphoneDeviceLevel.OnInfo, AddressOf ph_OnInfo
        AddHandler clsPhoneGlobal.objclsphoneDeviceLevel.OnComPollingTimerEnable, AddressOf ph_OnComPollingTimerEnable
        AddHandler clsPhoneGlobal.objclsphoneDeviceLevel.OnInfoDial, AddressOf ph_OnInfoDial

        ' Every result of the AT command manager comes back through the handlers attached below;
        ' ATCommandTimeoutTimer then drives its timeout check from this form.
        clsPhoneGlobal.objvsclsATCommandManager = New vsclsATCommandManager()


        '===========================================================
        '       ATCommand Result Event Interfaces
        '===========================================================
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_Done, AddressOf ATCommandManager_ATCommand_Done
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_Signalquality, AddressOf ATCommandManager_ATCommand_Signalquality
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_Info, AddressOf ATCommandManager_Info
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_RawResponse, AddressOf ATCommandManager_RawResponse
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_BatteryCharge, AddressOf ATCommandManager_ATCommand_BatteryCharge
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_OnIncomingCall, AddressOf ATCommandManager_ATCommand_OnIncomingCall
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_StartSMSRead, AddressOf ATCommandManager_ATCommand_StartSMSRead
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_OnSMSSend, AddressOf ATCommandManager_ATCommand_OnSMSSend
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_OnSMSReadAllFinished, AddressOf ATCommandManager_ATCommand_OnSMSReadAllFinished
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_CheckPhoneStorageDone, AddressOf ph_ATCommandManager_ATCommand_CheckPhoneStorageDone
        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_PhoneReady, AddressOf ATCommandManager_ATCommand_PhoneReady

        AddHandler clsPhoneGlobal.objvsclsATCommandManager.ATCommand_OnSMSReceived, AddressOf ATCommandManager_ATCommand_OnSMSReceived

        ATCommandTimeoutTimer.Enabled = True

        Try

            ' The presence of this file in the user directory is enough to switch Bluetooth to COM
            ' port 7; its content is not read. Without the file the default port of the device
            ' layer stays.
            If System.IO.File.Exists(Pronto.Strings.Pathes.User() & "\Phone_Bluetooth_Port7.xml") Then
                clsPhoneGlobal.objclsphoneDeviceLevel.Used_BLUETOOTH_COM_PORT = PhoneDeviceLevel.COM_PORTS.BLUETOOTH_COM_PORT7
            End If
        Catch ex As Exception

        End Try


        '----------------------------------------------------
        ' Debug mit StatusDlg
        '-----------------------------------------------------
        Try
            'check for Phone_Debug.xml in directory pathes.Users()
            If System.IO.File.Exists(Pronto.Strings.Pathes.User() & "\Phone_Debug.xml") Then
                ' Works like Phone_Bluetooth_Port7.xml: if the file exists, debug logging is
                ' turned on (1), which makes the AT info handlers feed the developer helper window
                ' and turns the status menu item into its launcher.
                m_intDebugLogAtCommands = 1
            Else
                m_intDebugLogAtCommands = 0
            End If

            ' The integer is used as a Boolean, so any non-zero value counts as on; here the
            ' status menu item is relabelled for the developer helper.
            If m_intDebugLogAtCommands Then
                'change status, info strings for user, to not confuse them
                MI_Status.Text = "Debug Helper..."
                FormReader.LocalisationData(MI_Status).speech = clsGlobalVS.ArrangeString("Debug Helper...", clsGlobalVS.ENUM_CONTROL_TYP.MENU)
                FormReader.LocalisationData(MI_Status).braille = clsGlobalVS.ArrangeString("Debug Helper...", clsGlobalVS.ENUM_CONTROL_TYP.MENU)
                FormReader.LocalisationData(MI_Status).shortcut = ""
                FormReader.LocalisationData(MI_Status).help = "Open Dialog for AT commands"
                FormReader.LocalisationData(MI_Status).AutoSpeech = ""
            End If

        Catch ex As Exception

        End Try

    End Sub
#End Region

#Region "New"
    ''' <summary>
    ''' Designer setup has to run first, because MyNew uses the controls it creates (buttons, list
    ''' box, timers).
    ''' </summary>
    Sub New()
        MyBase.New()

        ' Dieser Aufruf ist für den Windows-Formular-Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        MyNew()
    End Sub

#End Region


#Region "mobile phone setting dialog"

    ''' <summary>
    ''' Runs when the settings dialog confirms a profile and its options. The reconnect decision is
    ''' taken before ProfileNrActive is overwritten: reconnect if the profile number changed or the
    ''' active profile's values changed. Options are saved every time. Profile 0 always disconnects
    ''' and shows "no partner profile selected". Otherwise, when something changed, the port is
    ''' released, Bluetooth is set up again for the new profile and its port is opened.
    ''' </summary>
    Private Sub OnEvent_PhoneConfig_ValueChanged(ByVal intProfileNo As Integer, ByVal intAutoForegroundOnEventPara As Integer, ByVal intAutoPhoneNoToNamePara As Integer, ByVal intAutoPhoneNoToNameSearchSortPara As Integer) Handles varfrmAppPhoneConfig.Event_PhoneConfig_ValueChanged
        Dim boPhonePortChange As Boolean = False

        ' ProfileNrActiveValueChange is read while the old profile number is still active, so it
        ' reflects edits to the current profile, not to the newly chosen one.
        If intProfileNo = clsPhoneGlobal.objConnectionConfigData.ProfileNrActive Then
            'the profile has not changed, check if the values of the active profile has changed
            If clsPhoneGlobal.objConnectionConfigData.ProfileNrActiveValueChange Then
                boPhonePortChange = True
            End If
        Else
            boPhonePortChange = True
        End If

        clsPhoneGlobal.objConnectionConfigData.ProfileNrActive = intProfileNo
        clsPhoneGlobal.objConnectionConfigData.LoadConnectionProfileActive()
        clsPhoneGlobal.objclsPhoneSettingData.AutoForegroundOnEvent = intAutoForegroundOnEventPara

        clsPhoneGlobal.objclsPhoneSettingData.AutoPhoneNoToName() = intAutoPhoneNoToNamePara
        clsPhoneGlobal.objclsPhoneSettingData.AutoPhoneNoToNameSearchSort() = intAutoPhoneNoToNameSearchSortPara
        clsPhoneGlobal.objclsPhoneSettingData.WriteAppPhoneSettings()

        Try
            If clsPhoneGlobal.objConnectionConfigData.ProfileNrActive = 0 Then
                Manage_SetPort("None")
                OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_CONNECTIONPROFILE_NONE_SELECTED)
                Exit Sub
            End If
            If boPhonePortChange = False Then Exit Sub

            ' The old port is released first, so SetBluetoothPhone and the later port opening
            ' start from a disconnected state.
            Manage_SetPort("None")

            Make_SetBluetoothPhone()

            Manage_SetPort(clsPhoneGlobal.objConnectionConfigData.ProfileActivePort)
        Catch ex As Exception

        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Before a Bluetooth connection starts, running GPRS is detected and the user is asked whether
    ''' to stop it; the answer is handled by MB_StopGPRSBeforeStartBT and this call returns without
    ''' connecting. Serial and "None" go straight to DoSetPort, and if the GPRS check itself throws,
    ''' the connection goes ahead as well.
    ''' </summary>
    Private Sub Manage_SetPort(ByVal strPortPara As String)
        Try
            If strPortPara = "Bluetooth" Then
                If Not ProntoMobilePhoneMenu.TheGPRS Is Nothing AndAlso _
                  ProntoMobilePhoneMenu.TheGPRS.IsGPRSRunning() Then
                    Pronto.StandardDialogs.MsgBox.Show(objclsStr.QuestionStopGPRSBeforeStartBT, Pronto.StandardDialogs.MsgBox.enButtons.Yes, Pronto.StandardDialogs.MsgBox.enDefaultBt.Button1, AddressOf MB_StopGPRSBeforeStartBT)
                    Exit Sub
                End If
            End If
        Catch ex As Exception

        End Try

        DoSetPort(strPortPara)
    End Sub
    ''' <summary>
    ''' Retry loop around SetPort. The flag is cleared before each try, and only ph_OnPortError sets
    ''' it again, when it gets the cannot-open message during SetPort. Example: two failures and
    ''' then success gives tries with counter 0, 1 and 2, and the loop stops after the third. An
    ''' early exit inside SetPort (no device, no registered device) leaves the flag False and also
    ''' ends the loop.
    ''' </summary>
    Private Sub DoSetPort(ByVal strPortPara As String)
        boErrorCanNotOpenPortHappens = False
        intConnectionTryCounter = 0
        While intConnectionTryCounter < C_CONNECTIONTRYS_MAX
            If "Bluetooth" = strPortPara Then
                m_boExpectedBTConnection = True
            End If
            SetPort(strPortPara)
            If boErrorCanNotOpenPortHappens = False Then
                'create in the info window
                Exit While
            End If
            boErrorCanNotOpenPortHappens = False
            intConnectionTryCounter += 1
        End While
    End Sub

    ''' <summary>
    ''' Callback of the GPRS question in Manage_SetPort. For Yes, GPRS is stopped and DoSetPort is
    ''' called directly, so the GPRS check is not repeated; any other answer leaves the phone
    ''' disconnected.
    ''' </summary>
    Private Sub MB_StopGPRSBeforeStartBT(ByVal result As DialogResult)
        Select Case result
            Case DialogResult.Yes
                'user wand the bluetooth connection back, before startign parser
                Try
                    If Not ProntoMobilePhoneMenu.TheGPRS Is Nothing Then
                        ProntoMobilePhoneMenu.TheGPRS.ExternStop()
                    End If
                Catch ex As Exception

                End Try
                DoSetPort("Bluetooth")
        End Select
    End Sub
    ''' <summary>
    ''' Opens one port attempt. For Bluetooth, a configured address that is registered with the
    ''' device layer is required, otherwise a notice is posted and nothing is opened. It announces
    ''' the start by list entry and speech, hands the port name to the device layer and updates the
    ''' connect button. Unlike StartPort, it does not call SetBluetoothPhone itself. A "Bluetooth
    ''' not started" exception is reported separately so AppPhone_Activated can detect when it
    ''' clears.
    ''' </summary>
    Private Sub SetPort(ByVal strPortPara As String)
        Dim strBTName As String = ""
        Dim strPortLangName As String = ""

        ' Status is reset before anything else, so an attempt that fails or exits early leaves the
        ' port reported as unusable.
        propStatusPhoneConnection = enPort.EN_PORT_NONE

        '------------------------------------------------------------------------------------
        GetLangName_Port(strPortPara, strPortLangName)

        If strPortPara = "Bluetooth" Then
            If clsPhoneGlobal.objConnectionConfigData.ProfileActiveBTAddress <> "" Then
                'set the GPRS Bluetooth Device, that is used in the last configuration

                Try
                    ' If the registration check throws, it is ignored and the attempt goes on to
                    ' read the phone name and set the port.
                    If Not clsPhoneGlobal.objclsphoneDeviceLevel.IsBTDeviceRegistered(clsPhoneGlobal.objConnectionConfigData.ProfileActiveBTAddress) Then
                        strRead = objclsStr.NoRegisteredBTDeviceSelected
                        strInfo = strRead
                        Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)

                        Focus_InfoList()
                        Exit Sub
                    End If
                Catch ex As Exception

                End Try

                'to get the to the info word
                Try
                    ' The Bluetooth name only adds to the announcement text; if reading it fails
                    ' the name is left out.
                    strBTName = clsPhoneGlobal.objclsphoneDeviceLevel.BTPhoneName
                Catch
                End Try
            Else
                strRead = objclsStr.NoDeviceSelected
                strInfo = strPortLangName & " " & strRead
                Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
                Focus_InfoList()
                Exit Sub
            End If
        End If

        strRead = objclsStr.StartSetPort
        ' Example: with the default strings and a serial port the entry reads "start set port"
        ' plus the localized serial name, with a trailing space because strBTName is empty.
        strInfo = strRead & " " & strPortLangName & " " & strBTName
        Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
        Focus_InfoList()
        ' Speak_InfoWindow stores this text so FormReader_ON_SpeechOut can drop its second readout
        ' when the info list is read again.
        Speak_InfoWindow(strInfo)

        '------------------------------------------------------------------------------------
        '    Port setting 
        '------------------------------------------------------------------------------------
        Try
            clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting = strPortPara
            ChangePhPort()
            ' Serial is marked usable right away; Bluetooth stays EN_PORT_NONE until
            ' ATCommandManager_ATCommand_PhoneReady.
            If strPortPara = "Serial" Then
                propStatusPhoneConnection = enPort.EN_PORT_SERIAL
            End If
            ' Shared across all instances of the form and written only after the device layer
            ' accepted the port without throwing.
            strStatusPhonePort = strPortPara

        Catch ex As Exception
            If ex.Message.StartsWith("Bluetooth not started") Then
                NoticeExceptionBluetoothNotStarted(ex)
            Else
                NoticeException(ex)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' When the settings dialog closes, the form comes back to the front with the info list
    ''' focused. Bluetooth is set up again and settings are written only when
    ''' boBluetoothConfigChange is True, and Make_SetBluetoothPhone clears that flag.
    ''' </summary>
    Private Sub OnEvent_frmAppPhoneConfigDone() Handles varfrmAppPhoneConfig.Event_Done

        Me.BringToFront()
        Focus_InfoList()

        'if bluetooth is set new in the 
        'varfrmAppPhoneConfig there can only be a change
        'if there is a bluetooth Change 
        If boBluetoothConfigChange Then
            Make_SetBluetoothPhone()
            ' Phone is set new
            clsPhoneGlobal.objclsPhoneSettingData.WriteAppPhoneSettings()
        End If


    End Sub

#Region " AppPhone_Activated"
    Private Sub AppPhone_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Try
            ' If the last entry was the Bluetooth-disabled notice and Bluetooth is now running, a
            ' neutral first entry is added; that also resets enShowInfoLast to standard, so the
            ' check does not fire again.
            If enShowInfoLast = enShowInfo.EN_SHOWINFO_BLUETOOTH_NOT_STARTED Then
                If clsPhoneGlobal.objclsphoneDeviceLevel.Get_IsBluetoothRunning() Then
                    strRead = objclsStr.FirstInfoListEntry
                    Input_InfoList(strRead, enShowInfo.EN_SHOWINFO_STANDARD)
                End If
            End If
        Catch ex As Exception

        End Try

        ' From now on event handlers may move focus to the info list so new entries are spoken.
        boStatusDlgActivate = True

    End Sub

    Private Sub OnMyDeactivate(ByVal sender As Object, ByVal e As System.EventArgs)
        'Avoide next incoming answer
        boStatusDlgActivate = False

    End Sub
#End Region

#Region "make call"

    Private Sub CallButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CallButton.Click
        On_MakePhoneCall()
    End Sub

    ''' <summary>
    ''' Opens the call dialog, pre-filled with the last number and name in
    ''' objclsCurrentPhoneNumberData. The dialog is created once and used again. The action is
    ''' refused, and the connection status is posted, unless the display status is connected.
    ''' </summary>
    Private Sub On_MakePhoneCall()


        'action is only possible if phonestatus is ready
        If Not IsPhoneActionPossible() Then Exit Sub

        If objfrmPhoneCall Is Nothing Then
            objfrmPhoneCall = New frmPhoneCall()
        End If
        objfrmPhoneCall.Init_frmPhoneCall(objclsCurrentPhoneNumberData.PhoneNumber, objclsCurrentPhoneNumberData.PhoneNumberName)
        objfrmPhoneCall.Show()
    End Sub

#End Region

#Region "S M S send"
    Private Sub SMSSendButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SMSSendButton.Click
        On_SMSWrite("", "")
    End Sub

    ''' <summary>
    ''' Opens the SMS text editor with an optional recipient; ph_Dial passes one for SMS requests,
    ''' while the button and the menu pass empty strings. The editor is kept between uses.
    ''' </summary>
    Private Sub On_SMSWrite(ByVal strPhoneNumberPara As String, ByVal strShowPara As String)
        'action is only possible if phonestatus is ready
        If Not IsPhoneActionPossible() Then Exit Sub

        If objfrmSendSMSWrite Is Nothing Then
            objfrmSendSMSWrite = New frmSendSMSWrite()
        End If
        objfrmSendSMSWrite.Init_frmSendSMSWrite(strPhoneNumberPara, strShowPara)

        objfrmSendSMSWrite.Show()

    End Sub

    ''' <summary>
    ''' Second step of sending an SMS: the text is kept in strSMSText, and the recipient dialog
    ''' opens; OnEvent_SendSMS_OnOK later sends strSMSText to the chosen number.
    ''' </summary>
    Public Sub OnEvent_SendSMSWrite_OnOK(ByVal strSMSTextPara As String, ByVal strPhoneNumberPara As String, ByVal strShowPara As String) Handles objfrmSendSMSWrite.Event_SendSMSWrite_OnOK
        strSMSText = strSMSTextPara

        If objfrmSendSMS Is Nothing Then
            objfrmSendSMS = New frmSendSMS()
        End If
        objfrmSendSMS.Init_frmSendSMS(strPhoneNumberPara, strShowPara)

        objfrmSendSMS.Show()

    End Sub
    Public Sub OnEvent_SendSMSWrite_OnCancel() Handles objfrmSendSMSWrite.Event_SendSMSWrite_OnCancel
        Me.BringToFront()
    End Sub


    ''' <summary>
    ''' An empty number only posts a notice. Otherwise the number is added to the shared number
    ''' list, becomes the current number and is dialled; a phone-not-ready failure gets its own
    ''' message, other failures the generic one.
    ''' </summary>
    Private Sub Event_PhoneCall_OnOK(ByVal strPhoneNoPara As String, ByVal strShowStrPara As String) Handles objfrmPhoneCall.Event_PhoneCall_OnOK
        If strPhoneNoPara.Length = 0 Then
            strRead = objclsStr.PhoneCall_NoPhoneNo
            Input_InfoList(strRead, enShowInfo.EN_SHOWINFO_STANDARD)
            Focus_InfoList()
        Else
            clsPhoneGlobal.objvsclsCurrentPhoneNumber.AddPhoneNumber(strPhoneNoPara, strShowStrPara)

            objclsCurrentPhoneNumberData.PhoneNumber = strPhoneNoPara
            objclsCurrentPhoneNumberData.PhoneNumberName = strShowStrPara

            Try
                clsPhoneGlobal.objclsphoneDeviceLevel.Dial(strPhoneNoPara)
            Catch ex As Exception
                If ex.Message.StartsWith(C_EXCEPTION_MESSAGE_PHONENOTREADY) Then
                    NoticeExceptionPhoneNotReady(ex)
                Else
                    NoticeException(ex)
                End If
            End Try

        End If
    End Sub

    Private Sub Event_PhoneCall_OnCancel() Handles objfrmPhoneCall.Event_PhoneCall_OnCancel
        Me.BringToFront()
    End Sub


    ''' <summary>
    ''' Sends strSMSText, set earlier by the editor or the SMS dialog, and posts the index returned
    ''' by the device layer. Example with the default strings: number 12345, no name, index 4 gives
    ''' "Send S M S : prearranged 12345 S M S: 4"; with a name, the name comes before the number.
    ''' </summary>
    Private Sub OnEvent_SendSMS_OnOK(ByVal strPhoneNoPara As String, ByVal strShowPara As String) Handles objfrmSendSMS.Event_SendSMS_OnOK
        Dim intIndex As Integer

        If strPhoneNoPara.Length = 0 Then
            strRead = objclsStr.SendSMS_NoPhoneNo
            Input_InfoList(strRead, enShowInfo.EN_SHOWINFO_STANDARD)
            Focus_InfoList()
        Else

            clsPhoneGlobal.objvsclsCurrentPhoneNumber.AddPhoneNumber(strPhoneNoPara, strShowPara)

            objclsCurrentPhoneNumberData.PhoneNumber = strPhoneNoPara
            objclsCurrentPhoneNumberData.PhoneNumberName = strShowPara

            Try
                intIndex = clsPhoneGlobal.objclsphoneDeviceLevel.SendSMS(strPhoneNoPara, strSMSText)
                If strShowPara.Length = 0 Then
                    'tel no only
                    strRead = objclsStr.SendSMSPrearranged & " " & strPhoneNoPara & " " & objclsStr.strName_SMS & ": " & intIndex.ToString
                Else
                    'actuell phone number
                    strRead = objclsStr.SendSMSPrearranged & " " & strShowPara & " " & strPhoneNoPara & " " & objclsStr.strName_SMS & ": " & intIndex.ToString
                End If
                Input_InfoList(strRead, enShowInfo.EN_SHOWINFO_STANDARD)

            Catch ex As Exception
                If ex.Message.StartsWith(C_EXCEPTION_MESSAGE_PHONENOTREADY) Then
                    NoticeExceptionPhoneNotReady(ex)
                Else
                    NoticeException(ex)
                End If
            End Try
        End If

    End Sub

    Private Sub Event_SendSMS_OnCancel() Handles objfrmSendSMS.Event_SendSMS_OnCancel

        Try
            Me.BringToFront()
        Catch
        End Try
    End Sub
#End Region

#Region "SMS Dialog"

    Private Sub Event_frmSMS_Done(ByVal intVAl As Integer) Handles objfrmSMS.Event_Done
        Try
            Me.BringToFront()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Reply path from the SMS list: a non-zero Length counts as True, so only a non-empty number
    ''' is recorded as the current number. The recipient dialog is always opened, with an empty name
    ''' when no number was passed.
    ''' </summary>
    Private Sub Event_frmSMS_SendTo(ByVal strPhoneNo As String, ByVal strPhoneNoName As String, ByVal strSMSTextPara As String) Handles objfrmSMS.Event_SMS_SEND
        If strPhoneNo.Length Then
            'adressee is to set
            clsPhoneGlobal.objvsclsCurrentPhoneNumber.AddPhoneNumber(strPhoneNo, strPhoneNoName)
            objclsCurrentPhoneNumberData.PhoneNumber = strPhoneNo
            objclsCurrentPhoneNumberData.PhoneNumberName = strPhoneNoName
        End If
        strSMSText = strSMSTextPara

        If objfrmSendSMS Is Nothing Then
            objfrmSendSMS = New frmSendSMS()
        End If
        If strPhoneNo.Length = 0 Then
            objfrmSendSMS.Init_frmSendSMS(strPhoneNo, "")
        Else
            objfrmSendSMS.Init_frmSendSMS(strPhoneNo, strPhoneNoName)
        End If
        objfrmSendSMS.Show()
    End Sub

    ''' <summary>
    ''' Cancelling a running read resets the AT command manager through its shared Init method and
    ''' then refreshes the SMS list from the data that is already there.
    ''' </summary>
    Private Sub Event_frmSMS_CANCELREADINGSMS() Handles objfrmSMS.Event_CANCELREADINGSMS
        Try
            vsclsATCommandManager.Init_vsclsATCommandManager()
            objfrmSMS.Actualisation()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Read order: the SMS store is opened for reading, the device layer starts reading all
    ''' messages, and then the form is cleared to wait for results.
    ''' ATCommandManager_ATCommand_OnSMSReadAllFinished completes the read later.
    ''' </summary>
    Private Sub Event_frmSMS_SMS_READALL_NEW() Handles objfrmSMS.Event_SMS_READALL_NEW
        Try
            clsPhoneGlobal.objvsclsSMS.StartRead()
            'starts at read at bluetooth port
            'this event triggers then the actions in the
            'phone class
            clsPhoneGlobal.objclsphoneDeviceLevel.ReadSMSAll()

            objfrmSMS.Init_frmSMS()
            objfrmSMS.ResetOnReadSMS()
            objfrmSMS.Show()
        Catch err As Exception

        End Try
    End Sub

    Private Sub SMSReadButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SMSReadButton.Click
        On_SMSDialog()
    End Sub

    ''' <summary>
    ''' Shows the stored SMS list without the connection check and without reading from the phone.
    ''' </summary>
    Private Sub On_ShowSMSDialog()
        Try
            If objfrmSMS Is Nothing Then
                objfrmSMS = New frmSMS()
            End If
            objfrmSMS.Init_frmSMS()
            objfrmSMS.Actualisation()
            objfrmSMS.Show()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Needs a connected phone. If the dialog's propShowModus is 0, the existing dialog is only
    ''' shown and no reading starts. Otherwise all SMS are read again. If setting up or showing the
    ''' dialog fails after the read has started, the form is discarded and created once more.
    ''' </summary>
    Private Sub On_SMSDialog()
        Try
            'action is only possible if phonestatus is ready
            If Not IsPhoneActionPossible() Then Exit Sub

            If objfrmSMS Is Nothing Then
                objfrmSMS = New frmSMS()
            End If

            Try
                objfrmSMS.Init_frmSMS()
                If objfrmSMS.propShowModus = 0 Then
                    objfrmSMS.Show()
                    Exit Sub
                End If
            Catch ex As Exception

            End Try

            clsPhoneGlobal.objvsclsSMS.StartRead()
            clsPhoneGlobal.objclsphoneDeviceLevel.ReadSMSAll()

            Try
                objfrmSMS.Init_frmSMS()
                objfrmSMS.ResetOnReadSMS()
                objfrmSMS.Show()
            Catch ex As Exception
                objfrmSMS = Nothing
                objfrmSMS = New frmSMS()
                objfrmSMS.Init_frmSMS()
                objfrmSMS.ResetOnReadSMS()
                objfrmSMS.Show()
            End Try
        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "buttons"
    Private Sub AnswerButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AnswerButton.Click
        ph_Answer()
    End Sub

    Private Sub HangUpButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles HangUpButton.Click
        ph_HangUp()
    End Sub

    Private Sub PortSwitchButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PortSwitchButton.Click
        OnPortSwitch()
    End Sub

    Private Sub SettingButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SettingButton.Click
        On_Setting()
    End Sub
#End Region

#Region "port switch"
    ''' <summary>
    ''' Brings the UI in line with the device layer's PortSetting. The connection polling timer runs
    ''' only while a port is set. The button shows the disconnect label when PortSetting equals the
    ''' active profile's port, otherwise the connect label, each followed by the localized port
    ''' name, or by "None" when profile 0 is active. The text is copied into the FormReader speech
    ''' and braille data so screen reading matches.
    ''' </summary>
    Private Sub ChangePhPort()
        Dim strPortLangName As String = ""

        GetLangName_Port(clsPhoneGlobal.objConnectionConfigData.ProfileActivePort, strPortLangName)

        If clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting = "None" Then
            PhoneConnectionTimer.Enabled = False
        Else
            PhoneConnectionTimer.Enabled = True
        End If

        If clsPhoneGlobal.objConnectionConfigData.ProfileNrActive = 0 Then
            GetLangName_Port("None", strPortLangName)
        End If

        If clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting = clsPhoneGlobal.objConnectionConfigData.ProfileActivePort Then
            PortSwitchButton.Text = objclsStr.Control_PortSwitchButton_Disconnect & " " & strPortLangName
            Try
                FormReader.LocalisationData(PortSwitchButton).speech = clsGlobalVS.ArrangeString(objclsStr.Control_PortSwitchButton_Disconnect, clsGlobalVS.ENUM_CONTROL_TYP.LABEL) & " " & strPortLangName
                FormReader.LocalisationData(PortSwitchButton).braille = clsGlobalVS.ArrangeString(objclsStr.Control_PortSwitchButton_Disconnect, clsGlobalVS.ENUM_CONTROL_TYP.LABEL) & " " & strPortLangName
            Catch ex As Exception

            End Try
        Else
            PortSwitchButton.Text = objclsStr.Control_PortSwitchButton_Connect & " " & strPortLangName
            Try
                FormReader.LocalisationData(PortSwitchButton).speech = clsGlobalVS.ArrangeString(objclsStr.Control_PortSwitchButton_Connect, clsGlobalVS.ENUM_CONTROL_TYP.LABEL) & " " & strPortLangName
                FormReader.LocalisationData(PortSwitchButton).braille = clsGlobalVS.ArrangeString(objclsStr.Control_PortSwitchButton_Connect, clsGlobalVS.ENUM_CONTROL_TYP.LABEL) & " " & strPortLangName
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Connect or disconnect is chosen from the button text: the default "con&amp;nect" is a prefix
    ''' of the connect label but not of "discon&amp;nect", so the prefix test separates the two.
    ''' Disconnecting also sets the manual-disconnect status text.
    ''' </summary>
    Private Sub OnPortSwitch()
        If PortSwitchButton.Text.StartsWith(objclsStr.Control_PortSwitchButton_Connect) Then
            Manage_SetPort(clsPhoneGlobal.objConnectionConfigData.ProfileActivePort)
        Else
            Manage_SetPort("None")
            OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_MANUAL)
        End If
    End Sub

    ''' <summary>
    ''' The dialog opens with the current profile and options; its answers come back through
    ''' OnEvent_PhoneConfig_ValueChanged and OnEvent_frmAppPhoneConfigDone.
    ''' </summary>
    Private Sub On_Setting()
        Try
            varfrmAppPhoneConfig.Init_frmAppPhoneConfig(clsPhoneGlobal.objConnectionConfigData.ProfileNrActive, clsPhoneGlobal.objclsPhoneSettingData.AutoForegroundOnEvent, clsPhoneGlobal.objclsPhoneSettingData.AutoPhoneNoToName, clsPhoneGlobal.objclsPhoneSettingData.AutoPhoneNoToNameSearchSort)
            varfrmAppPhoneConfig.Show()
        Catch
        End Try
    End Sub
#End Region

#Region "make bluetooth phone"

    ''' <summary>
    ''' Sets up Bluetooth for the active profile's address and channel settings in the device layer,
    ''' with progress entries before and after. It clears boBluetoothConfigChange first, so a
    ''' pending change is counted as handled even if setup throws. It does not open the port;
    ''' callers follow with Manage_SetPort when a connection is wanted.
    ''' </summary>
    Private Sub Make_SetBluetoothPhone()
        Dim strBTName As String = ""

        GetLangName_Port("Bluetooth", strBTName)

        boBluetoothConfigChange = False

        strRead = objclsStr.BluetoothStartInit
        Input_InfoList(strRead & " " & strBTName, enShowInfo.EN_SHOWINFO_STANDARD)

        Focus_InfoList()
        Try
            '-------------------------------------
            'Init Bluetooth and make class object
            '-------------------------------------
            clsPhoneGlobal.objclsphoneDeviceLevel.SetBluetoothPhone(clsPhoneGlobal.objConnectionConfigData.ProfileActiveBTAddress, clsPhoneGlobal.objConnectionConfigData.ProfileActiveChannelChoice, clsPhoneGlobal.objConnectionConfigData.ProfileActiveChannel)

            strRead = objclsStr.BluetoothInit
            Input_InfoList(strRead & " " & strBTName, enShowInfo.EN_SHOWINFO_STANDARD)
            Focus_InfoList()
        Catch ex As Exception
            NoticeException(ex)
        End Try

    End Sub

#End Region

#Region "public interfaces: bluetooth port"
    Public Function Get_IsBTPortCreated() As Boolean
        Return clsPhoneGlobal.objclsphoneDeviceLevel.boIsBTPortCreated
    End Function

    ''' <summary>
    ''' Called from outside when GPRS needs the link: the port is released, the status shows
    ''' "stopped because of GPRS", and the thread then blocks for one second so the serial or
    ''' Bluetooth link can drop before the caller goes on.
    ''' </summary>
    Public Sub ExternStopBluetoothConnection()
        Try
            Try
                propStatusPhoneConnection = enPort.EN_PORT_NONE
                clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting = "None"
                ChangePhPort()
                OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_GPRS)
            Catch ex As Exception

            End Try

            'sleep 1 second time to drop connection to serial or bluetooth connection
            System.Threading.Thread.Sleep(1000)
        Catch ex As Exception

        End Try
    End Sub
#End Region


#Region "Form reader rebuild to make debug window w/o form reader"
    ''' <summary>
    ''' Filters what the screen reader says. Messages about the focused element get the application
    ''' name in front. For the control whose Left:Top matches the info list box, text that starts
    ''' with the string last given to Speak_InfoWindow is counted: the first matching readout
    ''' passes, and the second is blanked and ends the filtering until the next Speak_InfoWindow.
    ''' Controls are matched by position only, so another control at the same coordinates would be
    ''' handled the same way.
    ''' </summary>
    Private Sub FormReader_ON_SpeechOut(ByVal C As Pronto.FormReader.clsControl, ByRef content As String, ByRef label As String, ByRef ContentSpeechControl As Pronto.ParserControl) Handles FormReader.ON_SpeechOut

        If Pronto.FormReader.IsFocusedElementMessage Then
            content = objclsStr.txt_ApplicationPhone & " " & content
            Exit Sub
        End If

        'make possible double speaking, because of the lag between information and msgboxes
        '------------------------------------------------
        'get info text which msgbox the text means
        Dim strName As String = ""
        If Not content Is Nothing Then strName = content
        If Not label Is Nothing Then strName = strName & label
        '------------------------------------------------

        Select Case (C.C.Left.ToString & ":" & C.C.Top.ToString)

            Case (InfoListBox.Left.ToString & ":" & InfoListBox.Top.ToString)
                Try
                    If Not (strSpeak.Length = 0) Then
                        If strName.StartsWith(strSpeak) Then
                            intSpeakSpeakStrCounter += 1
                            If intSpeakSpeakStrCounter >= 2 Then
                                'speak info window speach already -> point delete
                                content = ""
                                label = ""
                                strSpeak = ""
                                intSpeakSpeakStrCounter = 0
                            End If
                        End If
                    End If
                Catch ex As Exception

                End Try
        End Select
    End Sub
#End Region

#Region "Events: Bluetooth"

    ''' <summary>
    ''' Handlers are attached in MyNew but are empty, so Bluetooth connect and disconnect notices
    ''' from the library change nothing here; connection loss reaches the form through
    ''' ph_OnPhoneLostConnection instead.
    ''' </summary>
    Private Sub OnEventConnection(ByVal Device As ProntoLib.BluetoothEx.BluetoothDevice, _
                                  ByVal ConnectionHandle As Short, _
                                  ByVal LinkType As ProntoLib.BluetoothEx.BT_LINK_TYPE, _
                                  ByVal Encrypted As Boolean)

    End Sub

    Private Sub OnEventDisconnection(ByVal Device As ProntoLib.BluetoothEx.BluetoothDevice, ByVal ConnectionHandle As Short, ByVal Reason As Byte)

    End Sub


#End Region

#Region "public phone interfaces ... just to hang up"

    ''' <summary>
    ''' Raised by the device layer: the port is released, the status is set to connection lost, and
    ''' the notice is added. With AutoForegroundOnEvent = 1 the form is brought forward and the
    ''' notice is focused; otherwise it is focused only if the form is already active.
    ''' </summary>
    Private Sub ph_OnPhoneLostConnection()
        Dim strRead As String = objclsStr.ConnectionToPhoneLost


        Manage_SetPort("None")
        OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_CONNECTIONLOST)

        Input_InfoList(strRead, enShowInfo.EN_SHOWINFO_STANDARD)

        If clsPhoneGlobal.objclsPhoneSettingData.AutoForegroundOnEvent = 1 Then
            'show alse front screen about event
            Me.BringToFront()
            Focus_InfoList()
        Else
            'if not: only speak always the info list window
            If Not boStatusDlgActivate Then
                Exit Sub
            End If
            Focus_InfoList()
        End If

    End Sub

    ''' <summary>
    ''' Every port error marks the connection unusable. The exact cannot-open message only sets the
    ''' retry flag that DoSetPort and DoStartPort test, and it posts text only when
    ''' intConnectionTryCounter is at least 2, so with three tries (0, 1, 2) only the last failure
    ''' is shown. The Bluetooth port-creation error has its own text, and anything else is
    ''' translated by GetExceptionTextLang.
    ''' </summary>
    Private Sub ph_OnPortError(ByVal strError As String)

        Dim strInfo As String

        propStatusPhoneConnection = enPort.EN_PORT_NONE

        strRead = objclsStr.ErrorPort

        If C_EXCEPTION_MESSAGE_CANNOTOPENCOMPORT = strError Then
            boErrorCanNotOpenPortHappens = True
            'only when the port can not be opened 3 times ~ 15 secund create the error 
            If intConnectionTryCounter >= 2 Then
                strInfo = objclsStr.ErrorCanNotOpenPort
                Input_InfoList(strRead & " " & strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
            End If
        Else
            If "ERROR Bluetooth Com Port Create" = strError Then
                strInfo = objclsStr.ErrorBluetoothComPortCreate
                Input_InfoList(strRead & " " & strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
            Else
                GetExceptionTextLang(strError)
                Input_InfoList(strRead & " " & strError, enShowInfo.EN_SHOWINFO_STANDARD)
            End If
        End If

        If Not boStatusDlgActivate Then
            ' speak tutor help text
            Exit Sub
        End If
        Focus_InfoList()

    End Sub

    ''' <summary>
    ''' Lets the device layer switch its polling timer through an event, because the timer belongs
    ''' to this form.
    ''' </summary>
    Private Sub ph_OnComPollingTimerEnable(ByVal boEnable As Boolean)
        PhoneComPollingTimer_Enable(boEnable)

    End Sub

    Private Sub ph_OnInfoDial(ByVal strPhoneNumber As String)
        Input_InfoList(objclsStr.strName_Dial & " " & strPhoneNumber, enShowInfo.EN_SHOWINFO_STANDARD)

        'speack infolist about parser call
        If Not boStatusDlgActivate Then
            ' speak tutor help text
            Exit Sub
        End If
        Focus_InfoList()

    End Sub

    ''' <summary>
    ''' Runs only in debug mode. The developer helper is created on first use with its two handlers
    ''' attached once, and outgoing info is passed to it only while its Running flag is set.
    ''' </summary>
    Private Sub ph_OnInfo(ByVal strInfo As String)

        If m_intDebugLogAtCommands = 0 Then
            Exit Sub
        End If

        'start system wide without action if at command
        Try
            If objfrmDevelopHelper Is Nothing Then
                objfrmDevelopHelper = New frmDeveloperHelper()

                AddHandler objfrmDevelopHelper.OnSendATCommand, AddressOf frmDevelopHelper_OnSendATCommand
                AddHandler objfrmDevelopHelper.Event_Done, AddressOf frmDevelopHelper_OnEvent_Done
            End If

            ' in the case, theres is info, but the dvelop helper not running and 
            ' AT commans are disabled, because it makes only trouble
            If objfrmDevelopHelper.Running Then
                objfrmDevelopHelper.Input_OutgoingList(strInfo)
            End If
        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Entry point used through Del_ph_Dial. The number is first reduced to its raw dial form
    ''' (CheckPhoneNumberDialDirect changes it ByRef), stored as current and added to the number
    ''' list. Then, by DialTyp, it is dialled directly, the call dialog is opened, or the SMS editor
    ''' is opened. intProcessState returns WAIT_FINISHED if a direct dial is refused for lack of
    ''' connection, FAULT if something throws, and READY otherwise, also when the dialog paths
    ''' refuse on their own.
    ''' </summary>
    Private Sub ph_Dial(ByVal strDialToPara As String, ByVal strShow As String, ByVal DialTyp As Integer, ByRef intProcessState As Integer)
        Try

            'this is for the case, that no ViaVoice for direct dialing is installed
            If CheckPhoneNumberDialDirect(strDialToPara) = False Then
                ' A direct dial is turned into the dialog path only when the number check returns
                ' False, which happens only when GetRawDialPhoneNumber throws.
                If DialTyp = PhoneDeviceLevel.enDialTyp.EN_DIALTYP_DIALDIRECT Then
                    DialTyp = PhoneDeviceLevel.enDialTyp.EN_DIALTYP_DIALDIALOG
                End If
            End If

            objclsCurrentPhoneNumberData.PhoneNumber = strDialToPara
            objclsCurrentPhoneNumberData.PhoneNumberName = strShow
            clsPhoneGlobal.objvsclsCurrentPhoneNumber.AddPhoneNumber(strDialToPara, strShow)

            If DialTyp = PhoneDeviceLevel.enDialTyp.EN_DIALTYP_DIALDIRECT Then
                Me.BringToFront()
                ' not make execption message, if they are fired when dial
                If (Not IsPhoneActionPossible()) Then
                    intProcessState = PhoneDeviceLevel.enProcessState.EN_PROCESSSTATE_WAIT_FINISHED
                    Exit Sub
                End If
                clsPhoneGlobal.objclsphoneDeviceLevel.Dial(strDialToPara)
            End If

            If DialTyp = PhoneDeviceLevel.enDialTyp.EN_DIALTYP_DIALDIALOG Then
                Me.BringToFront()
                On_MakePhoneCall()
            End If

            If DialTyp = PhoneDeviceLevel.enDialTyp.EN_DIALTYP_SMSSEND Then
                Me.BringToFront()
                On_SMSWrite(strDialToPara, strShow)
            End If
            intProcessState = PhoneDeviceLevel.enProcessState.EN_PROCESSSTATE_READY
        Catch ex As Exception
            If ex.Message.StartsWith(C_EXCEPTION_MESSAGE_PHONENOTREADY) Then
                NoticeExceptionPhoneNotReady(ex)
            Else
                NoticeException(ex)
            End If

            intProcessState = PhoneDeviceLevel.enProcessState.EN_PROCESSSTATE_FAULT
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the caller's number with the raw dial form from
    ''' vsclsCurrentPhoneNumber.GetRawDialPhoneNumber. The result is True whenever that conversion
    ''' does not throw, whatever the number's length, and False only on an exception, in which case
    ''' the number is left as it was.
    ''' </summary>
    Private Function CheckPhoneNumberDialDirect(ByRef strDialPhoneNumber As String) As Boolean
        Try
            Dim boNoCallIsPossible As Boolean = True

            strDialPhoneNumber = vsclsCurrentPhoneNumber.GetRawDialPhoneNumber(strDialPhoneNumber)

            If strDialPhoneNumber.Length <= 5 Then
                boNoCallIsPossible = False
            End If

            Return True

        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only phone-not-ready failures are reported; any other exception from Answer is dropped
    ''' without a message. ph_HangUp does the same.
    ''' </summary>
    Private Sub ph_Answer()

        Try
            clsPhoneGlobal.objclsphoneDeviceLevel.Answer()
        Catch ex As Exception
            If ex.Message.StartsWith(C_EXCEPTION_MESSAGE_PHONENOTREADY) Then
                NoticeExceptionPhoneNotReady(ex)
            End If
        End Try
    End Sub
    Private Sub ph_CheckSignalQuality()
        Try
            clsPhoneGlobal.objclsphoneDeviceLevel.CheckSignalQuality()
        Catch

        End Try
    End Sub

    Private Sub ph_CheckPhoneBattery()
        Try
            clsPhoneGlobal.objclsphoneDeviceLevel.CheckPhoneBattery()
        Catch

        End Try
    End Sub

    Private Sub ph_HangUp()
        Try
            clsPhoneGlobal.objclsphoneDeviceLevel.HangUp()
        Catch ex As Exception
            If ex.Message.StartsWith(C_EXCEPTION_MESSAGE_PHONENOTREADY) Then
                NoticeExceptionPhoneNotReady(ex)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Every failure of Mute is reported as "phone not ready", whatever its message.
    ''' </summary>
    Private Sub ph_Mute(ByVal intModus As Integer)
        Try
            clsPhoneGlobal.objclsphoneDeviceLevel.Mute(intModus)
        Catch ex As Exception
            NoticeExceptionPhoneNotReady(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Once the phone storage information has been collected, the device layer starts reading all
    ''' SMS with it; the result comes back through ATCommandManager_ATCommand_OnSMSReadAllFinished.
    ''' </summary>
    Private Sub ph_ATCommandManager_ATCommand_CheckPhoneStorageDone()
        'if new sms in other SM memory are established the 
        'sms storage information, start read all now

        clsPhoneGlobal.objclsphoneDeviceLevel.ReadSMSAllWithPhoneStorageInfo()
    End Sub

#End Region

#Region "public phone interfaces ... just to hang up"
    Private Sub ATCommandManager_ATCommand_Done()

    End Sub

    ''' <summary>
    ''' Same debug path as ph_OnInfo: AT manager info is written to the helper's outgoing list, and
    ''' only in debug mode while the helper is running.
    ''' </summary>
    Private Sub ATCommandManager_Info(ByVal strInfo As String)

        If m_intDebugLogAtCommands = 0 Then
            Exit Sub
        End If

        'start system wide without action if at command
        Try
            If objfrmDevelopHelper Is Nothing Then
                objfrmDevelopHelper = New frmDeveloperHelper()
                AddHandler objfrmDevelopHelper.OnSendATCommand, AddressOf frmDevelopHelper_OnSendATCommand
                AddHandler objfrmDevelopHelper.Event_Done, AddressOf frmDevelopHelper_OnEvent_Done
            End If

            ' in the case, theres is info, but the dvelop helper not running and 
            ' AT commans are disabled, because it makes only trouble
            If objfrmDevelopHelper.Running Then
                objfrmDevelopHelper.Input_OutgoingList(strInfo)
            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Raw phone answers go to the helper's incoming list, so the developer window shows both
    ''' directions of the AT dialogue.
    ''' </summary>
    Private Sub ATCommandManager_RawResponse(ByVal strInfo As String)

        If m_intDebugLogAtCommands = 0 Then
            Exit Sub
        End If

        'start system wide without action if at command
        Try
            If objfrmDevelopHelper Is Nothing Then
                objfrmDevelopHelper = New frmDeveloperHelper()
                AddHandler objfrmDevelopHelper.OnSendATCommand, AddressOf frmDevelopHelper_OnSendATCommand
                AddHandler objfrmDevelopHelper.Event_Done, AddressOf frmDevelopHelper_OnEvent_Done
            End If

            ' in the case, theres is info, but the dvelop helper not running and 
            ' AT commans are disabled, because it makes only trouble
            If objfrmDevelopHelper.Running Then
                objfrmDevelopHelper.Input_IncomingList(strInfo)
            End If
        Catch

        End Try
    End Sub
    ''' <summary>
    ''' The status line is redrawn only when the reported value differs from the stored one, so
    ''' repeated polling with an unchanged signal does not refresh the text box.
    ''' </summary>
    Private Sub ATCommandManager_ATCommand_Signalquality(ByVal strSignalQuality As String)


        If strSignalQuality <> clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_SIGNALQUALITY Then
            'if difference, 
            'set status String and
            clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_SIGNALQUALITY = strSignalQuality
            'change status line
            DisplayStatus()
        End If

    End Sub

    ''' <summary>
    ''' Same change-only update for the battery value; DisplayStatus adds the percent sign.
    ''' </summary>
    Private Sub ATCommandManager_ATCommand_BatteryCharge(ByVal strBatteryCharge As String)

        If strBatteryCharge <> clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_BATTERY() Then
            'if modify the value and change the status line

            clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_BATTERY() = strBatteryCharge
            DisplayStatus()
        End If


    End Sub
    ''' <summary>
    ''' Error code 1 posts "SMS sent" with the local time, and 0 posts the same text with the error
    ''' term in front; any other code posts nothing. The time is added inside its own Try, so a
    ''' clock failure only drops the time.
    ''' </summary>
    Private Sub ATCommandManager_ATCommand_OnSMSSend(ByVal intErrorCode As Integer)
        Dim strInfo As String

        'initiated from the phone
        If intErrorCode = 1 Then
            strRead = objclsStr.SMSSent
            Try
                strRead = strRead & " " & Pronto.DateTime.Time2HMSStr(Pronto.DateTime.GetLocalTime)
            Catch
            End Try

            Input_InfoList(strRead, enShowInfo.EN_SHOWINFO_STANDARD)
            If Not boStatusDlgActivate Then
                ' speak tutor help text
                Exit Sub
            End If
            Focus_InfoList()

        End If

        If intErrorCode = 0 Then
            'crate info, that the error code is not null, 
            strInfo = objclsStr.ErrorTerm
            strRead = objclsStr.SMSSent
            Try
                strRead = strRead & " " & Pronto.DateTime.Time2HMSStr(Pronto.DateTime.GetLocalTime)
            Catch
            End Try
            strInfo = strInfo & " " & strRead
            Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
            If Not boStatusDlgActivate Then
                ' speak tutor help text
                Exit Sub
            End If
            Focus_InfoList()
        End If
    End Sub

    ''' <summary>
    ''' A new SMS is announced by storage index and read at once. CInt on the index string throws
    ''' for text that is not a number, and that is reported through NoticeException. The outer Try
    ''' makes sure a failure while announcing cannot escape the event.
    ''' </summary>
    Private Sub ATCommandManager_ATCommand_OnSMSReceived(ByVal strStorage As String, ByVal strSMSIndex As String)
        Try
            'before speak help about this event show application
            If clsPhoneGlobal.objclsPhoneSettingData.AutoForegroundOnEvent = 1 Then
                Me.BringToFront()
            End If

            Input_InfoList(objclsStr.strName_SMS & " " & strSMSIndex & " " & objclsStr.strName_SMSReceived, enShowInfo.EN_SHOWINFO_STANDARD)

            Focus_InfoList()

            Try
                'read a new SMS at at once 
                clsPhoneGlobal.objclsphoneDeviceLevel.ReadSMS(strStorage, CInt(strSMSIndex))
            Catch ex As Exception
                NoticeException(ex)
            End Try

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' The caller's number becomes the current number. If the number is non-empty and
    ''' AutoPhoneNoToName is non-zero, the contacts are searched for a name in the configured sort
    ''' order. Example with the default strings: number 12345 with no match gives "call 12345", and
    ''' with a found name it gives "call", the name, " , 12345". The number is then added to the
    ''' shared list so the call dialog can offer it.
    ''' </summary>
    Private Sub ATCommandManager_ATCommand_OnIncomingCall(ByVal strPhoneNoPara As String)


        If clsPhoneGlobal.objclsPhoneSettingData.AutoForegroundOnEvent = 1 Then
            Me.BringToFront()
        End If

        'set the currecnt phone number 
        objclsCurrentPhoneNumberData.PhoneNumber = strPhoneNoPara
        objclsCurrentPhoneNumberData.PhoneNumberName = ""

        Dim strShow As String = ""
        If objclsCurrentPhoneNumberData.PhoneNumber.Length Then
            If Not clsPhoneGlobal.objclsPhoneSettingData.AutoPhoneNoToName = 0 Then
                'if the phone is set to display the name for incoming calls
                Pronto.Applications.Phone.clsPhoneContacts.Search_NameForCallPhoneNo(objclsCurrentPhoneNumberData.PhoneNumber, clsPhoneGlobal.objclsPhoneSettingData.AutoPhoneNoToNameSearchSort, strShow)
            End If
        End If
        objclsCurrentPhoneNumberData.PhoneNumberName = strShow
        '-------------------------------------------------------------------------------------------------


        If strShow.Length = 0 Then
            Input_InfoList(objclsStr.strName_Call & " " & strPhoneNoPara, enShowInfo.EN_SHOWINFO_STANDARD)
        Else
            Input_InfoList(objclsStr.strName_Call & " " & objclsCurrentPhoneNumberData.PhoneNumberName & " , " & strPhoneNoPara, enShowInfo.EN_SHOWINFO_STANDARD)
        End If


        'call shown -> set the dialog automatical
        clsPhoneGlobal.objvsclsCurrentPhoneNumber.AddPhoneNumber(strPhoneNoPara, strShow)


        If Not boStatusDlgActivate Then
            ' speak tutor help text
            Exit Sub
        End If
        Focus_InfoList()
    End Sub

    ''' <summary>
    ''' The number of messages to read is forwarded only if the SMS dialog already exists; with no
    ''' dialog the count is dropped.
    ''' </summary>
    Private Sub ATCommandManager_ATCommand_StartSMSRead(ByVal intCounter As Integer)
        If objfrmSMS Is Nothing Then
            Exit Sub
        End If
        objfrmSMS.SMSReadCounter(intCounter)
    End Sub

    ''' <summary>
    ''' Ends a read-all run: the reading status is marked finished, the storage counter is reset,
    ''' and the SMS store is always closed with EndRead. The dialog is filled on success (1) or
    ''' shows a read error otherwise. If the dialog was never opened, it is created here so the
    ''' result is always shown.
    ''' </summary>
    Private Sub ATCommandManager_ATCommand_OnSMSReadAllFinished(ByVal intSuccess As Integer)

        clsPhoneGlobal.objclsPhoneSettingData.StatusReadingAllSMS = PhoneSettingData.SMStoReadStatuses.All_SMS_read_FINISHED

        If objfrmSMS Is Nothing Then
            objfrmSMS = New frmSMS()
            objfrmSMS.Init_frmSMS()
        End If

        clsPhoneGlobal.objclsPhoneSettingData.StorageCounterCurrent = 0

        If intSuccess = 1 Then
            clsPhoneGlobal.objvsclsSMS.EndRead()
            objfrmSMS.FillPhoneList()
        Else
            clsPhoneGlobal.objvsclsSMS.EndRead()
            objfrmSMS.ReadError()
        End If

        objfrmSMS.Show()
    End Sub


    ''' <summary>
    ''' Builds "ready port" plus the localized port name, and the Bluetooth name when the port is
    ''' Bluetooth, then marks the connection usable.
    ''' </summary>
    Private Sub ATCommandManager_ATCommand_PhoneReady()
        Dim strPhonePortLangName As String = ""

        GetLangName_Port(clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting, strPhonePortLangName)

        strInfo = objclsStr.strName_Ready & " " & objclsStr.strName_Port & " " & strPhonePortLangName

        If clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting = "Bluetooth" Then
            'if bluetooth, get bluetooth name
            Try
                strInfo = strInfo & " " & clsPhoneGlobal.objclsphoneDeviceLevel.BTPhoneName
            Catch
            End Try
        End If

        Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)

        If boStatusDlgActivate Then
            Focus_InfoList()
        End If

        propStatusPhoneConnection = enPort.EN_PORT_BLUETOOTH
    End Sub

#End Region

#Region "Tutor Speech"
    ''' <summary>
    ''' Used with strSpeak by Speak_InfoWindow and FormReader_ON_SpeechOut to count how often the
    ''' last spoken info text has been read again.
    ''' </summary>
    Private intSpeakSpeakStrCounter As Integer = 0

    Private strSpeak As String = ""

#End Region

#Region "Timer"

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_hangUp.Click
        ph_HangUp()
    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_AnswerCall.Click
        ph_Answer()
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_MakeCall.Click
        On_MakePhoneCall()
    End Sub


    Private Sub MenuItem5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ConnectDisconnect.Click
        OnPortSwitch()
    End Sub

    Private Sub MenuItem6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_SendSMS.Click
        On_SMSWrite("", "")
    End Sub

    Private Sub MenuItem7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ReadSMS.Click
        On_SMSDialog()
    End Sub

    Private Sub MenuItem8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ShowReadSMSDialog.Click
        On_ShowSMSDialog()
    End Sub

    Private Sub MenuItem9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Settings.Click
        On_Setting()
    End Sub

    Private Sub MenuItem10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Info.Click
        Focus_InfoList()
    End Sub

    ''' <summary>
    ''' In debug mode the status menu item opens the AT developer helper, matching the relabelling
    ''' done in MyNew; otherwise it focuses the status line.
    ''' </summary>
    Private Sub MenuItem11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Status.Click
        If m_intDebugLogAtCommands Then
            OnfrmDevelopHelper()
        Else
            StatusTextBox.Focus()
        End If
    End Sub


    ''' <summary>
    ''' Polls the phone only while the COM port is open, and not while the debug helper's
    ''' stop-polling box is checked. Over each run of six ticks the counter goes 0, 1, 2, 3, 4, 5,
    ''' so the battery is queried once (at 1) and signal quality five times. The tick also switches
    ''' the status text between "connected" and "no data transfer" from the AT manager's
    ''' traffic-breakdown check.
    ''' </summary>
    Private Sub PhoneConnectionTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PhoneConnectionTimer.Tick

        If clsPhoneGlobal.objclsphoneDeviceLevel.ComStatusOpen = False Then
            'only if the connection is ok, is a signal chekc allowed
            Exit Sub
        End If

        If m_intDebugLogAtCommands Then

            Try
                If Not objfrmDevelopHelper Is Nothing Then
                    If objfrmDevelopHelper.CB_StopConnectionPolling.Checked Then
                        'the Checkbox checked has the meaning, to stop the polling
                        Exit Sub
                    End If
                End If
            Catch

            End Try
        End If

        'if im a time intervall of 1/2 minute, check the signal quality
        'and the battery status of the phone
        If intTimerCounter = 1 Then
            'check phone battery
            ph_CheckPhoneBattery()
        Else
            'check SignalQuality
            ph_CheckSignalQuality()
        End If

        ' The counter wraps after 5: values 0 to 4 increase, and 5 goes back to 0.
        If intTimerCounter > 4 Then
            intTimerCounter = 0
        Else
            intTimerCounter += 1
        End If

        If clsPhoneGlobal.objvsclsATCommandManager.CheckSerialTrafficBreakdown() Then
            'accure, when sleep modus amd is serial
            'the serial connection is lost... delete info to display status
            If clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting <> "None" Then
                ' The exact comparison relies on OnConnectionDislayStatusChange storing the
                ' connected text with a trailing space, so only the connected state is moved to
                ' the no-traffic state.
                If clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_CONNECTION = objclsStr.strName_ConnectionState & " " Then
                    OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_SERIALINTERFACE_NOTRAFFIC)
                End If
            End If
        Else
            ' When traffic returns, only the no-traffic state is restored to connected; other
            ' disconnected states stay as they are.
            If clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_CONNECTION = objclsStr.strName_DisconnectionStateSerialInterfaceNoTraffic Then
                'init conection
                If clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting <> "None" Then
                    OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_CONNECTION_YES)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Started in MyNew and never stopped here, so AT command timeouts are checked for the whole
    ''' life of the form; errors are ignored so the timer keeps running.
    ''' </summary>
    Private Sub ATCommandTimeoutTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ATCommandTimeoutTimer.Tick
        Try
            clsPhoneGlobal.objvsclsATCommandManager.OnATCommandTimeoutTimerTick(clsPhoneGlobal.objclsphoneDeviceLevel)
        Catch
        End Try
    End Sub

    'private timer make available in phone class
    Public Sub PhoneComPollingTimer_Enable(ByVal boEnable As Boolean)
        Try
            PhoneComPollingTimer.Enabled = boEnable
        Catch

        End Try
    End Sub

    Private Sub PhoneComPollingTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PhoneComPollingTimer.Tick

        Try
            clsPhoneGlobal.objclsphoneDeviceLevel.OnComPollingTimerTick()
        Catch
        End Try

    End Sub

    'Set Phone GPRS Setting to briwse the web ub first with phone
    Private Sub SetGPRSSettings()
        clsPhoneGlobal.objclsphoneDeviceLevel.ModemATCommand("AT+CGQREQ=1,3,4,3,7,31" & vbCr)
        ' AT+CGQREQ=<PDP_type>,<precedence>,<delay>,<reliability>,<peak>,<mean>
        clsPhoneGlobal.objclsphoneDeviceLevel.ModemATCommand("AT+CGDCONT=1,""IP"",""web.vodafone.de""" & vbCr)

    End Sub

#End Region

#Region "Developer Window"
#Region "actuall definitions"
    ''' <summary>
    ''' Set to 1 in MyNew when Phone_Debug.xml exists, otherwise 0; every debug path checks it,
    ''' often as a Boolean where non-zero means on.
    ''' </summary>
    Private m_intDebugLogAtCommands As Integer = 0
#End Region

    ''' <summary>
    ''' Opens the developer helper, creating it and attaching its handlers if needed; this does
    ''' nothing outside debug mode.
    ''' </summary>
    Private Sub OnfrmDevelopHelper()
        Try
            If m_intDebugLogAtCommands = 0 Then Exit Sub

            If objfrmDevelopHelper Is Nothing Then
                objfrmDevelopHelper = New frmDeveloperHelper()
                AddHandler objfrmDevelopHelper.OnSendATCommand, AddressOf frmDevelopHelper_OnSendATCommand
                AddHandler objfrmDevelopHelper.Event_Done, AddressOf frmDevelopHelper_OnEvent_Done
            End If

            objfrmDevelopHelper.Start_Dialog()
            objfrmDevelopHelper.Show()

        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Commands typed in the helper are sent to the phone only in debug mode, and failures are
    ''' ignored.
    ''' </summary>
    Private Sub frmDevelopHelper_OnSendATCommand(ByVal strATCommand As String)
        Try
            If m_intDebugLogAtCommands = 0 Then Exit Sub


            clsPhoneGlobal.objclsphoneDeviceLevel.SendATCommand(strATCommand)
        Catch

        End Try
    End Sub

    Private Sub frmDevelopHelper_OnEvent_Done()
        Me.BringToFront()
    End Sub

#End Region


#Region "common"

#Region "Form1_Load"
    ''' <summary>
    ''' Start-up order: focus and a first info entry so speech works, a "not connected" status, then
    ''' the active profile and settings are loaded, the polling interval is set from the settings,
    ''' and the port is started. Dial registration is in its own Try, so other parts can still dial
    ''' even if starting the connection failed.
    ''' </summary>
    Private Sub AppPhone_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'make speaking possible
        Focus_InfoList()

        Try
            Try
                Dim strInfo As String = objclsStr.FirstInfoListEntry
                Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
            Catch ex As Exception


            End Try


            OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_CONNECTION_NO)

            'Call "Load Configuration" and "Load Configuration for the active profile"
            clsPhoneGlobal.objConnectionConfigData.LoadConnectionProfileActive()
            clsPhoneGlobal.objclsPhoneSettingData.LoadAppPhoneSettings()
            clsPhoneGlobal.objclsPhoneSettingData.LoadAppPhoneAdjustment()
            PhoneConnectionTimer.Interval = clsPhoneGlobal.objclsPhoneSettingData.PhoneConnectionTimerInterval
            'Call Connection
            Me.Manage_StartPort()

        Catch ex As Exception
            NoticeException(ex)
        End Try

        Try
            Pronto.Applications.Connection.AppConnectionDial.RegisterDial(Del_ph_Dial)
        Catch ex As Exception
            NoticeException(ex)
        End Try


    End Sub
#End Region

#Region "Start Port"
    ''' <summary>
    ''' Used at start-up: unlike Manage_SetPort it asks nothing; if the profile uses Bluetooth while
    ''' GPRS runs, it only posts a request to stop GPRS and does not connect.
    ''' </summary>
    Private Sub Manage_StartPort()
        Try
            If clsPhoneGlobal.objConnectionConfigData.ProfileActivePort = "Bluetooth" Then
                If Not ProntoMobilePhoneMenu.TheGPRS Is Nothing AndAlso _
                  ProntoMobilePhoneMenu.TheGPRS.IsGPRSRunning() Then
                    strInfo = objclsStr.StopGPRSBeforeStartBT
                    Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
                    Focus_InfoList()
                    Exit Sub

                End If
            End If
        Catch ex As Exception

        End Try

        DoStartPort()

    End Sub

    'after the answer the port is stopped
    Private Sub MB_StopGPRSBeforeStartBTOnLoading(ByVal result As DialogResult)
        Select Case result
            Case DialogResult.Yes
                'user wand the bluetooth connection back, before startign parser
                Try
                    If Not ProntoMobilePhoneMenu.TheGPRS Is Nothing Then
                        ProntoMobilePhoneMenu.TheGPRS.ExternStop()
                    End If
                Catch ex As Exception

                End Try
                DoStartPort()
        End Select

    End Sub


    'after the answer the port is stopped
    Private Sub DoStartPort()
        boErrorCanNotOpenPortHappens = False
        intConnectionTryCounter = 0
        While intConnectionTryCounter < C_CONNECTIONTRYS_MAX
            StartPort()
            If boErrorCanNotOpenPortHappens = False Then
                'create in the info window
                Exit While
            End If
            boErrorCanNotOpenPortHappens = False
            intConnectionTryCounter += 1
        End While
    End Sub

    ''' <summary>
    ''' Opens the active profile's port. Profile 0 posts a notice; strPortLangName is still empty at
    ''' that point, so the text starts with a space. For Bluetooth, the address must be set and
    ''' registered, and SetBluetoothPhone runs before PortSetting is assigned. Then the start is
    ''' announced and spoken, the port is handed to the device layer and the button is updated.
    ''' Serial is marked usable at once.
    ''' </summary>
    Private Sub StartPort()
        ' handle the start of a phone connection
        Dim strBTName As String = ""
        Dim strPortLangName As String = ""

        Try
            propStatusPhoneConnection = enPort.EN_PORT_NONE

            '------------------------------------------------------------------------------------
            If clsPhoneGlobal.objConnectionConfigData.ProfileNrActive = 0 Then
                strRead = objclsStr.NoConnectionProfileSelected
                strInfo = strPortLangName & " " & strRead
                Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
                Focus_InfoList()
                Exit Sub
            End If

            GetLangName_Port(clsPhoneGlobal.objConnectionConfigData.ProfileActivePort, strPortLangName)

            If clsPhoneGlobal.objConnectionConfigData.ProfileActivePort = "Bluetooth" Then
                If clsPhoneGlobal.objConnectionConfigData.ProfileActiveBTAddress <> "" Then
                    'set the GPRS Bluetooth Device, that is used in the last configuration

                    Try
                        If Not clsPhoneGlobal.objclsphoneDeviceLevel.IsBTDeviceRegistered(clsPhoneGlobal.objConnectionConfigData.ProfileActiveBTAddress) Then
                            strRead = objclsStr.NoRegisteredBTDeviceSelected
                            strInfo = strRead
                            Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)

                            Focus_InfoList()
                            Exit Sub
                        End If
                    Catch ex As Exception

                    End Try

                    '------------------------------------------------------------------
                    'Init Bluetooth and make class object
                    '-------------------------------------

                    'get to every phone a propper parent class
                    'it is important to make this here before the port is set
                    'because to create the bluetooth phonenumber ....
                    clsPhoneGlobal.objclsphoneDeviceLevel.SetBluetoothPhone(clsPhoneGlobal.objConnectionConfigData.ProfileActiveBTAddress, clsPhoneGlobal.objConnectionConfigData.ProfileActiveChannelChoice, clsPhoneGlobal.objConnectionConfigData.ProfileActiveChannel)
                    'to get the to the info word
                    Try
                        strBTName = clsPhoneGlobal.objclsphoneDeviceLevel.BTPhoneName
                    Catch
                    End Try
                Else
                    strRead = objclsStr.NoDeviceSelected
                    strInfo = strPortLangName & " " & strRead
                    Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
                    Focus_InfoList()
                    Exit Sub
                End If
            End If

            strRead = objclsStr.StartSetPort
            strInfo = strRead & " " & strPortLangName & " " & strBTName
            Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
            Focus_InfoList()
            Speak_InfoWindow(strInfo)

            '------------------------------------------------------------------------------------
            '    Port setting 
            '------------------------------------------------------------------------------------
            clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting = clsPhoneGlobal.objConnectionConfigData.ProfileActivePort
            ChangePhPort()
            '------------------------------------- --------------------------------------

            strStatusPhonePort = clsPhoneGlobal.objConnectionConfigData.ProfileActivePort

            If clsPhoneGlobal.objConnectionConfigData.ProfileActivePort = "Serial" Then
                propStatusPhoneConnection = enPort.EN_PORT_SERIAL
            End If

        Catch ex As Exception
            If ex.Message.StartsWith("Bluetooth not started") Then
                NoticeExceptionBluetoothNotStarted(ex)
            Else
                NoticeException(ex)
            End If
        End Try

    End Sub


#End Region

#Region "Suspend"
    'check for suspend
    Private Sub OnSuspendModeStart()

        Try
            ' Suspend takes the same steps as a manual disconnect but shows the sleep-mode status;
            ' the one-second block afterwards gives the link time to drop before the device goes
            ' down.
            propStatusPhoneConnection = enPort.EN_PORT_NONE
            clsPhoneGlobal.objclsphoneDeviceLevel.PortSetting = "None"
            ChangePhPort()
            OnConnectionDislayStatusChange(PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_SUSPEND)
        Catch
        End Try

        'sleep 1 second time to drop connection to serial or bluetooth connection
        System.Threading.Thread.Sleep(1000)

    End Sub
#End Region


#Region "private subs: show me, speak info"
    ''' <summary>
    ''' Show is called only when the form is hidden, and BringToFront always runs, so a click on the
    ''' application menu item brings up an existing form.
    ''' </summary>
    Private Sub ShowMe()
        If Not Me.Visible Then
            Me.Show()
        End If
        Me.BringToFront()
    End Sub

    Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles AppManager.On_MenuItemClick
        ShowMe()
    End Sub


    ''' <summary>
    ''' Resets the repeat counter and remembers the text, so the echo filter in
    ''' FormReader_ON_SpeechOut can silence its second readout by the info list; the text is then
    ''' spoken.
    ''' </summary>
    Private Sub Speak_InfoWindow(ByVal strInfo As String)
        intSpeakSpeakStrCounter = 0
        strSpeak = strInfo

        FormReader.SpeechOut(strInfo, True, Nothing, False)

    End Sub
#End Region


#Region "Status line"

    ''-----------------------------------------------------
    ' Connection status:
    ' associated with a GUI code in every language
    '  0 show status uninitialized
    '  1 contected
    '  2 sleep modus suspend modus
    '  3 lost connection because of  error
    '
    '-----------------------------------------------------
    Private Sub OnConnectionDislayStatusChange(ByVal ConnectionDisplayStatus As Integer)
        Dim strConnectionInfo As String = ""

        Select Case ConnectionDisplayStatus
            Case PhoneSettingData.enConnectionDisplayStatus.EN_CONNECTION_NO
                ' The "no port selected" detail is added only when the profile's port is "None";
                ' otherwise the text is just "disconnected" with a trailing space.
                If clsPhoneGlobal.objConnectionConfigData.ProfileActivePort = "None" Then
                    strConnectionInfo = objclsStr.ConnectionStateNoneSelected
                End If
                strConnectionInfo = objclsStr.strName_DisconnectionState & " " & strConnectionInfo
            Case PhoneSettingData.enConnectionDisplayStatus.EN_CONNECTION_YES
                ' The trailing space is part of the stored text, and PhoneConnectionTimer_Tick
                ' compares against exactly this string.
                strConnectionInfo = objclsStr.strName_ConnectionState & " "
            Case PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_CONNECTIONPROFILE_NONE_SELECTED
                strConnectionInfo = objclsStr.ConnectionStateProfileNoneSelected
                strConnectionInfo = objclsStr.strName_DisconnectionState & " " & strConnectionInfo
            Case PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_SERIALINTERFACE_NOTRAFFIC
                strConnectionInfo = objclsStr.strName_DisconnectionStateSerialInterfaceNoTraffic
            Case PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_BLUETOOTH_AUTHORIZE
                strConnectionInfo = objclsStr.ConnectionStateBluetoothAuthorize
                strConnectionInfo = objclsStr.strName_DisconnectionState & " " & strConnectionInfo
            Case PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_BLUETOOTH_INIT
                strConnectionInfo = objclsStr.ConnectionStateBluetoothInit
                strConnectionInfo = objclsStr.strName_DisconnectionState & " " & strConnectionInfo
            Case PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_BLUETOOTH_MASTERSWITCH
                strConnectionInfo = objclsStr.ConnectionStateMasterswitch
                strConnectionInfo = objclsStr.strName_DisconnectionState & " " & strConnectionInfo
            Case PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_CONNECTIONLOST
                strConnectionInfo = objclsStr.ConnectionStateConnectionLost
                strConnectionInfo = objclsStr.strName_DisconnectionState & " " & strConnectionInfo
            Case PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_MANUAL
                strConnectionInfo = objclsStr.ConnectionStateManual
                strConnectionInfo = objclsStr.strName_DisconnectionState & " " & strConnectionInfo
            Case PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_SERIALINTERFACE_INIT
                strConnectionInfo = objclsStr.ConnectionStateSerialInterfaceInit
                strConnectionInfo = objclsStr.strName_DisconnectionState & " " & strConnectionInfo
            Case PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_SUSPEND
                strConnectionInfo = objclsStr.ConnectionStateSuspend
                strConnectionInfo = objclsStr.strName_DisconnectionState & " " & strConnectionInfo
            Case PhoneSettingData.enConnectionDisplayStatus.EN_DISCONNECTED_GPRS
                strConnectionInfo = objclsStr.ConnectionStateDisonnectBecauseOfGPRS
                strConnectionInfo = objclsStr.strName_DisconnectionState & " " & strConnectionInfo

        End Select

        propConnectionDisplayStatus = ConnectionDisplayStatus


        clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_CONNECTION() = strConnectionInfo

        '    'Call "Display Stauts"
        DisplayStatus()

    End Sub

    ''' <summary>
    ''' Builds the status line from three stored strings. Empty signal gives "not determine"; a
    ''' value ending in "99" gives "unknown"; any other value gives, for example, "signal strength
    ''' 15 of 31". Battery "80" gives "Battery 80 %". The parts are joined with two spaces, then one
    ''' space before the connection text.
    ''' </summary>
    Private Sub DisplayStatus()
        Dim strSignalQuality As String
        Dim strSignalQualityText As String
        Dim strBatteryText As String
        Dim strConnectionText As String
        Dim strStatusText As String

        strSignalQuality = clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_SIGNALQUALITY


        If strSignalQuality.Length = 0 Then
            strSignalQualityText = objclsStr.strName_SignalQuality & " " & objclsStr.strName_NotDetermine
        Else
            If strSignalQuality.EndsWith("99") Then
                strSignalQualityText = objclsStr.strName_SignalQuality & " " & objclsStr.strName_Unknown
            Else
                strSignalQualityText = objclsStr.strName_SignalQuality & " " & strSignalQuality & " " & objclsStr.strName_SignalQualityMax
            End If
        End If

        strSignalQuality = clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_BATTERY

        If strSignalQuality.Length = 0 Then
            strBatteryText = objclsStr.strName_PhoneBatteryQuality & " " & objclsStr.strName_NotDetermine
        Else
            strBatteryText = objclsStr.strName_PhoneBatteryQuality & " " & strSignalQuality & " %"
        End If

        strConnectionText = clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_CONNECTION


        strStatusText = strSignalQualityText & "  " & strBatteryText & " " & strConnectionText

        StatusTextBox.Text = strStatusText

    End Sub

#End Region

#Region "Timer"

    ''' <summary>
    ''' Selects the newest entry and focuses the list so the screen reader reads it; with an empty
    ''' list the index becomes -1 and nothing is selected.
    ''' </summary>
    Private Sub Focus_InfoList()
        InfoListBox.SelectedIndex = InfoListBox.Items.Count - 1
        InfoListBox.Focus()
    End Sub

    Private Sub Focus_StatusTextBox()
        StatusTextBox.Focus()
    End Sub

    ''' <summary>
    ''' Caps the list before adding: while there are more than 30 entries the oldest is removed, so
    ''' after the add the list holds at most 31. The kind of entry is stored in enShowInfoLast for
    ''' AppPhone_Activated, and the new entry is selected without moving focus.
    ''' </summary>
    Private Sub Input_InfoList(ByVal strInfo As String, ByVal enShowInfoPara As enShowInfo)
        Try
            While InfoListBox.Items.Count > 30
                InfoListBox.Items.RemoveAt(0)
            End While

            enShowInfoLast = enShowInfoPara

            InfoListBox.Items.Add(strInfo)
            InfoListBox.SelectedIndex = InfoListBox.Items.Count - 1
        Catch ex As Exception

        End Try


    End Sub

#End Region

#End Region

#Region "Exception "
#Region "internal languaging subs and funtions"
    ''' <summary>
    ''' Replaces known English device messages, matched by prefix, with localized text; unknown
    ''' messages stay unchanged. The checks run one after another, so later tests see the text
    ''' already replaced. Any message starting with "Only" is treated as the bytes-sent message.
    ''' </summary>
    Private Sub GetExceptionTextLang(ByRef strException As String)
        Try
            If strException.StartsWith(C_EXCEPTION_MESSAGE_CANNOTOPENCOMPORT) Then
                strException = clsPhoneGlobal.objclsGlobalStr.CANNOT_OPEN_COM_PORT
            End If

            If strException.StartsWith("Could not set the COM port as required by DCB") Then
                strException = clsPhoneGlobal.objclsGlobalStr.COULD_NOT_SET_THE_COM_PORT_AS_REQUIRED_BY_DCB
            End If

            If strException.StartsWith("Could not set the COM timeouts") Then
                strException = clsPhoneGlobal.objclsGlobalStr.COULD_NOT_SET_THE_COM_TIMEOUTS
            End If

            If strException.StartsWith("WriteFile on COM port failed") Then
                strException = clsPhoneGlobal.objclsGlobalStr.WRITE_FILE_ON_COM_PORT_FAILED
            End If

            If strException.StartsWith("Only") Then
                strException = clsPhoneGlobal.objclsGlobalStr.ONLY_X_BYTES_FROM_Y_SENT
            End If

            If strException.StartsWith("GetCommModemStatus failed") Then
                strException = clsPhoneGlobal.objclsGlobalStr.GETCOMMMODEMSTATUS_FAILED
            End If

            If strException.StartsWith("EscapeCommFunction failed") Then
                strException = objclsStr.ESCAPECOMMFUNCTION_FAILED
            End If

            If strException.StartsWith("Cannot start the Bluetooh driver") Then
                strException = objclsStr.CANNOT_START_THE_BLUETOOTH_DRIVER
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Posts the error term and the localized exception message, and focuses it only when the form
    ''' is active.
    ''' </summary>
    Private Sub NoticeException(ByRef ex As Exception)
        strRead = objclsStr.ErrorTerm
        Dim strEx As String = ex.Message.ToString
        GetExceptionTextLang(strEx)
        Input_InfoList(strRead & " " & strEx, enShowInfo.EN_SHOWINFO_STANDARD)
        If boStatusDlgActivate Then
            Focus_InfoList()
        End If

    End Sub


    ''' <summary>
    ''' Marks the entry as the Bluetooth-not-started kind so that AppPhone_Activated can replace it
    ''' once Bluetooth is running.
    ''' </summary>
    Private Sub NoticeExceptionBluetoothNotStarted(ByRef ex As Exception)
        strRead = objclsStr.ErrorBluetoothNotStarted
        Input_InfoList(strRead, enShowInfo.EN_SHOWINFO_BLUETOOTH_NOT_STARTED)

        If boStatusDlgActivate Then
            Focus_InfoList()
        End If
    End Sub

    Private Sub NoticeExceptionPhoneNotReady(ByRef ex As Exception)
        strRead = objclsStr.ErrorPhoneNotReady
        Input_InfoList(strRead, enShowInfo.EN_SHOWINFO_STANDARD)
        If boStatusDlgActivate Then
            Focus_InfoList()
        End If

    End Sub
#End Region
#End Region

#Region "public int/ext interfaces"
    ''' <summary>
    ''' Maps the internal port names "None", "Bluetooth" and "Serial" to localized names; any other
    ''' value, or a failure reading the global strings, returns the input as it is.
    ''' </summary>
    Private Sub GetLangName_Port(ByVal strPortPara As String, ByRef strLangNamePortPara As String)
        Try
            Select Case strPortPara
                Case "None"
                    strLangNamePortPara = clsPhoneGlobal.objclsGlobalStr.strPort_NONE
                Case "Bluetooth"
                    strLangNamePortPara = clsPhoneGlobal.objclsGlobalStr.strPort_BLUETOOTH
                Case "Serial"
                    strLangNamePortPara = clsPhoneGlobal.objclsGlobalStr.strPort_SERIAL
                Case Else
                    strLangNamePortPara = strPortPara
            End Select
        Catch
            strLangNamePortPara = strPortPara
        End Try
    End Sub
#Region "Over taking base of the call"

    ''' <summary>
    ''' The gate for calls and SMS: it refuses unless the display status is 1, and then posts the
    ''' current connection text so the user hears why. If the check itself throws, the action is
    ''' allowed.
    ''' </summary>
    Private Function IsPhoneActionPossible() As Boolean


        Try

            'if status connected ok
            If Not propConnectionDisplayStatus = 1 Then

                Dim strInfo As String = clsPhoneGlobal.objclsPhoneSettingData.STATUSDISPLAY_CONNECTION

                Input_InfoList(strInfo, enShowInfo.EN_SHOWINFO_STANDARD)
                ' only when the dialog is used, the focus can also 
                If boStatusDlgActivate Then
                    Focus_InfoList()
                End If
                Return False
            End If

            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function

#End Region

#End Region

#Region "Set get function of properties and instance variables"

    ''' <summary>
    ''' Setting the status to 1 (connected) also resets an existing SMS dialog before the value is
    ''' stored; errors from that reset do not stop the value from being stored.
    ''' </summary>
    Private Property propConnectionDisplayStatus() As Integer
        Get
            Return intConnectionDisplayStatus
        End Get
        Set(ByVal Value As Integer)
            'if status is ready, it means the parser can work with the phone in every case 
            Try
                If Value = 1 Then
                    ' clear fifo memory, because fifo is only use
                    If Not objfrmSMS Is Nothing Then
                        objfrmSMS.Reset()
                    End If
                End If
            Catch ex As Exception

            End Try
            intConnectionDisplayStatus = Value
        End Set
    End Property

    Private Property propStatusPhoneConnection() As enPort
        Get
            Return intStatusPhoneConnection
        End Get
        Set(ByVal Value As enPort)
            intStatusPhoneConnection = Value
        End Set
    End Property


#End Region

#Region "Strings"
    ''' <summary>
    ''' Built-in English texts for this form; an instance is passed to FormReader.LocalizeStrings
    ''' with Phone.XML in MyNew. Some entries are joined into longer messages, such as the
    ''' signal-strength text with "of 31" and the port error text.
    ''' </summary>
    Private Class AppPhone_Strings
        Public txt_ApplicationPhone As String = "mobile phone"
        Public ErrorTerm As String = "Error"
        Public ErrorCanNotOpenPort As String = "error no connection"
        Public ErrorPhoneNotReady As String = "mobile not ready"
        Public ErrorBluetoothNotStarted As String = "Bluetooth is disabled. Use Prontomenu\Settings\Interfaces to enable Bluetooth!"
        Public ErrorBluetoothComPortCreate As String = "Could not open Bluetooth-port! Please reset Pronto!"
        Public ErrorPort As String = "error when connecting"
        Public StartSetPort As String = "start set port"
        Public ConnectionToPhoneLost As String = "Lost connection to mobile phone!"
        Public ConnectionStateMasterswitch As String = "Bluetooth is disabled"
        Public ConnectionStateSerialInterfaceInit As String = "Could not initialize interface"
        Public ConnectionStateSuspend As String = "connection clearing because of sleep mode"
        Public ConnectionStateBluetoothInit As String = "establishing Bluetooth connection"
        Public ConnectionStateNoneSelected As String = "no port selected"
        Public ConnectionStateConnectionLost As String = "connection lost"
        Public ConnectionStateBluetoothAuthorize As String = "no bluetooth authorization"
        Public ConnectionStateManual As String = "clearing connection manually"
        Public ConnectionStateProfileNoneSelected As String = "no partner profile selected"
        Public ConnectionStateDisonnectBecauseOfGPRS As String = "connection stopped because of starting GPRS"
        Public NoRegisteredBTDeviceSelected As String = "no registered bluetooth device in pofile selected"
        Public NoConnectionProfileSelected As String = "no partner profile selected"
        Public NoDeviceSelected As String = "no device selected"
        Public PhoneCall_NoPhoneNo As String = "Call: no phone number "
        Public ESCAPECOMMFUNCTION_FAILED As String = "EscapeCommFunction failed"
        Public CANNOT_START_THE_BLUETOOTH_DRIVER As String = "Cannot start the Bluetooh driver"
        Public SMSSent As String = "S M S sent"
        Public SendSMSPrearranged As String = "Send S M S : prearranged"
        Public SendSMS_NoPhoneNo As String = "Send SMS : no phone number "
        Public FirstInfoListEntry As String = "this is the info list"
        Public BluetoothInit As String = "init"
        Public BluetoothStartInit As String = "start initialisation"
        Public QuestionStopGPRSBeforeStartBT As String = "GPRS is still running. Do you want to stop GPRS and start then the mobile phone Bluetooth connection?"
        Public StopGPRSBeforeStartBT As String = "Please stop GPRS before starting a Bluetooth connection with the mobile phone application."
        Public strName_Phone As String = "Phone"
        Public strName_Call As String = "call"
        Public strName_Dial As String = "dialed"
        Public strName_CallTyp As String = ", T:"
        Public strName_SMS As String = "S M S"
        Public strName_SMSReceived As String = "received"
        Public strName_PortOpen As String = "connect"
        Public strName_PortClose As String = "disconnect"
        Public strName_Ready As String = "ready"
        Public strName_Unknown As String = "unknown"
        Public strName_NotDetermine As String = "not  determine"
        Public strName_DisconnectionState As String = "disconnected"
        Public strName_DisconnectionStateSerialInterfaceNoTraffic As String = "not connected. interface has no data transfer"
        Public strName_ConnectionState As String = "connected"
        Public strName_Port As String = "port"
        Public strName_PhoneBatteryQuality As String = "Battery"
        Public strName_SignalQuality As String = "signal strength"
        Public strName_SignalQualityMax As String = "of 31"
        Public strName_InfoLabel As String = "Info"
        ''' <summary>
        ''' The ampersand marks the keyboard accelerator; OnPortSwitch depends on the connect text
        ''' being a prefix of the connect button label but not of the disconnect label.
        ''' </summary>
        Public Control_PortSwitchButton_Connect As String = "con&nect"
        Public Control_PortSwitchButton_Disconnect As String = "discon&nect"
    End Class
#End Region

End Class
