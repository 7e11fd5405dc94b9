' Runs an FM radio screen. On construction it adds a launch entry to the app menu and loads
' localized control texts and message strings. Only on supported device types does it then create
' the radio object and the tune-in and station-info subforms; otherwise it shows a notice and
' disables the menu. Menu clicks are passed to the FMRadio object, whose events write back into
' txtInfo or a message box. bNoResume is shared by the mute, start, stop, menu and activation
' handlers, and decides whether leaving a menu unmutes the radio.
Imports ProntoLib
Imports DirectMailClient

Public Class frmFMRadio
    Const sAppName As String = "FM Radio"
    Const sLocFile As String = "FMRadio.xml"
    ''' <summary>
    ''' Raises the click on this app's menu entry, and provides the auto power-off counter that the
    ''' timer resets.
    ''' </summary>
    Dim WithEvents oMng As Pronto.AppManager
    ''' <summary>
    ''' Localizes the form and raises the menu-opened, menu-closed and braille-output events used
    ''' for muting and the braille label.
    ''' </summary>
    Dim WithEvents oFR As Pronto.FormReader
    ''' <summary>
    ''' This one messages object is shared with FMRadio and both subforms. Init fills it through
    ''' Localize before any of them is created, so they all get the localized strings.
    ''' </summary>
    Public oFMRadioMessages As clsFMRadioMessages
    ''' <summary>
    ''' Stays Nothing on devices without a supported radio, which is why most handlers check it
    ''' first.
    ''' </summary>
    Dim WithEvents oFMRadio As FMRadio
    Dim formRadioInfo As frmRadioInfo
    Dim formRadioManualTuneIn As frmTuneIn

    Public Sub New()
        InitializeComponent()
        ' Init runs before the three handlers below are attached, so none of them can fire while
        ' oFMRadio is still unset.
        Init()
        AddHandler miAutomaticPreset.Click, AddressOf miAutomaticPreset_Click
        AddHandler miSeekUP.Click, AddressOf miSeekUP_Click
        AddHandler miSeekDN.Click, AddressOf miSeekDN_Click
    End Sub

    Private Sub Localize()
        ' Control texts and the strings in oFMRadioMessages both come from sLocFile.
        oFR.LocalizeControls(sLocFile, Nothing)
        oFR.LocalizeStrings(oFMRadioMessages, sLocFile, "")
    End Sub

    Private Sub Init()
        oMng = New Pronto.AppManager(Me)
        oFR = New Pronto.FormReader(Me, False)

        oFMRadioMessages = New clsFMRadioMessages()
        ' Clicks on this registered entry come back through oMng_On_MenuItemClick.
        oMng.AddMenuItem(sAppName, Pronto.AppManager.MenuSection.ApplicationsAndProMotion, 1000)

        Localize()

        ' Only these three device types get a radio object. On any other type, oFMRadio and both
        ' subforms stay Nothing.
        Select Case Utilities.DeviceType
            Case Utilities.ProntoDeviceTypes.AT2, Utilities.ProntoDeviceTypes.PPC, Utilities.ProntoDeviceTypes.CEQRFWVGA
                txtInfo.Text = oFMRadioMessages.msg_FirstStartMessage
                oFMRadio = New FMRadio(oFMRadioMessages)

                ' The tune-in form receives oFMRadio, so it must be created after the radio
                ' object.
                InstanciateFormRadioManualTuneIn()
                InstanciateFormRadioInfo()
            Case Else
                txtInfo.Text = oFMRadioMessages.msg_ThisDeviceHasNoRadioChip
                ' With the menu disabled, the radio commands cannot be reached on a device without
                ' a radio.
                miMenu.Enabled = False
        End Select
    End Sub

    ''' <summary>
    ''' Shows the form if it is hidden, and in every case raises it to the front.
    ''' </summary>
    Private Sub oMng_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles oMng.On_MenuItemClick
        If Not Me.Visible Then
            Me.Show()
        End If
        Me.BringToFront()
    End Sub

    Private Sub frmFMRadio_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' The timer is stopped before the references are dropped, so a late tick sees oFMRadio as
        ' Nothing and skips the reset.
        timer_AutoSuspend.Enabled = False
        timer_AutoSuspend.Dispose()
        oFMRadio = Nothing
        oFMRadioMessages = Nothing
    End Sub

    ''' <summary>
    ''' Creates the form only once; later calls reuse the same instance.
    ''' </summary>
    Private Sub InstanciateFormRadioInfo()
        If formRadioInfo Is Nothing Then
            formRadioInfo = New frmRadioInfo(oFMRadioMessages)
        End If
    End Sub

    Private Sub InstanciateFormRadioManualTuneIn()
        If formRadioManualTuneIn Is Nothing Then
            formRadioManualTuneIn = New frmTuneIn(oFMRadioMessages, oFMRadio)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the form was never created. Otherwise it reloads the current station
    ''' details from the radio on every call before showing the form.
    ''' </summary>
    Private Sub RunfrmRadioInfo()
        If formRadioInfo IsNot Nothing Then
            formRadioInfo.FormDisplayInit(oFMRadio.DisplayFMRadioStationInfo())
            formRadioInfo.Show()
            formRadioInfo.BringToFront()

        End If
    End Sub
    Private Sub RunfrmRadioManualTuneIn()
        If formRadioManualTuneIn IsNot Nothing Then
            ' The form is reset through FormDisplayInit each time, before it is shown again.
            formRadioManualTuneIn.FormDisplayInit()
            formRadioManualTuneIn.Show()
            formRadioManualTuneIn.BringToFront()

        End If
    End Sub
    Private Sub oFMRadio_OnRadioStationInfo(ByVal Info As String) Handles oFMRadio.OnRadioStationInfo
        ' Station text from the radio replaces whatever txtInfo showed before, including the
        ' first-start message.
        txtInfo.Text = Info
    End Sub

    Private Sub oFMRadio_OnNotification(ByVal Message As String) Handles oFMRadio.OnNotification
        ' The notification text is used as both body and caption, with a single OK button.
        Pronto.StandardDialogs.MsgBox.Show(Message, Message, Pronto.StandardDialogs.MsgBox.enButtons._OK, Pronto.StandardDialogs.MsgBox.enDefaultBt._2, Nothing)

    End Sub

    Private Sub oFR_ON_MenuOpened() Handles oFR.ON_MenuOpened
        ' While a menu is open the radio is muted, whether or not the user had muted it.
        If oFMRadio IsNot Nothing Then oFMRadio.Mute(True, False)
    End Sub

    Private Sub oFR_ON_MenuClosed(ByVal manually As Boolean) Handles oFR.ON_MenuClosed
        ' Unmutes on menu close unless bNoResume is set. Example: the user clicks Mute, so bMuted
        ' and bNoResume become True; a menu opens and closes, and the radio stays muted.
        If Not (oFMRadio Is Nothing) AndAlso Not oFMRadio.bNoResume Then oFMRadio.Mute(False, False)
    End Sub

    Private Sub frmFMRadio_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Same resume rule as on menu close, applied when the form regains focus.
        If Not (oFMRadio Is Nothing) AndAlso Not oFMRadio.bNoResume Then
            oFMRadio.Mute(False, False)
        End If
    End Sub


    Private Sub oFR_ON_BrailleOut(ByVal C As Pronto.FormReader.clsControl, ByRef content As String, ByRef label As String) Handles oFR.ON_BrailleOut
        ' Clears only the label for txtInfo, so braille output carries the info text without a
        ' caption.
        If C.C Is txtInfo Then label = ""
    End Sub

    Private Sub miRadioStationInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miRadioStationInfo.Click
        RunfrmRadioInfo()
    End Sub

    Private Sub miManualTuneIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miManualTuneIn.Click
        RunfrmRadioManualTuneIn()
    End Sub

    Private Sub timer_AutoSuspend_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timer_AutoSuspend.Tick
        'Pruefen, ob Radio an ist!
        If Not (oFMRadio Is Nothing) AndAlso oFMRadio.bFMOn Then
            ' Resetting the counter on each tick while the radio is on keeps the device from
            ' powering off during playback.
            oMng.AutoPowerOff_ResetCounter()
        End If
    End Sub

    Private Sub miNextStoredRadioStation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miNextStoredRadioStation.Click
        If Not (oFMRadio Is Nothing) Then
            oFMRadio.NextStoredRadioStation()
        End If

    End Sub

    Private Sub miPreviousStoredRadioStation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPreviousStoredRadioStation.Click
        If Not (oFMRadio Is Nothing) Then
            oFMRadio.PreviousStoredRadioStation()
        End If
    End Sub

    Private Sub miStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miStart.Click
        'start radio device if not already started
        If Not (oFMRadio Is Nothing) Then
            ' Starting clears both flags, so the next menu close resumes sound and the next Mute
            ' click mutes.
            oFMRadio.bNoResume = False
            bMuted = False
            oFMRadio.Start()
        End If
    End Sub
    ''' <summary>
    ''' The user's own mute state, separate from the temporary mute applied while a menu is open.
    ''' </summary>
    Dim bMuted As Boolean = False
    Private Sub miMute_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miMute.Click
        If oFMRadio Is Nothing Then Exit Sub
        ' Each click flips bMuted (Start clears it). It is copied into bNoResume so that a user
        ' mute survives menus being opened and closed.
        bMuted = Not bMuted
        oFMRadio.bNoResume = bMuted
        oFMRadio.Mute(bMuted, True)
    End Sub

    Private Sub miStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miStop.Click
        If Not (oFMRadio Is Nothing) Then
            ' Setting bNoResume keeps menu close and activation from unmuting a stopped radio.
            oFMRadio.bNoResume = True
            oFMRadio.Stop()
        End If
    End Sub

    Private Sub miAutomaticPreset_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Starts an automatic station preset with a Nothing argument; seek up and seek down below
        ' follow the same pattern.
        If Not (oFMRadio Is Nothing) Then oFMRadio.StartAutomaticStationsPreset(Nothing)
    End Sub

    Private Sub miSeekUP_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not (oFMRadio Is Nothing) Then oFMRadio.SeekUP(Nothing)
    End Sub

    Private Sub miSeekDN_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not (oFMRadio Is Nothing) Then oFMRadio.SeekDN(Nothing)
    End Sub

    Private Sub miPRS1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPRS1.Click
        ' Slots 1 to 10 each get their own handler, and each handler plays the station stored in
        ' its slot.
        oFMRadio.PlayPresetRadioStation(1)
    End Sub

    Private Sub miPRS2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPRS2.Click
        oFMRadio.PlayPresetRadioStation(2)
    End Sub

    Private Sub miPRS3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPRS3.Click
        oFMRadio.PlayPresetRadioStation(3)
    End Sub

    Private Sub miPRS4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPRS4.Click
        oFMRadio.PlayPresetRadioStation(4)
    End Sub

    Private Sub miPRS5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPRS5.Click
        oFMRadio.PlayPresetRadioStation(5)
    End Sub

    Private Sub miPRS6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPRS6.Click
        oFMRadio.PlayPresetRadioStation(6)
    End Sub

    Private Sub miPRS7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPRS7.Click
        oFMRadio.PlayPresetRadioStation(7)
    End Sub

    Private Sub miPRS8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPRS8.Click
        oFMRadio.PlayPresetRadioStation(8)
    End Sub

    Private Sub miPRS9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPRS9.Click
        oFMRadio.PlayPresetRadioStation(9)
    End Sub

    Private Sub miPRS10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miPRS10.Click
        oFMRadio.PlayPresetRadioStation(10)
    End Sub

    Private Sub miQSS1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miQSS1.Click
        ' Stores the currently tuned station in slot 1. Example: after tuning a station, miQSS1
        ' saves it and miPRS1 later plays it again.
        oFMRadio.SavePresetRadioStation(1, oFMRadio.CurrentRadioStation)
    End Sub

    Private Sub miQSS2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miQSS2.Click
        oFMRadio.SavePresetRadioStation(2, oFMRadio.CurrentRadioStation)
    End Sub

    Private Sub miQSS3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miQSS3.Click
        oFMRadio.SavePresetRadioStation(3, oFMRadio.CurrentRadioStation)
    End Sub

    Private Sub miQSS4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miQSS4.Click
        oFMRadio.SavePresetRadioStation(4, oFMRadio.CurrentRadioStation)
    End Sub

    Private Sub miQSS5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miQSS5.Click
        oFMRadio.SavePresetRadioStation(5, oFMRadio.CurrentRadioStation)
    End Sub

    Private Sub miQSS6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miQSS6.Click
        oFMRadio.SavePresetRadioStation(6, oFMRadio.CurrentRadioStation)
    End Sub

    Private Sub miQSS7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miQSS7.Click
        oFMRadio.SavePresetRadioStation(7, oFMRadio.CurrentRadioStation)
    End Sub

    Private Sub miQSS8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miQSS8.Click
        oFMRadio.SavePresetRadioStation(8, oFMRadio.CurrentRadioStation)
    End Sub

    Private Sub miQSS9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miQSS9.Click
        oFMRadio.SavePresetRadioStation(9, oFMRadio.CurrentRadioStation)
    End Sub

    Private Sub miQSS10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles miQSS10.Click
        ' Last of the ten save slots, matching miPRS10.
        oFMRadio.SavePresetRadioStation(10, oFMRadio.CurrentRadioStation)
    End Sub

End Class
