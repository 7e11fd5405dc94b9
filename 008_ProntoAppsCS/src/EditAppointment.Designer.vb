<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EditAppointment
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents L_Subject As System.Windows.Forms.Label
    Friend WithEvents TB_Subject As Pronto.Controls.TextBox
    Friend WithEvents L_StartDate As System.Windows.Forms.Label
    Friend WithEvents TB_StartDate As Pronto.Controls.TextBox
    Friend WithEvents L_StartTime As System.Windows.Forms.Label
    Friend WithEvents TB_StartTime As Pronto.Controls.TextBox
    Friend WithEvents CB_Reminder As System.Windows.Forms.CheckBox
    Friend WithEvents L_ReminderTime As System.Windows.Forms.Label
    Friend WithEvents TB_ReminderTime As Pronto.Controls.TextBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents L_Location As System.Windows.Forms.Label
    Friend WithEvents TB_Location As Pronto.Controls.TextBox
    Friend WithEvents TB_Body As Pronto.Controls.TextBox
    Friend WithEvents L_Body As System.Windows.Forms.Label
    Friend WithEvents TB_EndTime As Pronto.Controls.TextBox
    Friend WithEvents L_EndTime As System.Windows.Forms.Label
    Friend WithEvents TB_EndDate As Pronto.Controls.TextBox
    Friend WithEvents L_EndDate As System.Windows.Forms.Label
    Friend WithEvents CB_AllDay As System.Windows.Forms.CheckBox
    Friend WithEvents L_Recurring As System.Windows.Forms.Label
    Friend WithEvents TB_Recurring As Pronto.Controls.TextBox
    Friend WithEvents BT_SetRecurrence As System.Windows.Forms.Button
    Friend WithEvents L_Categories As System.Windows.Forms.Label
    Friend WithEvents TB_Categories As Pronto.Controls.TextBox
    Friend WithEvents CB_Private As System.Windows.Forms.CheckBox
    Friend WithEvents BT_SelectCategories As System.Windows.Forms.Button
    Friend WithEvents L_BusyStatus As System.Windows.Forms.Label
    Friend WithEvents LB_BusyStatus As System.Windows.Forms.ListBox
    Friend WithEvents BT_ChangeRecurrence As System.Windows.Forms.Button

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.L_Subject = New System.Windows.Forms.Label()
        Me.TB_Subject = New Pronto.Controls.TextBox()
        Me.L_StartDate = New System.Windows.Forms.Label()
        Me.TB_StartDate = New Pronto.Controls.TextBox()
        Me.L_StartTime = New System.Windows.Forms.Label()
        Me.TB_StartTime = New Pronto.Controls.TextBox()
        Me.CB_Reminder = New System.Windows.Forms.CheckBox()
        Me.L_ReminderTime = New System.Windows.Forms.Label()
        Me.TB_ReminderTime = New Pronto.Controls.TextBox()
        Me.BT_OK = New System.Windows.Forms.Button()
        Me.BT_Cancel = New System.Windows.Forms.Button()
        Me.L_Location = New System.Windows.Forms.Label()
        Me.TB_Location = New Pronto.Controls.TextBox()
        Me.TB_Body = New Pronto.Controls.TextBox()
        Me.L_Body = New System.Windows.Forms.Label()
        Me.TB_EndTime = New Pronto.Controls.TextBox()
        Me.L_EndTime = New System.Windows.Forms.Label()
        Me.TB_EndDate = New Pronto.Controls.TextBox()
        Me.L_EndDate = New System.Windows.Forms.Label()
        Me.CB_AllDay = New System.Windows.Forms.CheckBox()
        Me.L_Recurring = New System.Windows.Forms.Label()
        Me.TB_Recurring = New Pronto.Controls.TextBox()
        Me.BT_SetRecurrence = New System.Windows.Forms.Button()
        Me.BT_ChangeRecurrence = New System.Windows.Forms.Button()
        Me.L_Categories = New System.Windows.Forms.Label()
        Me.TB_Categories = New Pronto.Controls.TextBox()
        Me.CB_Private = New System.Windows.Forms.CheckBox()
        Me.BT_SelectCategories = New System.Windows.Forms.Button()
        Me.L_BusyStatus = New System.Windows.Forms.Label()
        Me.LB_BusyStatus = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'L_Subject
        '
        Me.L_Subject.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_Subject.Location = New System.Drawing.Point(0, 0)
        Me.L_Subject.Name = "L_Subject"
        Me.L_Subject.Size = New System.Drawing.Size(50, 14)
        Me.L_Subject.Text = "subject:"
        '
        'TB_Subject
        '
        Me.TB_Subject.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_Subject.Location = New System.Drawing.Point(50, 0)
        Me.TB_Subject.Name = "TB_Subject"
        Me.TB_Subject.Size = New System.Drawing.Size(250, 18)
        Me.TB_Subject.TabIndex = 22
        '
        'L_StartDate
        '
        Me.L_StartDate.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_StartDate.Location = New System.Drawing.Point(0, 32)
        Me.L_StartDate.Name = "L_StartDate"
        Me.L_StartDate.Size = New System.Drawing.Size(50, 14)
        Me.L_StartDate.Text = "startdate:"
        '
        'TB_StartDate
        '
        Me.TB_StartDate.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_StartDate.Location = New System.Drawing.Point(50, 32)
        Me.TB_StartDate.Name = "TB_StartDate"
        Me.TB_StartDate.Size = New System.Drawing.Size(100, 18)
        Me.TB_StartDate.TabIndex = 20
        '
        'L_StartTime
        '
        Me.L_StartTime.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_StartTime.Location = New System.Drawing.Point(150, 32)
        Me.L_StartTime.Name = "L_StartTime"
        Me.L_StartTime.Size = New System.Drawing.Size(50, 14)
        Me.L_StartTime.Text = "starttime:"
        '
        'TB_StartTime
        '
        Me.TB_StartTime.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_StartTime.Location = New System.Drawing.Point(200, 32)
        Me.TB_StartTime.Name = "TB_StartTime"
        Me.TB_StartTime.Size = New System.Drawing.Size(100, 18)
        Me.TB_StartTime.TabIndex = 18
        '
        'CB_Reminder
        '
        Me.CB_Reminder.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_Reminder.Location = New System.Drawing.Point(75, 65)
        Me.CB_Reminder.Name = "CB_Reminder"
        Me.CB_Reminder.Size = New System.Drawing.Size(75, 14)
        Me.CB_Reminder.TabIndex = 17
        Me.CB_Reminder.Text = "reminder"
        '
        'L_ReminderTime
        '
        Me.L_ReminderTime.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_ReminderTime.Location = New System.Drawing.Point(150, 65)
        Me.L_ReminderTime.Name = "L_ReminderTime"
        Me.L_ReminderTime.Size = New System.Drawing.Size(50, 14)
        Me.L_ReminderTime.Text = "min. before rem.:"
        '
        'TB_ReminderTime
        '
        Me.TB_ReminderTime.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_ReminderTime.Location = New System.Drawing.Point(200, 65)
        Me.TB_ReminderTime.Name = "TB_ReminderTime"
        Me.TB_ReminderTime.Size = New System.Drawing.Size(100, 18)
        Me.TB_ReminderTime.TabIndex = 15
        '
        'BT_OK
        '
        Me.BT_OK.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.BT_OK.Location = New System.Drawing.Point(160, 162)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(70, 16)
        Me.BT_OK.TabIndex = 14
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.BT_Cancel.Location = New System.Drawing.Point(230, 162)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(70, 16)
        Me.BT_Cancel.TabIndex = 13
        Me.BT_Cancel.Text = "cancel"
        '
        'L_Location
        '
        Me.L_Location.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_Location.Location = New System.Drawing.Point(0, 16)
        Me.L_Location.Name = "L_Location"
        Me.L_Location.Size = New System.Drawing.Size(50, 14)
        Me.L_Location.Text = "location:"
        '
        'TB_Location
        '
        Me.TB_Location.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_Location.Location = New System.Drawing.Point(50, 16)
        Me.TB_Location.Name = "TB_Location"
        Me.TB_Location.Size = New System.Drawing.Size(250, 18)
        Me.TB_Location.TabIndex = 11
        '
        'TB_Body
        '
        Me.TB_Body.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_Body.Location = New System.Drawing.Point(132, 136)
        Me.TB_Body.Name = "TB_Body"
        Me.TB_Body.Size = New System.Drawing.Size(168, 18)
        Me.TB_Body.TabIndex = 10
        '
        'L_Body
        '
        Me.L_Body.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_Body.Location = New System.Drawing.Point(86, 136)
        Me.L_Body.Name = "L_Body"
        Me.L_Body.Size = New System.Drawing.Size(40, 18)
        Me.L_Body.Text = "body:"
        '
        'TB_EndTime
        '
        Me.TB_EndTime.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_EndTime.Location = New System.Drawing.Point(200, 48)
        Me.TB_EndTime.Name = "TB_EndTime"
        Me.TB_EndTime.Size = New System.Drawing.Size(100, 18)
        Me.TB_EndTime.TabIndex = 5
        '
        'L_EndTime
        '
        Me.L_EndTime.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_EndTime.Location = New System.Drawing.Point(150, 48)
        Me.L_EndTime.Name = "L_EndTime"
        Me.L_EndTime.Size = New System.Drawing.Size(50, 14)
        Me.L_EndTime.Text = "endtime:"
        '
        'TB_EndDate
        '
        Me.TB_EndDate.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_EndDate.Location = New System.Drawing.Point(50, 48)
        Me.TB_EndDate.Name = "TB_EndDate"
        Me.TB_EndDate.Size = New System.Drawing.Size(100, 18)
        Me.TB_EndDate.TabIndex = 7
        '
        'L_EndDate
        '
        Me.L_EndDate.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_EndDate.Location = New System.Drawing.Point(0, 48)
        Me.L_EndDate.Name = "L_EndDate"
        Me.L_EndDate.Size = New System.Drawing.Size(50, 14)
        Me.L_EndDate.Text = "enddate:"
        '
        'CB_AllDay
        '
        Me.CB_AllDay.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_AllDay.Location = New System.Drawing.Point(0, 65)
        Me.CB_AllDay.Name = "CB_AllDay"
        Me.CB_AllDay.Size = New System.Drawing.Size(75, 14)
        Me.CB_AllDay.TabIndex = 4
        Me.CB_AllDay.Text = "allday"
        '
        'L_Recurring
        '
        Me.L_Recurring.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_Recurring.Location = New System.Drawing.Point(0, 83)
        Me.L_Recurring.Name = "L_Recurring"
        Me.L_Recurring.Size = New System.Drawing.Size(46, 14)
        Me.L_Recurring.Text = "recurring:"
        '
        'TB_Recurring
        '
        Me.TB_Recurring.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_Recurring.Location = New System.Drawing.Point(50, 83)
        Me.TB_Recurring.Name = "TB_Recurring"
        Me.TB_Recurring.ReadOnly = True
        Me.TB_Recurring.Size = New System.Drawing.Size(150, 18)
        Me.TB_Recurring.TabIndex = 3
        '
        'BT_SetRecurrence
        '
        Me.BT_SetRecurrence.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.BT_SetRecurrence.Location = New System.Drawing.Point(200, 83)
        Me.BT_SetRecurrence.Name = "BT_SetRecurrence"
        Me.BT_SetRecurrence.Size = New System.Drawing.Size(50, 18)
        Me.BT_SetRecurrence.TabIndex = 1
        Me.BT_SetRecurrence.Text = "set recurrence"
        '
        'BT_ChangeRecurrence
        '
        Me.BT_ChangeRecurrence.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.BT_ChangeRecurrence.Location = New System.Drawing.Point(250, 83)
        Me.BT_ChangeRecurrence.Name = "BT_ChangeRecurrence"
        Me.BT_ChangeRecurrence.Size = New System.Drawing.Size(50, 18)
        Me.BT_ChangeRecurrence.TabIndex = 0
        Me.BT_ChangeRecurrence.Text = "change recurrence"
        '
        'L_Categories
        '
        Me.L_Categories.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_Categories.Location = New System.Drawing.Point(0, 117)
        Me.L_Categories.Name = "L_Categories"
        Me.L_Categories.Size = New System.Drawing.Size(50, 14)
        Me.L_Categories.Text = "categories:"
        '
        'TB_Categories
        '
        Me.TB_Categories.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_Categories.Location = New System.Drawing.Point(50, 117)
        Me.TB_Categories.Name = "TB_Categories"
        Me.TB_Categories.Size = New System.Drawing.Size(150, 18)
        Me.TB_Categories.TabIndex = 25
        '
        'CB_Private
        '
        Me.CB_Private.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_Private.Location = New System.Drawing.Point(0, 136)
        Me.CB_Private.Name = "CB_Private"
        Me.CB_Private.Size = New System.Drawing.Size(80, 14)
        Me.CB_Private.TabIndex = 27
        Me.CB_Private.Text = "private"
        '
        'BT_SelectCategories
        '
        Me.BT_SelectCategories.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.BT_SelectCategories.Location = New System.Drawing.Point(200, 117)
        Me.BT_SelectCategories.Name = "BT_SelectCategories"
        Me.BT_SelectCategories.Size = New System.Drawing.Size(100, 18)
        Me.BT_SelectCategories.TabIndex = 38
        Me.BT_SelectCategories.Text = "select categories"
        '
        'L_BusyStatus
        '
        Me.L_BusyStatus.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_BusyStatus.Location = New System.Drawing.Point(0, 100)
        Me.L_BusyStatus.Name = "L_BusyStatus"
        Me.L_BusyStatus.Size = New System.Drawing.Size(50, 14)
        Me.L_BusyStatus.Text = "busy"
        '
        'LB_BusyStatus
        '
        Me.LB_BusyStatus.Items.Add("free")
        Me.LB_BusyStatus.Items.Add("tentative")
        Me.LB_BusyStatus.Items.Add("busy")
        Me.LB_BusyStatus.Items.Add("out of office")
        Me.LB_BusyStatus.Location = New System.Drawing.Point(50, 100)
        Me.LB_BusyStatus.Name = "LB_BusyStatus"
        Me.LB_BusyStatus.Size = New System.Drawing.Size(150, 18)
        Me.LB_BusyStatus.TabIndex = 41
        '
        'EditAppointment
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(314, 187)
        Me.Controls.Add(Me.LB_BusyStatus)
        Me.Controls.Add(Me.L_BusyStatus)
        Me.Controls.Add(Me.BT_SelectCategories)
        Me.Controls.Add(Me.CB_Private)
        Me.Controls.Add(Me.L_Categories)
        Me.Controls.Add(Me.TB_Categories)
        Me.Controls.Add(Me.BT_ChangeRecurrence)
        Me.Controls.Add(Me.BT_SetRecurrence)
        Me.Controls.Add(Me.L_Recurring)
        Me.Controls.Add(Me.TB_Recurring)
        Me.Controls.Add(Me.CB_AllDay)
        Me.Controls.Add(Me.TB_EndTime)
        Me.Controls.Add(Me.L_EndTime)
        Me.Controls.Add(Me.TB_EndDate)
        Me.Controls.Add(Me.L_EndDate)
        Me.Controls.Add(Me.L_Body)
        Me.Controls.Add(Me.TB_Body)
        Me.Controls.Add(Me.TB_Location)
        Me.Controls.Add(Me.L_Location)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.TB_ReminderTime)
        Me.Controls.Add(Me.L_ReminderTime)
        Me.Controls.Add(Me.CB_Reminder)
        Me.Controls.Add(Me.TB_StartTime)
        Me.Controls.Add(Me.L_StartTime)
        Me.Controls.Add(Me.TB_StartDate)
        Me.Controls.Add(Me.L_StartDate)
        Me.Controls.Add(Me.TB_Subject)
        Me.Controls.Add(Me.L_Subject)
        Me.Name = "EditAppointment"
        Me.Text = "edit appointment"
        Me.ResumeLayout(False)

    End Sub

End Class
