' Hosts the remote screen reader as a device application window. It registers a Tools menu entry,
' localizes its controls and strings, and builds one clsRemoteSR that does the connection work.
' While the form is active, remote mode is on, the braille-display and auto-suspend timers run,
' and device keys are passed to the remote braille handler. Opening the FormReader menu or
' deactivating the form turns remote mode off. Connection events from clsRemoteSR toggle the
' Connect and Disconnect menu items. Closing the form releases clsRemoteSR and sets
' remoteSRDisposed, so later handlers skip it.
#Region "Imports"
Imports Pronto

#End Region

Public Class frmRemoteSR

#Region "Variables and properties"

    Private oRSRMessages As clsRSRMessages

    ''' <summary>
    ''' Set when the form closes and RemoteSR is released; the key, mode and activation handlers
    ''' check it before touching RemoteSR.
    ''' </summary>
    Private remoteSRDisposed As Boolean = False
    ''' <summary>
    ''' Set by each FormReader braille output and cleared on every braille-timer tick, so remote
    ''' braille data is redrawn only after local braille output has run.
    ''' </summary>
    Private bBrailleOutCalled As Boolean = False
    Private Const sAppName As String = "Remote Screen Reader"

    Private WithEvents oMng As Pronto.AppManager
    Private WithEvents oFR As Pronto.FormReader

#End Region

#Region "Init and Classes"

    Sub New()
        MyBase.New()

        InitializeComponent()

        ' Init must follow InitializeComponent because it localizes controls created there and
        ' reads them later.
        Init()

    End Sub

#End Region

#Region "Settings"
    Private WithEvents formSettings As frmSettings
    Private WithEvents formConnectionSettings As frmConnectionOptions
    Dim WithEvents RemoteSR As clsRemoteSR

#End Region

#Region "Managers"

    ''' <summary>
    ''' Fills oRSRMessages with localized strings, so it needs both oFR and oRSRMessages to exist
    ''' already.
    ''' </summary>
    Private Sub Localize()
        'Control localization (requires FormReader LocalizeControls call !!!)
        oFR.LocalizeControls("RemoteScreenReader.xml", Nothing)

        'Other strings localization (not related to controls)
        oFR.LocalizeStrings(oRSRMessages, "RemoteScreenReader.xml", "")
    End Sub

    ''' <summary>
    ''' Order matters: oRSRMessages is created and localized before clsRemoteSR receives it, and the
    ''' settings forms are created last.
    ''' </summary>
    Private Sub Init()

        oMng = New Pronto.AppManager(Me)
        oFR = New Pronto.FormReader(Me, False)
        ' Deactivate is wired by hand here, while Activated is wired with Handles.
        AddHandler Me.Deactivate, AddressOf frmRemoteSR_Deactivate

        ' Clicking this Tools entry raises On_MenuItemClick, which shows the form and brings it to
        ' front.
        oMng.AddMenuItem(sAppName, Pronto.AppManager.MenuSection.TOOLS, 1000)
        oRSRMessages = New clsRSRMessages()

        Localize()

        RemoteSR = New clsRemoteSR(oRSRMessages)
        InstanciateFormSettings()
        InstanciateFormConnectionSettings()
    End Sub

    ''' <summary>
    ''' For the message box the label is always blanked, and the content only while connected, so
    ''' local text does not overwrite remote braille data.
    ''' </summary>
    Private Sub oFR_ON_BrailleOut(ByVal C As Pronto.FormReader.clsControl, ByRef content As String, ByRef label As String) Handles oFR.ON_BrailleOut
        bBrailleOutCalled = True
        If C.C Is txtMessages Then
            label = "" 'Let FR suppress the label
            If RemoteSR.Check_IsConnected Then content = "" 'Let FR suppress the content
        End If
    End Sub

    ''' <summary>
    ''' In remote mode every device key is consumed and forwarded; for P1 and P2 each pressed
    ''' position key is sent separately, e.g. position keys 3 and 5 become "C3" then "C5". Outside
    ''' remote mode the key is left for FormReader.
    ''' </summary>
    Private Sub oFR_ON_DeviceKey(ByVal c As Pronto.FormReader.clsControl, ByVal ie As Keyboard.clsDeviceKeys, ByRef Consumed As Boolean) Handles oFR.ON_DeviceKey
        If Not (remoteSRDisposed) Then
            If RemoteSR.RemoteMode Then

                Dim deviceKey As String = ie.DeviceKeyString.ToString
                Select Case deviceKey
                    Case "P1", "P2"

                        Dim keys As Integer() = ie.Positionkeys
                        Dim i As Integer
                        For Each i In keys

                            RemoteSR.oRemoteBraille.HandleDeviceKeys("C" & i.ToString)
                        Next
                    Case Else
                        RemoteSR.oRemoteBraille.HandleDeviceKeys(deviceKey)
                End Select

                Consumed = True
            End If
        End If

    End Sub

    Private Sub oFR_ON_Key(ByVal C As Pronto.FormReader.clsControl, ByVal e As Pronto.Keyboard.clsPS2Keys) Handles oFR.ON_Key

    End Sub


    ''' <summary>
    ''' Only a manual close goes back into remote mode.
    ''' </summary>
    Private Sub oFR_ON_MenuClosed(ByVal manually As Boolean) Handles oFR.ON_MenuClosed
        If manually Then SetRemoteMode(True)
    End Sub

    Private Sub oFR_ON_MenuOpened() Handles oFR.ON_MenuOpened
        SetRemoteMode(False)
    End Sub

    ''' <summary>
    ''' The timers follow the mode, so braille redraws and auto power-off resets happen only in
    ''' remote mode; after the form closes nothing changes.
    ''' </summary>
    Private Sub SetRemoteMode(ByVal InRemoteMode As Boolean)
        If remoteSRDisposed = False Then
            t_br_display.Enabled = InRemoteMode
            t_AutoSuspend.Enabled = InRemoteMode
            If InRemoteMode = True Then
                RemoteSR.SetRemoteMode((True))
            Else
                RemoteSR.SetRemoteMode((False))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Shows the start message when disconnected or speaks the connected message when connected,
    ''' then calls ManageOutputs before entering remote mode.
    ''' </summary>
    Private Sub frmRemoteSR_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        If remoteSRDisposed = False Then
            If RemoteSR.Check_IsConnected = False Then
                txtMessages.Text = oRSRMessages.msg_StartMessage
            Else
                RemoteSR.SpeakText(oRSRMessages.msg_Connected)
            End If
            RemoteSR.ManageOutputs()
        End If
        SetRemoteMode(True)
    End Sub

    Private Sub frmRemoteSR_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs)
        SetRemoteMode(False)
    End Sub

    Private Sub oMng_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles oMng.On_MenuItemClick
        If Me.Visible = False Then
            Me.Show()
        End If
        Me.BringToFront()


    End Sub

#End Region

#Region "Menu and settings options"

    Private Started As Boolean = False

    Private Sub MIConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MIConnect.Click
        RemoteSR.Connect()
        Started = True
    End Sub

    Private Sub MIDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MIDisconnect.Click
        RemoteSR.Disconnect()
        Started = False
    End Sub

    Private Sub MIConnectionSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MIConnectionSettings.Click
        Me.RunfrmConnectionSettings()
    End Sub

    Private Sub MIGeneralSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MIGeneralSettings.Click
        Me.RunfrmSettings()
    End Sub

    ''' <summary>
    ''' Each settings form is created once and reused; its own buttons hide it rather than close it.
    ''' </summary>
    Private Sub InstanciateFormSettings()
        If Me.formSettings Is Nothing Then
            Me.formSettings = New ProntoAppsRSR.frmSettings
        End If

    End Sub

    Private Sub InstanciateFormConnectionSettings()
        If Me.formConnectionSettings Is Nothing Then

            Me.formConnectionSettings = New ProntoAppsRSR.frmConnectionOptions
        End If
    End Sub

    ''' <summary>
    ''' Restores the disconnected menu state and start message so the user can try connecting again.
    ''' </summary>
    Private Sub RemoteSR_OnConnectionFailed() Handles RemoteSR.OnConnectionFailed
        MIConnect.Enabled = True
        MIDisconnect.Enabled = False
        txtMessages.Text = oRSRMessages.msg_StartMessage
    End Sub

    Private Sub RemoteSR_OnConnectionSuccedeed() Handles RemoteSR.OnConnectionSuccedeed
        txtMessages.Text = ""
        MIConnect.Enabled = False
        MIDisconnect.Enabled = True
    End Sub

    ''' <summary>
    ''' Options and messages must be assigned before FormDisplayInit, which reads both to fill the
    ''' form.
    ''' </summary>
    Private Sub RunfrmConnectionSettings()
        formConnectionSettings.RSRXMLOptions = RemoteSR.RSRAllOptions
        formConnectionSettings.oRSRLocalizationMessages = oRSRMessages
        formConnectionSettings.FormDisplayInit()
        formConnectionSettings.Show()
        formConnectionSettings.BringToFront()
    End Sub

    Private Sub RunfrmSettings()
        formSettings.RSRXMLOptions = RemoteSR.RSRAllOptions
        formSettings.oRSRLocalizationMessages = oRSRMessages
        formSettings.FormDisplayInit()
        formSettings.Show()
        formSettings.BringToFront()
    End Sub

    ''' <summary>
    ''' Stops the auto-suspend timer, releases RemoteSR and marks it disposed, then disposes both
    ''' settings forms.
    ''' </summary>
    Private Sub frmRemoteSR_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        t_AutoSuspend.Enabled = False
        t_AutoSuspend.Dispose()

        If Not (RemoteSR Is Nothing) Then
            RemoteSR = Nothing
            remoteSRDisposed = True
        End If

        If Not formSettings Is Nothing Then
            formSettings.Dispose()
        End If

        If Not formConnectionSettings Is Nothing Then
            formConnectionSettings.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' While a session is connected, each tick resets the device auto power-off counter so the
    ''' device stays on.
    ''' </summary>
    Private Sub t_AutoSuspend_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles t_AutoSuspend.Tick

        If Not RemoteSR Is Nothing Then
            If RemoteSR.Check_IsConnected Then
                oMng.AutoPowerOff_ResetCounter()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Redraws the last remote braille data only if braille output happened since the previous
    ''' tick, the session is connected and remote mode is on.
    ''' </summary>
    Private Sub t_br_display_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles t_br_display.Tick

        If bBrailleOutCalled = True Then
            If Not RemoteSR Is Nothing Then
                If RemoteSR.Check_IsConnected = True Then
                    If RemoteSR.RemoteMode = True Then
                        RemoteSR.oRemoteBraille.DisplayLastRemoteBRData()
                    End If
                End If
            End If
        End If
        ' Cleared on every tick, whether or not a redraw happened.
        bBrailleOutCalled = False

    End Sub

#End Region 'Menu and settings options


End Class
