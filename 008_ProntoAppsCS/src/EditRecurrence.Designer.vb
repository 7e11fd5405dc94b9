Partial Class EditRecurrence
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents LB_Type As System.Windows.Forms.ListBox
    Friend WithEvents L_Type As System.Windows.Forms.Label
    Friend WithEvents CB_NoEndDate As System.Windows.Forms.CheckBox
    Friend WithEvents TB_PatternEnd As Pronto.Controls.TextBox
    Friend WithEvents L_PatternEnd As System.Windows.Forms.Label
    Friend WithEvents TB_Occurrences As Pronto.Controls.TextBox
    Friend WithEvents L_Occurrences As System.Windows.Forms.Label
    Friend WithEvents L_Interval As System.Windows.Forms.Label
    Friend WithEvents TB_Interval As Pronto.Controls.TextBox
    Friend WithEvents L_MonthOfYear As System.Windows.Forms.Label
    Friend WithEvents L_DayOfMonth As System.Windows.Forms.Label
    Friend WithEvents TB_MonthOfYear As Pronto.Controls.TextBox
    Friend WithEvents TB_DayOfMonth As Pronto.Controls.TextBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents LB_Instances As System.Windows.Forms.ListBox
    Friend WithEvents L_Instance As System.Windows.Forms.Label
    Friend WithEvents CB_Sa As System.Windows.Forms.CheckBox
    Friend WithEvents CB_We As System.Windows.Forms.CheckBox
    Friend WithEvents CB_Su As System.Windows.Forms.CheckBox
    Friend WithEvents CB_Fr As System.Windows.Forms.CheckBox
    Friend WithEvents CB_Th As System.Windows.Forms.CheckBox
    Friend WithEvents CB_Tu As System.Windows.Forms.CheckBox
    Friend WithEvents CB_Mo As System.Windows.Forms.CheckBox
    Friend WithEvents BT_DeleteRecurrencePattern As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.LB_Type = New System.Windows.Forms.ListBox
        Me.L_Type = New System.Windows.Forms.Label
        Me.CB_NoEndDate = New System.Windows.Forms.CheckBox
        Me.TB_PatternEnd = New Pronto.Controls.TextBox
        Me.L_PatternEnd = New System.Windows.Forms.Label
        Me.TB_Occurrences = New Pronto.Controls.TextBox
        Me.L_Occurrences = New System.Windows.Forms.Label
        Me.L_Interval = New System.Windows.Forms.Label
        Me.TB_Interval = New Pronto.Controls.TextBox
        Me.L_MonthOfYear = New System.Windows.Forms.Label
        Me.L_DayOfMonth = New System.Windows.Forms.Label
        Me.TB_MonthOfYear = New Pronto.Controls.TextBox
        Me.TB_DayOfMonth = New Pronto.Controls.TextBox
        Me.BT_OK = New System.Windows.Forms.Button
        Me.LB_Instances = New System.Windows.Forms.ListBox
        Me.L_Instance = New System.Windows.Forms.Label
        Me.CB_Sa = New System.Windows.Forms.CheckBox
        Me.CB_We = New System.Windows.Forms.CheckBox
        Me.CB_Su = New System.Windows.Forms.CheckBox
        Me.CB_Fr = New System.Windows.Forms.CheckBox
        Me.CB_Th = New System.Windows.Forms.CheckBox
        Me.CB_Tu = New System.Windows.Forms.CheckBox
        Me.CB_Mo = New System.Windows.Forms.CheckBox
        Me.BT_DeleteRecurrencePattern = New System.Windows.Forms.Button
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.BT_Cancel.Location = New System.Drawing.Point(96, 165)
        Me.BT_Cancel.Size = New System.Drawing.Size(72, 16)
        Me.BT_Cancel.Text = "cancel"
        '
        'LB_Type
        '
        Me.LB_Type.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.LB_Type.Items.Add("daily")
        Me.LB_Type.Items.Add("weekly")
        Me.LB_Type.Items.Add("monthly")
        Me.LB_Type.Items.Add("month-nth")
        Me.LB_Type.Items.Add("yearly")
        Me.LB_Type.Items.Add("year-nth")
        Me.LB_Type.Location = New System.Drawing.Point(0, 12)
        Me.LB_Type.Size = New System.Drawing.Size(104, 79)
        '
        'L_Type
        '
        Me.L_Type.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_Type.Size = New System.Drawing.Size(100, 12)
        Me.L_Type.Text = "recurrence-type"
        '
        'CB_NoEndDate
        '
        Me.CB_NoEndDate.Checked = True
        Me.CB_NoEndDate.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CB_NoEndDate.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_NoEndDate.Location = New System.Drawing.Point(0, 110)
        Me.CB_NoEndDate.Text = "no end-date"
        '
        'TB_PatternEnd
        '
        Me.TB_PatternEnd.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_PatternEnd.Location = New System.Drawing.Point(80, 128)
        Me.TB_PatternEnd.Text = ""
        '
        'L_PatternEnd
        '
        Me.L_PatternEnd.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_PatternEnd.Location = New System.Drawing.Point(0, 128)
        Me.L_PatternEnd.Size = New System.Drawing.Size(80, 16)
        Me.L_PatternEnd.Text = "end date:"
        '
        'TB_Occurrences
        '
        Me.TB_Occurrences.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_Occurrences.Location = New System.Drawing.Point(80, 144)
        Me.TB_Occurrences.Text = ""
        '
        'L_Occurrences
        '
        Me.L_Occurrences.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_Occurrences.Location = New System.Drawing.Point(0, 144)
        Me.L_Occurrences.Size = New System.Drawing.Size(72, 20)
        Me.L_Occurrences.Text = "occurrences:"
        '
        'L_Interval
        '
        Me.L_Interval.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_Interval.Location = New System.Drawing.Point(110, 12)
        Me.L_Interval.Size = New System.Drawing.Size(50, 19)
        Me.L_Interval.Text = "Interval:"
        '
        'TB_Interval
        '
        Me.TB_Interval.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_Interval.Location = New System.Drawing.Point(205, 12)
        Me.TB_Interval.Text = ""
        '
        'L_MonthOfYear
        '
        Me.L_MonthOfYear.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_MonthOfYear.Location = New System.Drawing.Point(110, 32)
        Me.L_MonthOfYear.Size = New System.Drawing.Size(80, 20)
        Me.L_MonthOfYear.Text = "month(x):"
        '
        'L_DayOfMonth
        '
        Me.L_DayOfMonth.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_DayOfMonth.Location = New System.Drawing.Point(110, 52)
        Me.L_DayOfMonth.Text = "day(y):"
        '
        'TB_MonthOfYear
        '
        Me.TB_MonthOfYear.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_MonthOfYear.Location = New System.Drawing.Point(205, 32)
        Me.TB_MonthOfYear.Text = ""
        '
        'TB_DayOfMonth
        '
        Me.TB_DayOfMonth.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.TB_DayOfMonth.Location = New System.Drawing.Point(205, 52)
        Me.TB_DayOfMonth.Text = ""
        '
        'BT_OK
        '
        Me.BT_OK.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.BT_OK.Location = New System.Drawing.Point(16, 165)
        Me.BT_OK.Size = New System.Drawing.Size(72, 16)
        Me.BT_OK.Text = "OK"
        '
        'LB_Instances
        '
        Me.LB_Instances.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.LB_Instances.Items.Add("1")
        Me.LB_Instances.Items.Add("2")
        Me.LB_Instances.Items.Add("3")
        Me.LB_Instances.Items.Add("4")
        Me.LB_Instances.Items.Add("last")
        Me.LB_Instances.Location = New System.Drawing.Point(224, 72)
        Me.LB_Instances.Size = New System.Drawing.Size(80, 24)
        '
        'L_Instance
        '
        Me.L_Instance.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.L_Instance.Location = New System.Drawing.Point(112, 72)
        Me.L_Instance.Size = New System.Drawing.Size(80, 16)
        Me.L_Instance.Text = "instance(z):"
        '
        'CB_Sa
        '
        Me.CB_Sa.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_Sa.Location = New System.Drawing.Point(184, 105)
        Me.CB_Sa.Size = New System.Drawing.Size(35, 20)
        Me.CB_Sa.Text = "Sa"
        '
        'CB_We
        '
        Me.CB_We.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_We.Location = New System.Drawing.Point(184, 90)
        Me.CB_We.Size = New System.Drawing.Size(40, 20)
        Me.CB_We.Text = "We"
        '
        'CB_Su
        '
        Me.CB_Su.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_Su.Location = New System.Drawing.Point(216, 105)
        Me.CB_Su.Size = New System.Drawing.Size(35, 20)
        Me.CB_Su.Text = "Su"
        '
        'CB_Fr
        '
        Me.CB_Fr.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_Fr.Location = New System.Drawing.Point(144, 105)
        Me.CB_Fr.Size = New System.Drawing.Size(35, 20)
        Me.CB_Fr.Text = "Fr"
        '
        'CB_Th
        '
        Me.CB_Th.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_Th.Location = New System.Drawing.Point(112, 105)
        Me.CB_Th.Size = New System.Drawing.Size(35, 20)
        Me.CB_Th.Text = "Th"
        '
        'CB_Tu
        '
        Me.CB_Tu.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_Tu.Location = New System.Drawing.Point(144, 90)
        Me.CB_Tu.Size = New System.Drawing.Size(40, 20)
        Me.CB_Tu.Text = "Tu"
        '
        'CB_Mo
        '
        Me.CB_Mo.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.CB_Mo.Location = New System.Drawing.Point(112, 90)
        Me.CB_Mo.Size = New System.Drawing.Size(35, 20)
        Me.CB_Mo.Text = "Mo"
        '
        'BT_DeleteRecurrencePattern
        '
        Me.BT_DeleteRecurrencePattern.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.BT_DeleteRecurrencePattern.Location = New System.Drawing.Point(184, 165)
        Me.BT_DeleteRecurrencePattern.Size = New System.Drawing.Size(120, 16)
        Me.BT_DeleteRecurrencePattern.Text = "delete recurrence pattern"
        '
        'EditRecurrence
        '
        Me.ClientSize = New System.Drawing.Size(314, 183)
        Me.Controls.Add(Me.BT_DeleteRecurrencePattern)
        Me.Controls.Add(Me.LB_Instances)
        Me.Controls.Add(Me.L_Instance)
        Me.Controls.Add(Me.CB_Sa)
        Me.Controls.Add(Me.CB_We)
        Me.Controls.Add(Me.CB_Su)
        Me.Controls.Add(Me.CB_Fr)
        Me.Controls.Add(Me.CB_Th)
        Me.Controls.Add(Me.CB_Tu)
        Me.Controls.Add(Me.CB_Mo)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.TB_DayOfMonth)
        Me.Controls.Add(Me.TB_MonthOfYear)
        Me.Controls.Add(Me.L_DayOfMonth)
        Me.Controls.Add(Me.L_MonthOfYear)
        Me.Controls.Add(Me.TB_Interval)
        Me.Controls.Add(Me.L_Interval)
        Me.Controls.Add(Me.L_Occurrences)
        Me.Controls.Add(Me.TB_Occurrences)
        Me.Controls.Add(Me.L_PatternEnd)
        Me.Controls.Add(Me.TB_PatternEnd)
        Me.Controls.Add(Me.CB_NoEndDate)
        Me.Controls.Add(Me.L_Type)
        Me.Controls.Add(Me.LB_Type)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Text = "recurrence pattern"
    End Sub
End Class
