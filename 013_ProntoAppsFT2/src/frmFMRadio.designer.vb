Imports DirectMailClient
Partial Class frmFMRadio
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents miMenu As System.Windows.Forms.MenuItem
    Friend WithEvents miPresetRS As System.Windows.Forms.MenuItem
    Friend WithEvents miPRS1 As System.Windows.Forms.MenuItem
    Friend WithEvents miPRS2 As System.Windows.Forms.MenuItem
    Friend WithEvents miPRS3 As System.Windows.Forms.MenuItem
    Friend WithEvents miPRS4 As System.Windows.Forms.MenuItem
    Friend WithEvents miPRS5 As System.Windows.Forms.MenuItem
    Friend WithEvents miPRS6 As System.Windows.Forms.MenuItem
    Friend WithEvents miPRS7 As System.Windows.Forms.MenuItem
    Friend WithEvents miPRS8 As System.Windows.Forms.MenuItem
    Friend WithEvents miAutomaticPreset As System.Windows.Forms.MenuItem
    Friend WithEvents miNav As System.Windows.Forms.MenuItem
    Friend WithEvents miSeekUP As System.Windows.Forms.MenuItem
    Friend WithEvents miSeekDN As System.Windows.Forms.MenuItem
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents miStart As System.Windows.Forms.MenuItem
    Friend WithEvents miStop As System.Windows.Forms.MenuItem
    Friend WithEvents miQuickStore As System.Windows.Forms.MenuItem
    Friend WithEvents miQSS1 As System.Windows.Forms.MenuItem
    Friend WithEvents miQSS2 As System.Windows.Forms.MenuItem
    Friend WithEvents miQSS3 As System.Windows.Forms.MenuItem
    Friend WithEvents miQSS4 As System.Windows.Forms.MenuItem
    Friend WithEvents miQSS5 As System.Windows.Forms.MenuItem
    Friend WithEvents miQSS6 As System.Windows.Forms.MenuItem
    Friend WithEvents miQSS7 As System.Windows.Forms.MenuItem
    Friend WithEvents miQSS8 As System.Windows.Forms.MenuItem
    Friend WithEvents txtInfo As Pronto.Controls.TextBox
    Friend WithEvents MenuItem2 As System.Windows.Forms.MenuItem
    Friend WithEvents miNextStoredRadioStation As System.Windows.Forms.MenuItem
    Friend WithEvents miPreviousStoredRadioStation As System.Windows.Forms.MenuItem
    Friend WithEvents miInfo As System.Windows.Forms.MenuItem
    Friend WithEvents miRadioStationInfo As System.Windows.Forms.MenuItem
    Friend WithEvents miPRS9 As System.Windows.Forms.MenuItem
    Friend WithEvents miPRS10 As System.Windows.Forms.MenuItem
    Friend WithEvents miQSS9 As System.Windows.Forms.MenuItem
    Friend WithEvents miQSS10 As System.Windows.Forms.MenuItem
    Friend WithEvents miMute As System.Windows.Forms.MenuItem
    Friend WithEvents miManualTuneIn As System.Windows.Forms.MenuItem
    Friend WithEvents timer_AutoSuspend As System.Windows.Forms.Timer
#End Region

    'TIP: Form Designer code must be located in this Partial Class file in order to have full IDE support.




    Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.miMenu = New System.Windows.Forms.MenuItem
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.miStart = New System.Windows.Forms.MenuItem
        Me.miStop = New System.Windows.Forms.MenuItem
        Me.miMute = New System.Windows.Forms.MenuItem
        Me.miManualTuneIn = New System.Windows.Forms.MenuItem
        Me.miPresetRS = New System.Windows.Forms.MenuItem
        Me.miAutomaticPreset = New System.Windows.Forms.MenuItem
        Me.miNav = New System.Windows.Forms.MenuItem
        Me.miSeekUP = New System.Windows.Forms.MenuItem
        Me.miSeekDN = New System.Windows.Forms.MenuItem
        Me.miNextStoredRadioStation = New System.Windows.Forms.MenuItem
        Me.miPreviousStoredRadioStation = New System.Windows.Forms.MenuItem
        Me.miQuickStore = New System.Windows.Forms.MenuItem
        Me.miQSS1 = New System.Windows.Forms.MenuItem
        Me.miQSS2 = New System.Windows.Forms.MenuItem
        Me.miQSS3 = New System.Windows.Forms.MenuItem
        Me.miQSS4 = New System.Windows.Forms.MenuItem
        Me.miQSS5 = New System.Windows.Forms.MenuItem
        Me.miQSS6 = New System.Windows.Forms.MenuItem
        Me.miQSS7 = New System.Windows.Forms.MenuItem
        Me.miQSS8 = New System.Windows.Forms.MenuItem
        Me.miQSS9 = New System.Windows.Forms.MenuItem
        Me.miQSS10 = New System.Windows.Forms.MenuItem
        Me.MenuItem2 = New System.Windows.Forms.MenuItem
        Me.miPRS1 = New System.Windows.Forms.MenuItem
        Me.miPRS2 = New System.Windows.Forms.MenuItem
        Me.miPRS3 = New System.Windows.Forms.MenuItem
        Me.miPRS4 = New System.Windows.Forms.MenuItem
        Me.miPRS5 = New System.Windows.Forms.MenuItem
        Me.miPRS6 = New System.Windows.Forms.MenuItem
        Me.miPRS7 = New System.Windows.Forms.MenuItem
        Me.miPRS8 = New System.Windows.Forms.MenuItem
        Me.miPRS9 = New System.Windows.Forms.MenuItem
        Me.miPRS10 = New System.Windows.Forms.MenuItem
        Me.miInfo = New System.Windows.Forms.MenuItem
        Me.miRadioStationInfo = New System.Windows.Forms.MenuItem
        Me.txtInfo = New Pronto.Controls.TextBox
        Me.timer_AutoSuspend = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.miMenu)
        '
        'miMenu
        '
        Me.miMenu.MenuItems.Add(Me.MenuItem1)
        Me.miMenu.MenuItems.Add(Me.miPresetRS)
        Me.miMenu.MenuItems.Add(Me.miNav)
        Me.miMenu.MenuItems.Add(Me.miQuickStore)
        Me.miMenu.MenuItems.Add(Me.MenuItem2)
        Me.miMenu.MenuItems.Add(Me.miInfo)
        Me.miMenu.Text = "Menu"
        '
        'MenuItem1
        '
        Me.MenuItem1.MenuItems.Add(Me.miStart)
        Me.MenuItem1.MenuItems.Add(Me.miStop)
        Me.MenuItem1.MenuItems.Add(Me.miMute)
        Me.MenuItem1.MenuItems.Add(Me.miManualTuneIn)
        Me.MenuItem1.Text = sAppName
        '
        'miStart
        '
        Me.miStart.Text = "Start"
        '
        'miStop
        '
        Me.miStop.Text = "Stop"
        '
        'miMute
        '
        Me.miMute.Text = "Mute"
        '
        'miManualTuneIn
        '
        Me.miManualTuneIn.Text = "Manual tunein"
        '
        'miPresetRS
        '
        Me.miPresetRS.MenuItems.Add(Me.miAutomaticPreset)
        Me.miPresetRS.Text = "Preset radio stations options"
        '
        'miAutomaticPreset
        '
        Me.miAutomaticPreset.Text = "Automatic preset"
        '
        'miNav
        '
        Me.miNav.MenuItems.Add(Me.miSeekUP)
        Me.miNav.MenuItems.Add(Me.miSeekDN)
        Me.miNav.MenuItems.Add(Me.miNextStoredRadioStation)
        Me.miNav.MenuItems.Add(Me.miPreviousStoredRadioStation)
        Me.miNav.Text = "Navigation"
        '
        'miSeekUP
        '
        Me.miSeekUP.Text = "Seek UP"
        '
        'miSeekDN
        '
        Me.miSeekDN.Text = "Seek DOWN"
        '
        'miNextStoredRadioStation
        '
        Me.miNextStoredRadioStation.Text = "Next stored radio station"
        '
        'miPreviousStoredRadioStation
        '
        Me.miPreviousStoredRadioStation.Text = "Previous stored radio station"
        '
        'miQuickStore
        '
        Me.miQuickStore.Enabled = False
        Me.miQuickStore.MenuItems.Add(Me.miQSS1)
        Me.miQuickStore.MenuItems.Add(Me.miQSS2)
        Me.miQuickStore.MenuItems.Add(Me.miQSS3)
        Me.miQuickStore.MenuItems.Add(Me.miQSS4)
        Me.miQuickStore.MenuItems.Add(Me.miQSS5)
        Me.miQuickStore.MenuItems.Add(Me.miQSS6)
        Me.miQuickStore.MenuItems.Add(Me.miQSS7)
        Me.miQuickStore.MenuItems.Add(Me.miQSS8)
        Me.miQuickStore.MenuItems.Add(Me.miQSS9)
        Me.miQuickStore.MenuItems.Add(Me.miQSS10)
        Me.miQuickStore.Text = "Quick Store"
        '
        'miQSS1
        '
        Me.miQSS1.Text = "Quick Store Station1"
        '
        'miQSS2
        '
        Me.miQSS2.Text = "Quick Store Station2"
        '
        'miQSS3
        '
        Me.miQSS3.Text = "Quick Store Station3"
        '
        'miQSS4
        '
        Me.miQSS4.Text = "Quick Store Station4"
        '
        'miQSS5
        '
        Me.miQSS5.Text = "Quick Store Station5"
        '
        'miQSS6
        '
        Me.miQSS6.Text = "Quick Store Station6"
        '
        'miQSS7
        '
        Me.miQSS7.Text = "Quick Store Station7"
        '
        'miQSS8
        '
        Me.miQSS8.Text = "Quick Store Station8"
        '
        'miQSS9
        '
        Me.miQSS9.Text = "Quick Store Station9"
        '
        'miQSS10
        '
        Me.miQSS10.Text = "Quick Store Station10"
        '
        'MenuItem2
        '
        Me.MenuItem2.Enabled = False
        Me.MenuItem2.MenuItems.Add(Me.miPRS1)
        Me.MenuItem2.MenuItems.Add(Me.miPRS2)
        Me.MenuItem2.MenuItems.Add(Me.miPRS3)
        Me.MenuItem2.MenuItems.Add(Me.miPRS4)
        Me.MenuItem2.MenuItems.Add(Me.miPRS5)
        Me.MenuItem2.MenuItems.Add(Me.miPRS6)
        Me.MenuItem2.MenuItems.Add(Me.miPRS7)
        Me.MenuItem2.MenuItems.Add(Me.miPRS8)
        Me.MenuItem2.MenuItems.Add(Me.miPRS9)
        Me.MenuItem2.MenuItems.Add(Me.miPRS10)
        Me.MenuItem2.Text = "Preset Stations"
        '
        'miPRS1
        '
        Me.miPRS1.Text = "Station 1"
        '
        'miPRS2
        '
        Me.miPRS2.Text = "Station 2"
        '
        'miPRS3
        '
        Me.miPRS3.Text = "Station 3"
        '
        'miPRS4
        '
        Me.miPRS4.Text = "Station 4"
        '
        'miPRS5
        '
        Me.miPRS5.Text = "Station 5"
        '
        'miPRS6
        '
        Me.miPRS6.Text = "Station 6"
        '
        'miPRS7
        '
        Me.miPRS7.Text = "Station 7"
        '
        'miPRS8
        '
        Me.miPRS8.Text = "Station 8"
        '
        'miPRS9
        '
        Me.miPRS9.Text = "Station 9"
        '
        'miPRS10
        '
        Me.miPRS10.Text = "Station 10"
        '
        'miInfo
        '
        Me.miInfo.MenuItems.Add(Me.miRadioStationInfo)
        Me.miInfo.Text = "Info"
        '
        'miRadioStationInfo
        '
        Me.miRadioStationInfo.Text = "Radio station..."
        '
        'txtInfo
        '
        Me.txtInfo.Location = New System.Drawing.Point(8, 48)
        Me.txtInfo.Name = "txtInfo"
        Me.txtInfo.ReadOnly = True
        Me.txtInfo.Size = New System.Drawing.Size(208, 23)
        Me.txtInfo.TabIndex = 0
        '
        'timer_AutoSuspend
        '
        Me.timer_AutoSuspend.Enabled = True
        Me.timer_AutoSuspend.Interval = 5000
        '
        'frmFMRadio
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(231, 117)
        Me.Controls.Add(Me.txtInfo)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Name = "frmFMRadio"
        Me.Text = "FM radio"
        Me.ResumeLayout(False)

    End Sub

End Class
