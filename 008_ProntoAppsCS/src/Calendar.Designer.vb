Partial Class Calendar
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich
    'Sie kann mit dem Windows Form-Designer modifiziert werden.
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.L_ShownDate = New System.Windows.Forms.Label
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.Menu1 = New System.Windows.Forms.MenuItem
        Me.MI_File = New System.Windows.Forms.MenuItem
        Me.MI_NewAppointment = New System.Windows.Forms.MenuItem
        Me.MI_OpenAppointment = New System.Windows.Forms.MenuItem
        Me.MI_Edit = New System.Windows.Forms.MenuItem
        Me.MI_DeleteAppointment = New System.Windows.Forms.MenuItem
        Me.MI_Find = New System.Windows.Forms.MenuItem
        Me.MI_FindAgain = New System.Windows.Forms.MenuItem
        Me.MI_Navigate = New System.Windows.Forms.MenuItem
        Me.MI_Today = New System.Windows.Forms.MenuItem
        Me.MI_JumpTo = New System.Windows.Forms.MenuItem
        Me.MI_NavigateAppointment = New System.Windows.Forms.MenuItem
        Me.MI_NavAppFw = New System.Windows.Forms.MenuItem
        Me.MI_NavAppBk = New System.Windows.Forms.MenuItem
        Me.MI_NavAppAct = New System.Windows.Forms.MenuItem
        Me.MI_NavigateDay = New System.Windows.Forms.MenuItem
        Me.MI_NavDayFw = New System.Windows.Forms.MenuItem
        Me.MI_NavDayBk = New System.Windows.Forms.MenuItem
        Me.MI_NavigateWeek = New System.Windows.Forms.MenuItem
        Me.MI_NavWeekFw = New System.Windows.Forms.MenuItem
        Me.MI_NavWeekBk = New System.Windows.Forms.MenuItem
        Me.MI_NavigateMonth = New System.Windows.Forms.MenuItem
        Me.MI_NavMonthFw = New System.Windows.Forms.MenuItem
        Me.MI_NavMonthBk = New System.Windows.Forms.MenuItem
        Me.MI_NavigateHalfyear = New System.Windows.Forms.MenuItem
        Me.MI_NavHY_Fw = New System.Windows.Forms.MenuItem
        Me.MI_NavHY_Bk = New System.Windows.Forms.MenuItem
        Me.MI_NavigateYear = New System.Windows.Forms.MenuItem
        Me.MI_NavYearFw = New System.Windows.Forms.MenuItem
        Me.MI_NavYearBk = New System.Windows.Forms.MenuItem
        Me.MI_View = New System.Windows.Forms.MenuItem
        Me.MI_Filter = New System.Windows.Forms.MenuItem
        Me.MI_ViewAppBrl = New System.Windows.Forms.MenuItem
        Me.MI_ViewAppSpeech = New System.Windows.Forms.MenuItem
        Me.MI_ViewDateBrl = New System.Windows.Forms.MenuItem
        Me.MI_ViewDateSpeech = New System.Windows.Forms.MenuItem
        Me.MI_ViewSetToDefaults = New System.Windows.Forms.MenuItem
        Me.MI_Extras = New System.Windows.Forms.MenuItem
        Me.MI_ReminderSettings = New System.Windows.Forms.MenuItem
        Me.MI_CleanUp = New System.Windows.Forms.MenuItem
        Me.MI_Categories = New System.Windows.Forms.MenuItem
        Me.MI_Export = New System.Windows.Forms.MenuItem
        Me.MI_Import = New System.Windows.Forms.MenuItem
        Me.L_NextAlarm = New System.Windows.Forms.Label
        Me.L_Cnt = New System.Windows.Forms.Label
        Me.MI_Now = New System.Windows.Forms.MenuItem
        Me.TB_NextAlarm = New Pronto.Controls.TextBox
        Me.TB_ShownDate = New Pronto.Controls.TextBox
        Me.TB_AppointmentCount = New Pronto.Controls.TextBox
        Me.TB_Calendar = New Pronto.Controls.TextBox
        Me.SuspendLayout()
        '
        'L_ShownDate
        '
        Me.L_ShownDate.Enabled = False
        Me.L_ShownDate.Location = New System.Drawing.Point(8, 32)
        Me.L_ShownDate.Name = "L_ShownDate"
        Me.L_ShownDate.Size = New System.Drawing.Size(96, 20)
        Me.L_ShownDate.Text = "shown date:"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.Menu1)
        '
        'Menu1
        '
        Me.Menu1.MenuItems.Add(Me.MI_File)
        Me.Menu1.MenuItems.Add(Me.MI_Edit)
        Me.Menu1.MenuItems.Add(Me.MI_Navigate)
        Me.Menu1.MenuItems.Add(Me.MI_View)
        Me.Menu1.MenuItems.Add(Me.MI_Extras)
        Me.Menu1.Text = "Menu"
        '
        'MI_File
        '
        Me.MI_File.MenuItems.Add(Me.MI_NewAppointment)
        Me.MI_File.MenuItems.Add(Me.MI_OpenAppointment)
        Me.MI_File.Text = "&file d+B9B8"
        '
        'MI_NewAppointment
        '
        Me.MI_NewAppointment.Text = "&new appointment... n+B9B8"
        '
        'MI_OpenAppointment
        '
        Me.MI_OpenAppointment.Text = "&open... B9{sc}B9,D6,W5,Q'return'"
        '
        'MI_Edit
        '
        Me.MI_Edit.MenuItems.Add(Me.MI_DeleteAppointment)
        Me.MI_Edit.MenuItems.Add(Me.MI_Find)
        Me.MI_Edit.MenuItems.Add(Me.MI_FindAgain)
        Me.MI_Edit.Text = "&edit e+B9B8"
        '
        'MI_DeleteAppointment
        '
        Me.MI_DeleteAppointment.Text = "&delete B9B7{sc}B97,Q'delete'"
        '
        'MI_Find
        '
        Me.MI_Find.Text = "&find... f+B9B8"
        '
        'MI_FindAgain
        '
        Me.MI_FindAgain.Text = "find &again 3+B9B8"
        '
        'MI_Navigate
        '
        Me.MI_Navigate.MenuItems.Add(Me.MI_Now)
        Me.MI_Navigate.MenuItems.Add(Me.MI_Today)
        Me.MI_Navigate.MenuItems.Add(Me.MI_JumpTo)
        Me.MI_Navigate.MenuItems.Add(Me.MI_NavigateAppointment)
        Me.MI_Navigate.MenuItems.Add(Me.MI_NavigateDay)
        Me.MI_Navigate.MenuItems.Add(Me.MI_NavigateWeek)
        Me.MI_Navigate.MenuItems.Add(Me.MI_NavigateMonth)
        Me.MI_Navigate.MenuItems.Add(Me.MI_NavigateHalfyear)
        Me.MI_Navigate.MenuItems.Add(Me.MI_NavigateYear)
        Me.MI_Navigate.Text = "&navigate i+B9B8"
        '
        'MI_Today
        '
        Me.MI_Today.Text = "&today t+B9B8"
        '
        'MI_JumpTo
        '
        Me.MI_JumpTo.Text = "&jump to... j+B9B8"
        '
        'MI_NavigateAppointment
        '
        Me.MI_NavigateAppointment.MenuItems.Add(Me.MI_NavAppFw)
        Me.MI_NavigateAppointment.MenuItems.Add(Me.MI_NavAppBk)
        Me.MI_NavigateAppointment.MenuItems.Add(Me.MI_NavAppAct)
        Me.MI_NavigateAppointment.Text = "&appointment"
        '
        'MI_NavAppFw
        '
        Me.MI_NavAppFw.Text = "&forward B6{sc}B6,B96,D3,W3,Q'down'"
        '
        'MI_NavAppBk
        '
        Me.MI_NavAppBk.Text = "&back B3{sc}B3,B93,D1,W1,Q'up'"
        '
        'MI_NavAppAct
        '
        Me.MI_NavAppAct.Text = "actual {sc}B36,B936"
        '
        'MI_NavigateDay
        '
        Me.MI_NavigateDay.MenuItems.Add(Me.MI_NavDayFw)
        Me.MI_NavigateDay.MenuItems.Add(Me.MI_NavDayBk)
        Me.MI_NavigateDay.Text = "&day"
        '
        'MI_NavDayFw
        '
        Me.MI_NavDayFw.Text = "&forward B4{sc}B4,B94,W4,Q'right'"
        '
        'MI_NavDayBk
        '
        Me.MI_NavDayBk.Text = "&back B1{sc}B1,B91,W2,Q'left'"
        '
        'MI_NavigateWeek
        '
        Me.MI_NavigateWeek.MenuItems.Add(Me.MI_NavWeekFw)
        Me.MI_NavigateWeek.MenuItems.Add(Me.MI_NavWeekBk)
        Me.MI_NavigateWeek.Text = "&week"
        '
        'MI_NavWeekFw
        '
        Me.MI_NavWeekFw.Text = "&forward B5{sc}B5,B95"
        '
        'MI_NavWeekBk
        '
        Me.MI_NavWeekBk.Text = "&back B2{sc}B2,B92"
        '
        'MI_NavigateMonth
        '
        Me.MI_NavigateMonth.MenuItems.Add(Me.MI_NavMonthFw)
        Me.MI_NavigateMonth.MenuItems.Add(Me.MI_NavMonthBk)
        Me.MI_NavigateMonth.Text = "&month"
        '
        'MI_NavMonthFw
        '
        Me.MI_NavMonthFw.Text = "&forward B4B5{sc}B45,B945"
        '
        'MI_NavMonthBk
        '
        Me.MI_NavMonthBk.Text = "&back B1B2{sc}B12,B912"
        '
        'MI_NavigateHalfyear
        '
        Me.MI_NavigateHalfyear.MenuItems.Add(Me.MI_NavHY_Fw)
        Me.MI_NavigateHalfyear.MenuItems.Add(Me.MI_NavHY_Bk)
        Me.MI_NavigateHalfyear.Text = "&halfyear"
        '
        'MI_NavHY_Fw
        '
        Me.MI_NavHY_Fw.Text = "&forward B4B6{sc}B46,B946"
        '
        'MI_NavHY_Bk
        '
        Me.MI_NavHY_Bk.Text = "&back B1B3{sc}B13,B913"
        '
        'MI_NavigateYear
        '
        Me.MI_NavigateYear.MenuItems.Add(Me.MI_NavYearFw)
        Me.MI_NavigateYear.MenuItems.Add(Me.MI_NavYearBk)
        Me.MI_NavigateYear.Text = "&year"
        '
        'MI_NavYearFw
        '
        Me.MI_NavYearFw.Text = "&forward B5B6{sc}B56,B956"
        '
        'MI_NavYearBk
        '
        Me.MI_NavYearBk.Text = "&back B2B3{sc}B23,B923"
        '
        'MI_View
        '
        Me.MI_View.MenuItems.Add(Me.MI_Filter)
        Me.MI_View.MenuItems.Add(Me.MI_ViewAppBrl)
        Me.MI_View.MenuItems.Add(Me.MI_ViewAppSpeech)
        Me.MI_View.MenuItems.Add(Me.MI_ViewDateBrl)
        Me.MI_View.MenuItems.Add(Me.MI_ViewDateSpeech)
        Me.MI_View.MenuItems.Add(Me.MI_ViewSetToDefaults)
        Me.MI_View.Text = "&view v+B9B8"
        '
        'MI_Filter
        '
        Me.MI_Filter.Text = "filter..."
        '
        'MI_ViewAppBrl
        '
        Me.MI_ViewAppBrl.Text = "appointments in braille..."
        '
        'MI_ViewAppSpeech
        '
        Me.MI_ViewAppSpeech.Text = "appointments in speech..."
        '
        'MI_ViewDateBrl
        '
        Me.MI_ViewDateBrl.Text = "date in braille..."
        '
        'MI_ViewDateSpeech
        '
        Me.MI_ViewDateSpeech.Text = "date in speech..."
        '
        'MI_ViewSetToDefaults
        '
        Me.MI_ViewSetToDefaults.Text = "set to &defaults"
        '
        'MI_Extras
        '
        Me.MI_Extras.MenuItems.Add(Me.MI_ReminderSettings)
        Me.MI_Extras.MenuItems.Add(Me.MI_CleanUp)
        Me.MI_Extras.MenuItems.Add(Me.MI_Categories)
        Me.MI_Extras.MenuItems.Add(Me.MI_Export)
        Me.MI_Extras.MenuItems.Add(Me.MI_Import)
        Me.MI_Extras.Text = "e&xtras r+B9B8"
        '
        'MI_ReminderSettings
        '
        Me.MI_ReminderSettings.Text = "&reminder..."
        '
        'MI_CleanUp
        '
        Me.MI_CleanUp.Text = "&cleanup..."
        '
        'MI_Categories
        '
        Me.MI_Categories.Text = "ca&tegories..."
        '
        'MI_Export
        '
        Me.MI_Export.Text = "&export..."
        '
        'MI_Import
        '
        Me.MI_Import.Text = "&import..."
        '
        'L_NextAlarm
        '
        Me.L_NextAlarm.Enabled = False
        Me.L_NextAlarm.Location = New System.Drawing.Point(4, 61)
        Me.L_NextAlarm.Name = "L_NextAlarm"
        Me.L_NextAlarm.Size = New System.Drawing.Size(78, 20)
        Me.L_NextAlarm.Text = "next alarm:"
        '
        'L_Cnt
        '
        Me.L_Cnt.Enabled = False
        Me.L_Cnt.Location = New System.Drawing.Point(209, 32)
        Me.L_Cnt.Name = "L_Cnt"
        Me.L_Cnt.Size = New System.Drawing.Size(39, 20)
        Me.L_Cnt.Text = "cnt:"
        '
        'MI_Now
        '
        Me.MI_Now.Text = "&forthcoming appointment"
        '
        'TB_NextAlarm
        '
        Me.TB_NextAlarm.Enabled = False
        Me.TB_NextAlarm.Location = New System.Drawing.Point(88, 61)
        Me.TB_NextAlarm.Name = "TB_NextAlarm"
        Me.TB_NextAlarm.Size = New System.Drawing.Size(100, 23)
        Me.TB_NextAlarm.TabIndex = 4
        '
        'TB_ShownDate
        '
        Me.TB_ShownDate.Enabled = False
        Me.TB_ShownDate.Location = New System.Drawing.Point(88, 32)
        Me.TB_ShownDate.Name = "TB_ShownDate"
        Me.TB_ShownDate.Size = New System.Drawing.Size(100, 23)
        Me.TB_ShownDate.TabIndex = 0
        '
        'TB_AppointmentCount
        '
        Me.TB_AppointmentCount.Enabled = False
        Me.TB_AppointmentCount.Location = New System.Drawing.Point(254, 32)
        Me.TB_AppointmentCount.Name = "TB_AppointmentCount"
        Me.TB_AppointmentCount.Size = New System.Drawing.Size(56, 23)
        Me.TB_AppointmentCount.TabIndex = 2
        '
        'TB_Calendar
        '
        Me.TB_Calendar.Location = New System.Drawing.Point(0, 90)
        Me.TB_Calendar.Name = "TB_Calendar"
        Me.TB_Calendar.ReadOnly = True
        Me.TB_Calendar.Size = New System.Drawing.Size(314, 23)
        Me.TB_Calendar.TabIndex = 3
        '
        'Calendar
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(314, 223)
        Me.Controls.Add(Me.L_Cnt)
        Me.Controls.Add(Me.L_NextAlarm)
        Me.Controls.Add(Me.TB_NextAlarm)
        Me.Controls.Add(Me.TB_ShownDate)
        Me.Controls.Add(Me.L_ShownDate)
        Me.Controls.Add(Me.TB_AppointmentCount)
        Me.Controls.Add(Me.TB_Calendar)
        Me.Menu = Me.MainMenu1
        Me.Name = "Calendar"
        Me.Text = "Calendar"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents Menu1 As System.Windows.Forms.MenuItem
    Friend WithEvents TB_Calendar As Pronto.Controls.TextBox
    Friend WithEvents TB_AppointmentCount As Pronto.Controls.TextBox
    Friend WithEvents L_ShownDate As System.Windows.Forms.Label
    Friend WithEvents TB_ShownDate As Pronto.Controls.TextBox
    Friend WithEvents MI_File As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NewAppointment As System.Windows.Forms.MenuItem
    Friend WithEvents MI_OpenAppointment As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Edit As System.Windows.Forms.MenuItem
    Friend WithEvents MI_DeleteAppointment As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Find As System.Windows.Forms.MenuItem
    Friend WithEvents MI_FindAgain As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Navigate As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Today As System.Windows.Forms.MenuItem
    Friend WithEvents MI_JumpTo As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavigateAppointment As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavigateDay As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavigateWeek As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavigateMonth As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavigateHalfyear As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavigateYear As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavAppFw As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavAppBk As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavDayFw As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavWeekFw As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavDayBk As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavWeekBk As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavMonthFw As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavMonthBk As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavHY_Fw As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavHY_Bk As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavYearFw As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavYearBk As System.Windows.Forms.MenuItem
    Friend WithEvents MI_View As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ViewAppBrl As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ViewAppSpeech As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ViewDateBrl As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ViewDateSpeech As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ViewSetToDefaults As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Extras As System.Windows.Forms.MenuItem
    Friend WithEvents TB_NextAlarm As Pronto.Controls.TextBox
    Friend WithEvents L_NextAlarm As System.Windows.Forms.Label
    Friend WithEvents L_Cnt As System.Windows.Forms.Label
    Friend WithEvents MI_Filter As System.Windows.Forms.MenuItem
    Friend WithEvents MI_CleanUp As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NavAppAct As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Export As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Import As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Categories As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Now As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ReminderSettings As System.Windows.Forms.MenuItem

End Class
