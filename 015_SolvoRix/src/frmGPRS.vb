' Drives a GPRS dial-up session over a Bluetooth phone: the user picks a paired phone and a RAS
' entry, and Start opens a Bluetooth serial port, writes modem init strings to the registry and
' dials the entry. Stop, external stop and suspend requests all go through OnStop, which hangs up,
' waits, destroys the port and disposes the connection. A status timer runs while the form is
' active and polls the connection state. It updates the localized status text, the Start/Stop
' buttons and the running flag. Settings and localized strings are loaded once in MyNew. The last
' phone and RAS entry are written back only when they change.
#Const VERSION_PRONTO_30 = 0

#Region "Imports"
Imports System
Imports Pronto
Imports ProntoLib
Imports Pronto.Win32
Imports Intelliprog.Net
Imports Microsoft
Imports Microsoft.Win32
#End Region

Public Class frmGPRS

#Region "Variables"

#Region "Constants"
    ''' <summary>
    ''' Language file used both to localize the form's controls and to overwrite the default English
    ''' texts in Strings.
    ''' </summary>
    Public Const C_GPRS_LANGFILE As String = "GPRS_LANG.XML"
    ''' <summary>
    ''' Port number passed to both CreatePort and DestroyPort with the "COM" prefix; the two calls
    ''' must agree or the port opened for dialing would never be torn down.
    ''' </summary>
    Public Const C_BLUETOOTH_COMPORT As Integer = 7
    ''' <summary>
    ''' Key looked up in each Bluetooth device's UserData to get the user-chosen display name shown
    ''' in the phone list.
    ''' </summary>
    Private Const C_LOCAL_BLUETOOTH_XML_KEY_USERNAME As String = "username"
    ''' <summary>
    ''' Separator between individual AT commands in a RAS entry's "before dialing" setting; each
    ''' piece becomes one numbered modem init value.
    ''' </summary>
    Private Const C_LOCAL_SPLIT_ATCOMMANDS As String = ";"
#End Region

    ''' <summary>
    ''' Set True by DoStart and False by OnStop; records whether the user's last request was a start
    ''' or a stop.
    ''' </summary>
    Private m_boStartGPRSLastAction As Boolean = False
    ''' <summary>
    ''' Starts True and is cleared by DoStart; if a new start finds it still False, the previous
    ''' session is torn down first through OnStopActivities.
    ''' </summary>
    Private m_boStopActivitiesDone As Boolean = True
    ''' <summary>
    ''' True while this form holds the Bluetooth serial port; OnTimerStatus uses it to decide
    ''' whether a dropped link still needs its port destroyed and which text to show.
    ''' </summary>
    Private m_boBTPortOpen As Boolean = False
    ''' <summary>
    ''' Running flag that ManageStartOrStopVisible reads to show either Start or Stop; set by port
    ''' creation, successful dial and timer polling, cleared by port destruction and errors.
    ''' </summary>
    Private enIsGPRSRunning As Boolean = False
    ''' <summary>
    ''' Guards the one-time loading of the default RAS definitions; whichever of ShowMeOnMenu or the
    ''' AppManager menu event runs first sets it.
    ''' </summary>
    Private m_boInitRASConnection As Boolean = False

    ''' <summary>
    ''' Instance reference for the shared InitGPRSDEFDone_Callback, which has no instance of its
    ''' own; assigned at the end of MyNew.
    ''' </summary>
    Private Shared m_Me As frmGPRS

    Private m_SelectedDevice As BluetoothEx.BluetoothDevice

    ''' <summary>
    ''' Current RAS entry; Nothing until the first dial, so every use of it sits inside a Try whose
    ''' handler absorbs the null reference.
    ''' </summary>
    Private WithEvents ras_conn As Intelliprog.Net.RasEntry

    ''' <summary>
    ''' Last text announced for the status box; FormReader_ON_SpeechOut compares against it to
    ''' suppress repeating the same announcement.
    ''' </summary>
    Private strSpeakLast As String

    ''' <summary>
    ''' Counts suspend requests since the last suspend or wake-up so that only the first request of
    ''' a cycle stops the connection.
    ''' </summary>
    Private intRequestSuspendCounter As Integer = 0

#Region "XML"
    ''' <summary>
    ''' List box item for a paired phone; the list displays it through ToString and DoStart rebuilds
    ''' the device address from BTAddress.
    ''' </summary>
    Public Class clsPhoneProfileBluetoothDeviceDisplay
        Public Name As String
        Public UserName As String
        Public BTAddress As String

        Public Sub New(ByVal NamePara As String, ByVal BTAddressPara As String, ByVal UserNamePara As String)
            Name = NamePara
            BTAddress = BTAddressPara
            UserName = UserNamePara
        End Sub

        ''' <summary>
        ''' Prefers the user-assigned name, else the device name; a Nothing UserName throws on
        ''' Length and falls through to Name, so the item never shows blank because of a missing
        ''' user name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim strTo As String
            Try
                If (UserName.Length > 0) Then
                    strTo = UserName
                    Return strTo
                End If
            Catch ex_tostring As Exception

            End Try
            strTo = Name
            Return strTo
        End Function
    End Class
#End Region

#Region "Language and settings"
    ''' <summary>
    ''' Default English texts; MyNew replaces each field with the translation from the language file
    ''' when one exists.
    ''' </summary>
    Private Class clsGPRSStrings
        Public txt_Unknown As String = "Unknown"
        Public txt_NoBTConnection As String = "No BT Connection"
        Public txt_AllDevicesConnected As String = "All Devices Connected"
        Public txt_AuthAck As String = "Auth Ack"
        Public txt_AuthCallback As String = "Auth Callback"
        Public txt_AuthChangePassword As String = "Auth Change Password"
        Public txt_Authenticate As String = "Authenticate"
        Public txt_Authenticated As String = "Authenticated"
        Public txt_AuthLinkSpeed As String = "Auth Link Speed"
        Public txt_AuthNotify As String = "Auth Notify"
        Public txt_AuthProject As String = "Auth Project"
        Public txt_AuthRetry As String = "Auth Retry"
        Public txt_CallbackSetByCaller As String = "Callback Se tBy Caller"
        Public txt_ConnectDevice As String = "Connect Device"
        Public txt_Connected As String = "Connected"
        Public txt_DeviceConnected As String = "Device Connected"
        Public txt_Disconnected As String = "Disconnected"
        Public txt_Interactive As String = "Interactive"
        Public txt_OpenPort As String = "OpenPort"
        Public txt_PasswordExpired As String = "Password Expired"
        Public txt_PortOpened As String = "Port Opened"
        Public txt_PrepareForCallback As String = "Prepare For Callback"
        Public txt_Projected As String = "Projected"
        Public txt_ReAuthenticate As String = "ReAuthenticate"
        Public txt_RetryAuthentication As String = "Retry Authentication"
        Public txt_WaitForCallback As String = "Wait For Callback"
        Public txt_WaitForModemReset As String = "Wait For Modem Reset"

        Public txt_HangUpRASConnection As String = "hang up"
        Public txt_RASEntryNotFound As String = "ras entry not found"
        Public txt_ExceptionSelectedDeviceNotFound As String = "Exception selected device not found"
        Public txt_ExceptionDestroyBluetoothPort As String = "Exception destroy bluetooth port"

        Public txt_ErrorNo As String = "ErrorNo"
        Public txt_ErrorBluetoothIsNotRunning As String = "Error Bluetooth Is Not Running"
        Public txt_ErrorBluetoothCreatePort As String = "Error Bluetooth Create Port"
        Public txt_ErrorNoRASConnection As String = "Error No RAS Connection"
        Public txt_ErrorNoRASConnectionSelected As String = "Error No RAS Connection Selected"
        Public txt_ErrorNoBTDevice As String = "Error No BT Device"
        Public txt_ErrorNoBTDeviceSelected As String = "Error No BT Device Selected"
        Public txt_ErrorCannotDialSelectedConnectoid As String = "Error Cannot Dial Selected Connectoid"

        Public txt_SearchingBluetoothDevices As String = "Searching Bluetooth Devices"
        Public txt_MsgStopMobilePhoneBeforeStartBT As String = "Mobile phone application has still a Bluetooth connection. Do you want to stop this connection and start GPRS ? "
        Public txt_MsgRegisterDefaultRASConnections As String = "Register default RAS connections"

    End Class

    ''' <summary>
    ''' Persisted user settings loaded from and saved to GPRS.XML; strLastPhone holds a Bluetooth
    ''' address string, not a display name.
    ''' </summary>
    Private Class clsGPRSSettings
        Public strLastPhone As String = ""
        Public strLastRASConnection As String = ""
        Public boDialAsync As Boolean = True
        ''' <summary>
        ''' Pause after hanging up before the Bluetooth port is destroyed, giving the modem time to
        ''' release the line; default one second.
        ''' </summary>
        Public intWaitAfterHangUpInMilliSeconds As Integer = 1000
    End Class

    Private Strings As clsGPRSStrings
    Private Settings As clsGPRSSettings
#End Region

#Region "Classes"
    ''' <summary>
    ''' Loads the default GPRS connection definitions on a worker supplied by the status box and
    ''' exposes a completion flag for polling. Init must run first so Start has a reader to pass on.
    ''' </summary>
    Public Class clsXMLGPRSDef
        Private Shared WithEvents m_FormReader As Pronto.FormReader
        Private Shared m_boIsInitFinished As Boolean = False

        Public Shared Sub Init(ByRef objFormReader As FormReader)
            Try
                m_FormReader = objFormReader
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' Clears the flag before loading and sets it only after Init_GPRSDef returns, so an
        ''' exception leaves it False and the poller in StatusBox_IsFinished eventually gives up by
        ''' timeout.
        ''' </summary>
        Public Shared Sub Start(ByVal cookie As Object)
            Try
                m_boIsInitFinished = False
                GPRSData.Init_GPRSDef(m_FormReader)
                m_boIsInitFinished = True
            Catch ex As Exception

            End Try
        End Sub
        Public Shared Function IsInitFinished() As Boolean
            Return m_boIsInitFinished
        End Function
    End Class
#End Region

#Region "Properties"

    Private WithEvents m_FormReader As Pronto.FormReader
    Private WithEvents m_AppManager As Pronto.AppManager
    Private WithEvents objfrmRASManager As frmRASManager

#End Region

#End Region

#Region "Form initialization and closing"

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        MyNew()
    End Sub

    ''' <summary>
    ''' Order matters: settings must be read before FillPhoneList and RefreshRASConnectionList,
    ''' because both preselect entries from strLastPhone and strLastRASConnection. All failures are
    ''' swallowed, which leaves the form partly initialized without any message.
    ''' </summary>
    Private Sub MyNew()
        Try
            m_AppManager = New AppManager(Me)
            m_FormReader = New FormReader(Me, False)

            Strings = New clsGPRSStrings
            Settings = New clsGPRSSettings

            With m_FormReader
                .LocalizeControls(C_GPRS_LANGFILE, Nothing)
                .LocalizeStrings(Strings, C_GPRS_LANGFILE, "")
                .SetDefaultButton(BT_OK)
                .SetCancelButton(BT_Cancel)
                FormReader.ReadUserData(Settings, "GPRS.XML", "")
            End With

            ' The RAS manager form is created once and reused; its Event_Done is handled by
            ' OnEvent_rmEditRASConnectionDone.
            objfrmRASManager = New frmRASManager
            objfrmRASManager.Hide()

            FillPhoneList()
            RefreshRASConnectionList(False)

            ManageStartOrStopVisible()

            ManageTextBoxInfoVisible(False)

            TB_Status.Focus()

            m_Me = Me

        Catch ex_new As Exception

        End Try

    End Sub
#End Region

#Region "Start GPRS Connection and RAS connection"
    '----------------------------------------------------------------------------------
    ' Start GPRS connection and RAS connection - controle buttons
    '----------------------------------------------------------------------------------
    Private Sub BT_Start_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Start.Click
        OnStart()
    End Sub

    ''' <summary>
    ''' Validates Bluetooth state and the phone selection, then either starts directly or first asks
    ''' the user to release a Bluetooth port held by the phone application; in that case DoStart
    ''' runs later from the dialog callback.
    ''' </summary>
    Private Sub OnStart()

        Try

            ' Each failed check shows its message in the info box and aborts before any connection
            ' state is touched.
            If (Check_IsBluetoothRunning() = False) Then
                ShowInfoText(Strings.txt_ErrorBluetoothIsNotRunning)
                Exit Sub
            End If
            If (LB_phone.Items.Count = 0) Then
                ShowInfoText(Strings.txt_ErrorNoBTDevice)
                Exit Sub
            End If
            If (LB_phone.SelectedIndex < 0) Then
                ShowInfoText(Strings.txt_ErrorNoBTDeviceSelected)
                Exit Sub
            End If
        Catch ex_start2 As Exception
        End Try


#If VERSION_PRONTO_30 <> 1 Then

        Try
            ' Compiled in because VERSION_PRONTO_30 is 0; the dialog is non-blocking, so the
            ' method exits here and MB_StopMobilePhoneBeforeStartBT continues the start.
            If (Not Loader.TheAppPhone Is Nothing) Then
                If (Loader.TheAppPhone.Get_IsBTPortCreated()) Then
                    StandardDialogs.MsgBox.Show(Strings.txt_MsgStopMobilePhoneBeforeStartBT, StandardDialogs.MsgBox.enButtons.YesNo, StandardDialogs.MsgBox.enDefaultBt.btYes, New StandardDialogs.MsgBox.MsgBoxDone(AddressOf MB_StopMobilePhoneBeforeStartBT))
                    Exit Sub
                End If
            End If
        Catch ex_start3 As Exception
        End Try

#End If
        DoStart()
    End Sub

    ''' <summary>
    ''' On Yes the phone application's Bluetooth connection is stopped and the start proceeds; any
    ''' other answer silently abandons the start.
    ''' </summary>
    Private Sub MB_StopMobilePhoneBeforeStartBT(ByVal result As System.Windows.Forms.DialogResult)
        Select Case result
            Case System.Windows.Forms.DialogResult.Yes
                Try
                    If (Not Loader.TheAppPhone Is Nothing) Then
                        Loader.TheAppPhone.ExternStopBluetoothConnection()
                    End If
                Catch ex_exstop As Exception
                End Try
                Try
                    DoStart()
                Catch ex_dostart3 As Exception
                End Try
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Performs the full start sequence in a fixed order: resolve the selected device, tear down
    ''' any earlier session, hang up and release the old connection and port, check the RAS
    ''' selection, open the Bluetooth port, find the RAS entry, write modem init strings, dial and
    ''' finally persist the choices. The earlier port must be destroyed before CreatePort is called
    ''' on the same port number.
    ''' </summary>
    Private Sub DoStart()

        Try

            m_boStartGPRSLastAction = True

            Try
                strSpeakLast = ""
                ' BTAddress holds the same Address.ToString text that FillPhoneList stored, so it
                ' can be turned back into an address and looked up among the known devices.
                Dim btaddr As BluetoothEx.BT_ADDR = New BluetoothEx.BT_ADDR((CType(LB_phone.SelectedItem, clsPhoneProfileBluetoothDeviceDisplay)).BTAddress)
                m_SelectedDevice = BluetoothEx.Devices.FindDeviceFromAddress(btaddr)
                If (m_SelectedDevice Is Nothing) Then
                    ShowInfoText(Strings.txt_ExceptionSelectedDeviceNotFound)
                End If
            Catch ex_devaddr As Exception
                ShowInfoText(Strings.txt_ExceptionSelectedDeviceNotFound)
                Exit Sub
            End Try

            If (m_boStopActivitiesDone = False) Then
                OnStopActivities(False)
            End If

            m_boStopActivitiesDone = False

            Dim boDoHangUp As Boolean = True

            ' If no connection exists yet, reading Status throws, the flag stays True, and the
            ' hang-up below throws into its own empty handler.
            Try
                If (ras_conn.Status.State = Intelliprog.Net.RasConnState.Disconnected) Then
                    boDoHangUp = False
                End If
            Catch ex_chk2 As Exception

            End Try

            Try
                If (boDoHangUp) Then
                    ras_conn.Hangup()
                    ' One-second pauses between hang-up, dispose and the following port
                    ' destruction give the modem and RAS layer time to settle.
                    System.Threading.Thread.Sleep(1000)
                    ras_conn.Dispose()
                    System.Threading.Thread.Sleep(1000)
                End If
            Catch ex_rashangup As Exception

            End Try

            Try
                BTDestroyPort(False)
            Catch ex_btdestroyport As Exception

            End Try

            Try
                If (LB_RASConnection.Items.Count = 0) Then
                    ShowInfoText(Strings.txt_ErrorNoRASConnection)
                    Exit Sub
                End If
                If (LB_RASConnection.SelectedIndex < 0) Then
                    ShowInfoText(Strings.txt_ErrorNoRASConnectionSelected)
                    Exit Sub
                End If
            Catch ex_rascheck As Exception

            End Try

            ' On failure the running flag and buttons are reset and an error is shown.
            Try
                If (Not (BTCreatePort())) Then
                    enIsGPRSRunning = False
                    ManageStartOrStopVisible()
                    ShowInfoText(Strings.txt_ErrorBluetoothCreatePort)
                End If
            Catch ex_btcreate As Exception

            End Try

            ' Dial connection
            Try
                Dim strName As String = CStr(LB_RASConnection.SelectedItem)
                If (strName Is Nothing) Then
                    ShowInfoText(Strings.txt_RASEntryNotFound)
                    Exit Sub
                Else
                    ' Cleared first so a name that no longer matches any entry is detected as
                    ' Nothing. The match is case-sensitive, and if several entries share the name
                    ' the last one wins.
                    ras_conn = Nothing
                    Dim rasentry As Intelliprog.Net.RasEntry
                    For Each rasentry In Intelliprog.Net.Ras.Entries
                        If (String.Compare(strName, rasentry.Name) = 0) Then
                            ras_conn = rasentry
                        End If
                    Next

                    If (ras_conn Is Nothing) Then
                        ShowInfoText(Strings.txt_RASEntryNotFound)
                        Exit Sub
                    End If
                End If
            Catch ex_rasentry As Exception
                ShowInfoText(Strings.txt_RASEntryNotFound)
                Exit Sub
            End Try

            Try

                ' add strings in registry to init GSM modem
                Dim registry_unimodem_init As Microsoft.Win32.RegistryKey
                Dim rassettings As GPRSData.clsRASConnectionSettings
                Dim intCounter As Integer
                ' Rewrites the numbered init values under the modem driver's Init key, which the
                ' comment above describes as the strings used to initialize the GSM modem before
                ' dialing.
                registry_unimodem_init = Registry.LocalMachine.OpenSubKey("Drivers\Unimodem\Init", True)
                rassettings = New GPRSData.clsRASConnectionSettings
                GPRSData.ResetRASConnectionSettingsExt(rassettings)
                GPRSData.ReadRASConnectionSettingsExt(ras_conn.Name, rassettings)
                ' Three cases. If explicit AT commands are set, e.g. "at+a;at+b", they become
                ' values "1"="at+a", "2"="at+b", and "ate0" goes at "3", each ending in a carriage
                ' return. Otherwise, if an access point name is set, a PDP context definition goes
                ' at "1" and "ate0" at "2". With neither, only "ate0" is written at "1". "ate0" is
                ' the standard command that turns off command echo. Values with higher numbers
                ' from earlier runs are not removed.
                If (IsEntryEmptyString(rassettings.atcommandsbeforedialing) = False) Then
                    Dim strSplit() As String = Nothing
                    strSplit = rassettings.atcommandsbeforedialing.Split(C_LOCAL_SPLIT_ATCOMMANDS)
                    intCounter = 1
                    Dim strValue As String
                    For Each strValue In strSplit
                        registry_unimodem_init.SetValue(intCounter.ToString, strValue & vbCr)
                        intCounter += 1
                    Next
                    registry_unimodem_init.SetValue(intCounter.ToString, "ate0" & vbCr)
                ElseIf (IsEntryEmptyString(rassettings.accesspointname) = False) Then
                    registry_unimodem_init.SetValue("1", "at+cgdcont=1,""IP"",""" & rassettings.accesspointname & """, """",0,0" & vbCr)
                    registry_unimodem_init.SetValue("2", "ate0" & vbCr)
                Else
                    registry_unimodem_init.SetValue("1", "ate0" & vbCr)
                End If
                registry_unimodem_init.Close()
            Catch ex_regset As Exception

            End Try

            ' Dial returns 0 on success; Settings.boDialAsync (default True) means the connection
            ' then proceeds in the background and its progress is picked up by OnTimerStatus.
            Dim lngStatus As Integer = ras_conn.Dial(Settings.boDialAsync)
            If (lngStatus <> 0) Then
                ShowInfoText(Strings.txt_ErrorCannotDialSelectedConnectoid)
            Else
                Try
                    m_boBTPortOpen = True
                    enIsGPRSRunning = True
                    ManageStartOrStopVisible()
                Catch ex_time As Exception

                End Try
            End If

            Try
                ' Saves the RAS entry name and the device address; WriteGPRSSettings writes the
                ' file only if either value differs from what is stored.
                Me.WriteGPRSSettings(CStr(LB_RASConnection.SelectedItem), m_SelectedDevice.Address.ToString)
            Catch ex_writesettings As Exception

            End Try

            TB_Status.Focus()

        Catch exstart As Exception
            ShowInfoText(Strings.txt_ErrorCannotDialSelectedConnectoid)
        End Try

    End Sub

    ''' <summary>
    ''' Treats Nothing, "" and strings made only of space characters as empty. For example, "   "
    ''' becomes "" after removing spaces and returns True, while "a b" returns False. A Nothing
    ''' argument throws on Length and the handler returns True. Tabs and other whitespace do not
    ''' count as empty.
    ''' </summary>
    Public Shared Function IsEntryEmptyString(ByVal strEntry As String) As Boolean
        Try
            If (strEntry.Length = 0) Then
                Return True
            End If
            Dim strEntry2 As String = strEntry.Replace(" ", "")
            If (strEntry2.Length = 0) Then
                Return True
            End If
            Return False
        Catch ex_isempty As Exception
            Return True
        End Try
    End Function

    Private Sub BT_Stop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Stop.Click
        OnStop(True, False)
    End Sub

    ''' <summary>
    ''' Shared stop path for the buttons, the menu, ExternStop (boSetFocus False) and suspend
    ''' (boOnSuspend True). On suspend, messages are shown without taking focus.
    ''' </summary>
    Private Sub OnStop(ByVal boSetFocus As Boolean, ByVal boOnSuspend As Boolean)
        m_boStartGPRSLastAction = False
        m_boStopActivitiesDone = True
        Try
            ' Captured before OnStopActivities because BTDestroyPort clears enIsGPRSRunning; the
            ' hang-up message is shown only if a session was actually running.
            Dim boGPRSRunning As Boolean = enIsGPRSRunning
            OnStopActivities(boOnSuspend)
            If (boGPRSRunning) Then
                If (boOnSuspend) Then
                    ShowInfoText(Strings.txt_HangUpRASConnection, False)
                Else
                    ShowInfoText(Strings.txt_HangUpRASConnection, True)
                End If
            End If
            strSpeakLast = ""
            If (boSetFocus) Then
                If (boOnSuspend = False) Then
                    TB_Status.Focus()
                End If
            Else
                ' Callers that do not want focus (external stop, suspend) get a fixed one-second
                ' pause after teardown instead.
                System.Threading.Thread.Sleep(1000)
            End If
        Catch ex_stop0 As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Teardown order is hang up, wait the configured time, destroy the Bluetooth port, then
    ''' dispose the RAS entry. Each step has its own handler, so a failure in one does not skip the
    ''' rest.
    ''' </summary>
    Private Sub OnStopActivities(ByVal boOnSuspend As Boolean)
        Try
            ras_conn.Hangup()
        Catch ex_rashangup2 As Exception
        End Try
        Try
            System.Threading.Thread.Sleep(Settings.intWaitAfterHangUpInMilliSeconds)
        Catch ex_wait As Exception

        End Try
        Try
            BTDestroyPort(boOnSuspend)
        Catch ex_stop2 As Exception
        End Try
        RASConnectionDispose()
    End Sub

    Private Sub RASConnectionDispose()
        Try
            ras_conn.Dispose()
        Catch ex_rasdispose As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Lets other parts of the application ask whether a GPRS session is currently considered
    ''' active.
    ''' </summary>
    Public Function IsGPRSRunning() As Boolean
        Try
            Return enIsGPRSRunning
        Catch ex_run As Exception
        End Try
    End Function

    ''' <summary>
    ''' Stop entry point for code outside the form; runs without moving focus and ends with a
    ''' one-second pause inside OnStop.
    ''' </summary>
    Public Sub ExternStop()
        Try
            OnStop(False, False)
        Catch ex_extern As Exception
        End Try
    End Sub


    Private Sub BT_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        Me.Hide()
    End Sub

    Private Sub BT_Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        Me.Hide()
    End Sub
#End Region

#Region "Rasconnection manager"
    '----------------------------------------------------------------------------------
    ' RAS connection manager - control button
    '----------------------------------------------------------------------------------
    Private Sub BT_RASConnectionManager_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_RASConnectionManager.Click
        OnNewEntry()
    End Sub

    ''' <summary>
    ''' Opens the RAS manager on the selected entry, or on "" if reading the selection throws. The
    ''' result comes back through Event_Done.
    ''' </summary>
    Private Sub OnNewEntry()
        Try
            Try
                objfrmRASManager.MyInit(CStr(LB_RASConnection.SelectedItem))
            Catch ex_init As Exception
                objfrmRASManager.MyInit("")
            End Try
            objfrmRASManager.Show()
            objfrmRASManager.BringToFront()
        Catch exrasnew As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Compares each value with the stored one and writes GPRS.XML only when at least one changed,
    ''' avoiding a file write on every start.
    ''' </summary>
    Private Sub WriteGPRSSettings(ByVal strLastRASConnectionPara As String, ByVal strLastPhonePara As String)
        Try
            Dim boWrite As Boolean = False
            If (String.Compare(strLastPhonePara, Settings.strLastPhone) <> 0) Then
                Settings.strLastPhone = strLastPhonePara
                boWrite = True
            End If
            If (String.Compare(strLastRASConnectionPara, Settings.strLastRASConnection) <> 0) Then
                Settings.strLastRASConnection = strLastRASConnectionPara
                boWrite = True
            End If
            If (boWrite) Then
                FormReader.WriteUserData(Settings, "GPRS.XML", "")
            End If
        Catch ex_write0 As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A non-empty name means the manager created or chose an entry. It is saved as the last
    ''' connection and the list is refreshed preferring that saved entry. Nothing or "" means no
    ''' choice, so the current selection is kept if it still exists.
    ''' </summary>
    Private Sub OnEvent_rmEditRASConnectionDone(ByVal boOK As Boolean, ByVal strRASConnectionNamePara As String) Handles objfrmRASManager.Event_Done
        Try
            Me.Show()
            Me.BringToFront()
            If (strRASConnectionNamePara Is Nothing) Then
                RefreshRASConnectionList(True)
            ElseIf (strRASConnectionNamePara.Length > 0) Then
                WriteGPRSSettings(strRASConnectionNamePara, Settings.strLastPhone)
                RefreshRASConnectionList(False)
            Else
                RefreshRASConnectionList(True)
            End If
            LB_RASConnection.Focus()
        Catch ex_event As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the RAS list without the standard profiles and reselects an entry. boPreferLast
    ''' True keeps the previous selection first, then the saved last entry, then index 0. False
    ''' reverses the first two. For example, if the old selection is "A" and the saved entry is "B",
    ''' True selects "A" and False selects "B". If both have vanished, index 0 is used. An empty
    ''' list leaves nothing selected.
    ''' </summary>
    Private Sub RefreshRASConnectionList(ByVal boPreferLast As Boolean)
        Dim intIndex As Integer
        Dim intIndexLast As Integer
        Dim intIndexSelected As Integer
        Dim strLBItem As String
        Try
            intIndexLast = -1
            intIndexSelected = -1
            strLBItem = ""
            Try
                ' Read before Clear, since clearing the list discards the selection.
                strLBItem = CStr(LB_RASConnection.SelectedItem)
            Catch ex_item As Exception
            End Try
            LB_RASConnection.Items.Clear()
            Try
                If (Not Intelliprog.Net.Ras.Entries Is Nothing) Then
                    Dim rasentry As Intelliprog.Net.RasEntry
                    For Each rasentry In Intelliprog.Net.Ras.Entries
                        If (frmRASManager.IsProfileAStandardProfile(rasentry.Name) = False) Then
                            intIndex = LB_RASConnection.Items.Add(rasentry.Name)
                            If (String.Compare(rasentry.Name, Settings.strLastRASConnection) = 0) Then
                                intIndexLast = intIndex
                            End If
                            If (String.Compare(rasentry.Name, strLBItem) = 0) Then
                                intIndexSelected = intIndex
                            End If
                        End If
                    Next
                End If
            Catch ex_items As Exception
            End Try
            If (LB_RASConnection.Items.Count = 0) Then
                Exit Sub
            End If
            If (boPreferLast) Then
                If (intIndexSelected < 0) Then
                    If (intIndexLast < 0) Then
                        LB_RASConnection.SelectedIndex = 0
                    Else
                        LB_RASConnection.SelectedIndex = intIndexLast
                    End If
                Else
                    LB_RASConnection.SelectedIndex = intIndexSelected
                End If
            Else
                If (intIndexLast < 0) Then
                    If (intIndexSelected < 0) Then
                        LB_RASConnection.SelectedIndex = 0
                    Else
                        LB_RASConnection.SelectedIndex = intIndexSelected
                    End If
                Else
                    LB_RASConnection.SelectedIndex = intIndexLast
                End If
            End If
        Catch ex_refresh As Exception
        End Try
    End Sub
#End Region

#Region "Bluetooth phone list"
    '----------------------------------------------------------------------------------
    ' Bluetooth phone list - controle list
    '----------------------------------------------------------------------------------
    Private Sub FillPhoneList()
        Dim intIndex As Integer
        Dim intIndexLast As Integer
        Dim objDevice As BluetoothEx.BluetoothDevice
        Dim devicedisplay As clsPhoneProfileBluetoothDeviceDisplay

        Try

            intIndexLast = -1

            LB_phone.Items.Clear()

            For Each objDevice In BluetoothEx.Devices.Values
                Try
                    If (objDevice.PIN.Length > 0) Then
                        devicedisplay = New clsPhoneProfileBluetoothDeviceDisplay(objDevice.Name, objDevice.Address.ToString(), CStr(objDevice.UserData(C_LOCAL_BLUETOOTH_XML_KEY_USERNAME)))
                        intIndex = LB_phone.Items.Add(devicedisplay)
                        If (String.CompareOrdinal(objDevice.Address.ToString(), Settings.strLastPhone) = 0) Then
                            intIndexLast = intIndex
                        End If
                    End If
                Catch ex_devices1 As Exception

                End Try
            Next

            If (LB_phone.Items.Count > 0) Then
                ' A match at index 0 fails this test but lands on the same entry through the else
                ' branch.
                If (intIndexLast > 0) Then
                    LB_phone.SelectedIndex = intIndexLast
                Else
                    LB_phone.SelectedIndex = 0
                End If
            End If

        Catch ex_devices As Exception

        End Try

    End Sub
#End Region

#Region "SpeechOut"

    ''' <summary>
    ''' Speaks the text through the form reader; any failure is ignored so speech problems never
    ''' disturb connection handling.
    ''' </summary>
    Public Sub SpeechOut(ByVal strSpeakText As String)
        Try
            m_FormReader.SpeechOut(strSpeakText, True, Nothing, False)
        Catch ex_speak As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Always updates the status box. It speaks only when asked, when the text actually changed and
    ''' when the status box has focus, so timer ticks that repeat the same state stay silent.
    ''' </summary>
    Private Sub ShowStatusText(ByVal strText As String, ByVal boSpeakText As Boolean)
        Dim strTextTmp As String = TB_Status.Text
        TB_Status.Text = strText
        If (boSpeakText) Then
            If (strTextTmp <> strText) Then
                If (TB_Status.Focused) Then
                    SpeechOut(TB_Status.Text)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Shows the info box and label. By default it moves focus there; callers on the suspend path
    ''' pass False. The box hides itself again on LostFocus.
    ''' </summary>
    Private Sub ShowInfoText(ByVal strText As String, Optional ByVal boSetFocus As Boolean = True)
        TB_Info.Text = strText
        ManageTextBoxInfoVisible(True)
        If (boSetFocus) Then
            TB_Info.Focus()
        End If
    End Sub

    Private Sub ManageTextBoxInfoVisible(ByVal boVisible As Boolean)
        TB_Info.Visible = boVisible
        TB_Info.Enabled = boVisible
        L_Info.Visible = boVisible
        L_Info.Enabled = boVisible
    End Sub

    ''' <summary>
    ''' Keeps exactly one of Start and Stop visible and enabled, based only on enIsGPRSRunning.
    ''' </summary>
    Private Sub ManageStartOrStopVisible()
        If (enIsGPRSRunning) Then
            BT_Start.Visible = False
            BT_Start.Enabled = False
            BT_Stop.Enabled = True
            BT_Stop.Visible = True
        Else
            BT_Start.Enabled = True
            BT_Start.Visible = True
            BT_Stop.Visible = False
            BT_Stop.Enabled = False
        End If
    End Sub
#End Region

#Region "InitView"
#If VERSION_PRONTO_30 <> 1 Then

    ''' <summary>
    ''' The delegate, callback holder and poll counter are shared because the status box calls back
    ''' into shared methods outside any form instance.
    ''' </summary>
    Friend Delegate Sub InitGPRSDEF_Ready(ByVal success As Boolean)
    Private Shared InitGPRSDEF_Callback As InitGPRSDEF_Ready
    Private Shared InitGPRSDEF_TimeoutCnt As Integer
    Private Shared InitGPRSDEF_success As Boolean
    ''' <summary>
    ''' Runs clsXMLGPRSDef.Start through a status box with message strMsg. The box polls
    ''' StatusBox_IsFinished and, when done, calls StatusBoxCallback, which forwards to the supplied
    ''' Callback. The counter is reset here, so each call gets a fresh set of 7 polls.
    ''' </summary>
    Friend Shared Sub InitGPRS_MSG(ByVal Callback As InitGPRSDEF_Ready, ByVal strMsg As String)

        InitGPRSDEF_Callback = Callback
        InitGPRSDEF_TimeoutCnt = 7
        InitGPRSDEF_success = False

        Dim waitBeforeCallback As Integer = 1 '[sec.]

        StandardDialogs.StatusBox.Show(strMsg, strMsg, New StandardDialogs.StatusBox.fnDoWork(AddressOf clsXMLGPRSDef.Start), waitBeforeCallback, New StandardDialogs.StatusBox.fnStatusBox_WorkDone(AddressOf StatusBox_IsFinished), _
              New StandardDialogs.StatusBox.fnStatusBoxDone(AddressOf StatusBoxCallback), 3000, 0, 500)

    End Sub
    ''' <summary>
    ''' Each poll uses up one try. It returns True as soon as loading finished, or once the counter
    ''' reaches 0 without success. For example, with no success the seventh poll takes the counter
    ''' from 1 to 0 and ends the wait.
    ''' </summary>
    Private Shared Function StatusBox_IsFinished() As Boolean
        InitGPRSDEF_TimeoutCnt -= 1
        InitGPRSDEF_success = clsXMLGPRSDef.IsInitFinished()
        If (Not InitGPRSDEF_success And InitGPRSDEF_TimeoutCnt <= 0) Then
            Return True
        Else
            Return InitGPRSDEF_success
        End If
    End Function
    ''' <summary>
    ''' Always reports True to the stored callback, whatever the dialog result or the load outcome.
    ''' </summary>
    Private Shared Sub StatusBoxCallback(ByVal result As System.Windows.Forms.DialogResult)
        InitGPRSDEF_Callback(True)
    End Sub
    ''' <summary>
    ''' Runs after default definitions are loaded: refills both lists so newly registered entries
    ''' appear, and resets the buttons and info box on the instance stored in m_Me.
    ''' </summary>
    Private Shared Sub InitGPRSDEFDone_Callback(ByVal success As Boolean)
        Try
            m_Me.FillPhoneList()
            m_Me.RefreshRASConnectionList(False)
            m_Me.ManageStartOrStopVisible()
            m_Me.ManageTextBoxInfoVisible(False)
            m_Me.TB_Status.Focus()
        Catch ex As Exception

        End Try
    End Sub

#End If
    ''' <summary>
    ''' Shows the form and, on the first call only, loads the default RAS definitions behind a
    ''' status box; later calls just show the form.
    ''' </summary>
    Friend Sub ShowMeOnMenu()
        Try
            ShowMe()

            ' set init flag
            If (m_boInitRASConnection = False) Then
                m_boInitRASConnection = True
#If VERSION_PRONTO_30 <> 1 Then
                clsXMLGPRSDef.Init(m_FormReader)
                InitGPRS_MSG(AddressOf InitGPRSDEFDone_Callback, Strings.txt_MsgRegisterDefaultRASConnections)
#End If
            End If
        Catch ex_show1 As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Refills the phone list to pick up newly paired devices and restores the previous selection
    ''' by address. Otherwise it selects the first entry, and with an empty list that assignment
    ''' throws and is caught. The form is then shown and brought to front.
    ''' </summary>
    Friend Sub ShowMe()
        Dim intIndex As Integer
        Dim strSelected As String
        Try
            strSelected = ""
            Try
                strSelected = CType(LB_phone.SelectedItem, clsPhoneProfileBluetoothDeviceDisplay).BTAddress
            Catch ex_item As Exception

            End Try
            FillPhoneList()

            LB_phone.SelectedIndex = 0
            For intIndex = 0 To LB_phone.Items.Count - 1
                If (CType(LB_phone.Items(intIndex), clsPhoneProfileBluetoothDeviceDisplay).BTAddress = strSelected) Then
                    LB_phone.SelectedIndex = intIndex
                    Exit For
                End If
            Next intIndex

        Catch ex_show As Exception

        End Try
        TB_Status.Focus()
        If (Me.Visible = False) Then
            Me.Show()
        End If
        Me.BringToFront()
    End Sub

#End Region

#Region "BTSearchNew, BTDestroyPort, Check_IsBluetoothRunning"

    Private Function Check_IsBluetoothRunning() As Boolean
        Return BluetoothEx.IsBluetoothRunning()
    End Function

    ''' <summary>
    ''' Destroys the Bluetooth port and then always clears the port and running flags, stops the
    ''' power-off timer and resets the buttons, even if destruction threw. A failure is reported
    ''' without stealing focus when suspending.
    ''' </summary>
    Private Sub BTDestroyPort(ByVal boOnSuspend As Boolean)

        Try
            BluetoothEx.DestroyPort(C_BLUETOOTH_COMPORT, "COM")
        Catch ex_destroy As Exception
            If (boOnSuspend) Then
                ShowInfoText(Strings.txt_ExceptionDestroyBluetoothPort, False)
            Else
                ShowInfoText(Strings.txt_ExceptionDestroyBluetoothPort)
            End If
        End Try

        Try
            m_boBTPortOpen = False
            TimerAutoPowerOff_Enable(False)
            enIsGPRSRunning = False
            ManageStartOrStopVisible()
        Catch exset As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Opens a serial-profile Bluetooth port to m_SelectedDevice on the fixed port number. On
    ''' success it starts the timer that keeps the device from powering off and marks the session
    ''' running. On failure or exception it stops that timer and returns False.
    ''' </summary>
    Private Function BTCreatePort() As Boolean

        Try
            Dim boCreated As Boolean = BluetoothEx.CreatePort(C_BLUETOOTH_COMPORT, BluetoothEx.ServiceTypes.Serial, m_SelectedDevice, True, "COM")
            If (boCreated) Then
                TimerAutoPowerOff_Enable(True)
                m_boBTPortOpen = True
                enIsGPRSRunning = True
                ManageStartOrStopVisible()
                Return m_boBTPortOpen
            Else
                TimerAutoPowerOff_Enable(False)
                m_boBTPortOpen = False
                enIsGPRSRunning = False
                Return False
            End If
        Catch ex_createport As Exception
            TimerAutoPowerOff_Enable(False)
            Return False
        End Try

    End Function
#End Region

#Region "Menu events"

    Private Sub MI_Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Start.Click
        OnStart()
    End Sub

    Private Sub MI_Stop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Stop.Click
        OnStop(True, False)
    End Sub

    Private Sub MI_NewRASEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NewRASEntry.Click
        OnNewEntry()
    End Sub

    Private Sub MI_Status_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Status.Click
        TB_Status.Focus()
    End Sub

    Private Sub MI_PhoneList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_PhoneList.Click
        LB_phone.Focus()
    End Sub

    Private Sub MI_RASConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_RASConnection.Click
        LB_RASConnection.Focus()
    End Sub

#End Region

#Region "Application manager events"

    '----------------------------------------------------------------------------------
    ' Application manager events
    '----------------------------------------------------------------------------------
    Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles m_AppManager.On_MenuItemClick
        ' On the first menu activation the definition reader is set up and the lists are filled,
        ' but clsXMLGPRSDef.Start is not run here, unlike ShowMeOnMenu. The form is shown on every
        ' activation.
        Try

            If (m_boInitRASConnection = False) Then
                m_boInitRASConnection = True
                Try
#If VERSION_PRONTO_30 <> 1 Then
                    clsXMLGPRSDef.Init(m_FormReader)
#End If
                Catch ex_init As Exception

                End Try
                FillPhoneList()
                RefreshRASConnectionList(False)
                ManageStartOrStopVisible()
                ManageTextBoxInfoVisible(False)
                Me.TB_Status.Focus()
            End If
        Catch ex_menuevent As Exception

        End Try
        ShowMe()
    End Sub

    ''' <summary>
    ''' Only the first request in a suspend cycle stops the connection; later ones just count up.
    ''' For example, the counter goes 0→1 before OnStop and 1→2 after it, so a second request at 2
    ''' does nothing. deny is never set, so suspend is not blocked.
    ''' </summary>
    Private Sub On_RequestSuspend(ByRef deny As Boolean) Handles m_AppManager.On_RequestSuspend
        If (intRequestSuspendCounter = 0) Then
            intRequestSuspendCounter += 1
            Try
                OnStop(False, True)
            Catch ex_buttoncancel As Exception

            End Try
        End If
        intRequestSuspendCounter += 1
    End Sub

    ''' <summary>
    ''' Suspending and waking both reset the counter, so the next suspend cycle stops the connection
    ''' again.
    ''' </summary>
    Private Sub On_Suspending() Handles m_AppManager.On_Suspending
        intRequestSuspendCounter = 0
    End Sub
    Private Sub OnWakeUp() Handles m_AppManager.On_WakeUp
        intRequestSuspendCounter = 0
    End Sub

#End Region

#Region "OnTimerStatus"

    ''' <summary>
    ''' Polls the RAS state and maps it to status text, button state and the running flag.
    ''' Disconnected also releases a still-open port. Connected keeps resetting the power-off
    ''' counter. OpenPort reports a missing Bluetooth link when Bluetooth is down or no port is
    ''' held. Any RAS error appends its error code. When no connection exists, reading Status throws
    ''' and the handler shows either "no BT connection" or "disconnected", depending on
    ''' m_boBTPortOpen.
    ''' </summary>
    Private Sub OnTimerStatus()
        Dim strState As String
        Try
            Dim rasstatus As Intelliprog.Net.ConnectionStatus = ras_conn.Status
            strState = GetLocalizeRASStatusString(rasstatus.State)
            If (rasstatus.RasError = Intelliprog.Net.RasError.NoError) Then
                If (rasstatus.State = Intelliprog.Net.RasConnState.Disconnected) Then
                    ' A link that dropped by itself still holds the Bluetooth port this form opened;
                    ' it is destroyed here, which also stops the power-off timer.
                    If (m_boBTPortOpen) Then
                        BTDestroyPort(False)
                    End If
                    ShowStatusText(strState, True)
                    enIsGPRSRunning = False
                    ManageStartOrStopVisible()
                ElseIf (rasstatus.State = Intelliprog.Net.RasConnState.Connected) Then
                    TimerAutoPowerOff_Enable(True)
                    ShowStatusText(strState, True)
                    enIsGPRSRunning = True
                    ManageStartOrStopVisible()
                Else
                    If (rasstatus.State = Intelliprog.Net.RasConnState.OpenPort) Then
                        If (Check_IsBluetoothRunning() = False) Then
                            strState = Strings.txt_NoBTConnection
                            ShowStatusText(strState, True)
                            Exit Sub
                        End If
                        If (m_boBTPortOpen = False) Then
                            strState = Strings.txt_NoBTConnection
                            ShowStatusText(strState, True)
                            Exit Sub
                        End If
                    ElseIf (rasstatus.State = Intelliprog.Net.RasConnState.PortOpened) Then
                        enIsGPRSRunning = True
                        ManageStartOrStopVisible()
                    End If
                    ShowStatusText(strState, True)
                End If
            Else
                enIsGPRSRunning = False
                ManageStartOrStopVisible()
                ShowStatusText(strState & " " & Strings.txt_ErrorNo & " " & rasstatus.RasError.ToString, True)
            End If
        Catch ex_timer As Exception
            enIsGPRSRunning = False
            ManageStartOrStopVisible()
            If (m_boBTPortOpen = False) Then
                strState = Strings.txt_NoBTConnection
                ShowStatusText(strState, True)
                Exit Sub
            Else
                ShowStatusText(GetLocalizeRASStatusString(Intelliprog.Net.RasConnState.Disconnected), True)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the localized text for each known RAS state; any state not listed returns the
    ''' "Unknown" text.
    ''' </summary>
    Private Function GetLocalizeRASStatusString(ByVal enRasStatus As Intelliprog.Net.RasConnState) As String
        Select Case enRasStatus
            Case Intelliprog.Net.RasConnState.AllDevicesConnected
                Return Strings.txt_AllDevicesConnected
            Case Intelliprog.Net.RasConnState.AuthAck
                Return Strings.txt_AuthAck
            Case Intelliprog.Net.RasConnState.AuthCallback
                Return Strings.txt_AuthCallback
            Case Intelliprog.Net.RasConnState.AuthChangePassword
                Return Strings.txt_AuthChangePassword
            Case Intelliprog.Net.RasConnState.Authenticate
                Return Strings.txt_Authenticate
            Case Intelliprog.Net.RasConnState.Authenticated
                Return Strings.txt_Authenticated
            Case Intelliprog.Net.RasConnState.AuthLinkSpeed
                Return Strings.txt_AuthLinkSpeed
            Case Intelliprog.Net.RasConnState.AuthNotify
                Return Strings.txt_AuthNotify
            Case Intelliprog.Net.RasConnState.AuthProject
                Return Strings.txt_AuthProject
            Case Intelliprog.Net.RasConnState.AuthRetry
                Return Strings.txt_AuthRetry
            Case Intelliprog.Net.RasConnState.CallbackSetByCaller
                Return Strings.txt_CallbackSetByCaller
            Case Intelliprog.Net.RasConnState.ConnectDevice
                Return Strings.txt_ConnectDevice
            Case Intelliprog.Net.RasConnState.Connected
                Return Strings.txt_Connected
            Case Intelliprog.Net.RasConnState.DeviceConnected
                Return Strings.txt_DeviceConnected
            Case Intelliprog.Net.RasConnState.Disconnected
                Return Strings.txt_Disconnected
            Case Intelliprog.Net.RasConnState.Interactive
                Return Strings.txt_Interactive
            Case Intelliprog.Net.RasConnState.OpenPort
                Return Strings.txt_OpenPort
            Case Intelliprog.Net.RasConnState.PasswordExpired
                Return Strings.txt_PasswordExpired
            Case Intelliprog.Net.RasConnState.PortOpened
                Return Strings.txt_PortOpened
            Case Intelliprog.Net.RasConnState.PrepareForCallback
                Return Strings.txt_PrepareForCallback
            Case Intelliprog.Net.RasConnState.Projected
                Return Strings.txt_Projected
            Case Intelliprog.Net.RasConnState.ReAuthenticate
                Return Strings.txt_ReAuthenticate
            Case Intelliprog.Net.RasConnState.RetryAuthentication
                Return Strings.txt_RetryAuthentication
            Case Intelliprog.Net.RasConnState.WaitForCallback
                Return Strings.txt_WaitForCallback
            Case Intelliprog.Net.RasConnState.WaitForModemReset
                Return Strings.txt_WaitForModemReset
            Case Else
                Return Strings.txt_Unknown
        End Select

    End Function


    Private Sub TimerStatus_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStatus.Tick
        OnTimerStatus()
    End Sub

    ''' <summary>
    ''' The status timer runs only while the form is active; activation also refreshes the status at
    ''' once instead of waiting for the first tick.
    ''' </summary>
    Private Sub frmGPRS_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        OnTimerStatus()
        TimerStatus.Enabled = True
    End Sub

    Private Sub frmGPRS_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        TimerStatus.Enabled = False
    End Sub
#End Region

#Region "SpeechOut"

    ''' <summary>
    ''' The info box is only a transient message area and disappears once focus leaves it.
    ''' </summary>
    Private Sub TB_Info_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TB_Info.LostFocus
        ManageTextBoxInfoVisible(False)
    End Sub

    ''' <summary>
    ''' Suppresses repeated announcements for the status box. When the spoken item's Left:Top
    ''' position equals TB_Status's, e.g. "10:40" against "10:40", and its text matches
    ''' strSpeakLast, the part that would be spoken (content, or label when content is empty) is
    ''' blanked. A new text is stored as the last one instead.
    ''' </summary>
    Private Sub FormReader_ON_SpeechOut(ByVal C As Pronto.FormReader.clsControl, ByRef content As String, ByRef label As String, ByRef ContentSpeechControl As Pronto.ParserControl) Handles m_FormReader.ON_SpeechOut
        Dim strSpeakCurrent As String
        Try

            If (content = "") Then
                strSpeakCurrent = label
            Else
                strSpeakCurrent = content
            End If

            If (C.C.Left.ToString() & ":" & C.C.Top.ToString = TB_Status.Left.ToString() & ":" & TB_Status.Top.ToString()) Then
                If (strSpeakLast = strSpeakCurrent) Then
                    If (content = "") Then
                        label = ""
                    Else
                        content = ""
                    End If
                Else
                    strSpeakLast = strSpeakCurrent
                End If
            End If

        Catch ex_speakout As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Clearing the last spoken text lets the status be announced again when focus returns.
    ''' </summary>
    Private Sub TB_Status_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TB_Status.LostFocus
        strSpeakLast = ""
    End Sub

#End Region

#Region "Unable AutoPowerOFF"
    ''' <summary>
    ''' While enabled, each tick resets the auto power-off counter as long as Bluetooth is running,
    ''' so the device does not switch off during a session.
    ''' </summary>
    Private Sub TimerAutoPowerOff_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerAutoPowerOff.Tick
        If (Check_IsBluetoothRunning()) Then
            UnableAutoPowerOff(True)
        End If
    End Sub
    ''' <summary>
    ''' Enabling also resets the counter immediately rather than waiting for the first tick.
    ''' </summary>
    Private Sub TimerAutoPowerOff_Enable(ByVal boEnable As Boolean)
        Try
            TimerAutoPowerOff.Enabled = boEnable
            If (boEnable) Then
                UnableAutoPowerOff(False)
            End If
        Catch ex_autooff2 As Exception
        End Try
    End Sub

    Private Sub UnableAutoPowerOff(ByVal boOnTick As Boolean)
        Try
            m_AppManager.AutoPowerOff_ResetCounter()
        Catch ex_autooff1 As Exception

        End Try
    End Sub

#End Region

#Region "Structures"

    ''' <summary>
    ''' Holds the error and search message texts as separate named fields, one for each of the
    ''' matching error entries in clsGPRSStrings.
    ''' </summary>
    Public Structure GPRS_ERRORINFOSTRING_STRUCT
        Public strErrorNo As String
        Public strErrorBluetoothIsNotRunning As String
        Public strErrorBluetoothCreatePort As String
        Public strErrorNoRASConnection As String
        Public strErrorNoRASConnectionSelected As String
        Public strErrorNoBTDevice As String
        Public strErrorNoBTDeviceSelected As String
        Public strErrorCannotDialSelectedConnectoid As String

        Public strSearchingBluetoothDevices As String
    End Structure

#End Region

End Class
