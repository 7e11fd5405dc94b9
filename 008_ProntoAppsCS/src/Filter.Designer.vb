Partial Public Class Filter
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents CB_ShowAll As System.Windows.Forms.CheckBox
    Friend WithEvents L_Recurrence As System.Windows.Forms.Label
    Friend WithEvents LB_Recurrence As System.Windows.Forms.ListBox
    Friend WithEvents L_Sensitivity As System.Windows.Forms.Label
    Friend WithEvents LB_Sensitivity As System.Windows.Forms.ListBox
    Friend WithEvents CB_ShowContinuations As System.Windows.Forms.CheckBox
    Friend WithEvents CB_ShowCategories As System.Windows.Forms.CheckBox
    Friend WithEvents TB_ShownCategories As Pronto.Controls.TextBox
    Friend WithEvents CB_HideCategories As System.Windows.Forms.CheckBox
    Friend WithEvents TB_HiddenCategories As Pronto.Controls.TextBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.CB_ShowAll = New System.Windows.Forms.CheckBox
        Me.L_Recurrence = New System.Windows.Forms.Label
        Me.LB_Recurrence = New System.Windows.Forms.ListBox
        Me.L_Sensitivity = New System.Windows.Forms.Label
        Me.LB_Sensitivity = New System.Windows.Forms.ListBox
        Me.CB_ShowContinuations = New System.Windows.Forms.CheckBox
        Me.CB_ShowCategories = New System.Windows.Forms.CheckBox
        Me.TB_ShownCategories = New Pronto.Controls.TextBox
        Me.CB_HideCategories = New System.Windows.Forms.CheckBox
        Me.TB_HiddenCategories = New Pronto.Controls.TextBox
        Me.BT_OK = New System.Windows.Forms.Button
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'CB_ShowAll
        '
        Me.CB_ShowAll.Location = New System.Drawing.Point(20, 8)
        Me.CB_ShowAll.Name = "CB_ShowAll"
        Me.CB_ShowAll.Size = New System.Drawing.Size(277, 20)
        Me.CB_ShowAll.TabIndex = 1
        Me.CB_ShowAll.Text = "show all (no filter)"
        '
        'L_Recurrence
        '
        Me.L_Recurrence.Location = New System.Drawing.Point(20, 32)
        Me.L_Recurrence.Name = "L_Recurrence"
        Me.L_Recurrence.Size = New System.Drawing.Size(277, 16)
        Me.L_Recurrence.TabIndex = 2
        Me.L_Recurrence.Text = "show:"
        '
        'LB_Recurrence
        '
        Me.LB_Recurrence.Items.AddRange(New Object() {"all appointments", "non-recurring only", "recurring only", "first occurrence of series only"})
        Me.LB_Recurrence.Location = New System.Drawing.Point(20, 50)
        Me.LB_Recurrence.Name = "LB_Recurrence"
        Me.LB_Recurrence.Size = New System.Drawing.Size(277, 30)
        Me.LB_Recurrence.TabIndex = 3
        '
        'L_Sensitivity
        '
        Me.L_Sensitivity.Location = New System.Drawing.Point(20, 84)
        Me.L_Sensitivity.Name = "L_Sensitivity"
        Me.L_Sensitivity.Size = New System.Drawing.Size(277, 16)
        Me.L_Sensitivity.TabIndex = 4
        Me.L_Sensitivity.Text = "private appointments:"
        '
        'LB_Sensitivity
        '
        Me.LB_Sensitivity.Items.AddRange(New Object() {"private and not private", "not private only", "private only"})
        Me.LB_Sensitivity.Location = New System.Drawing.Point(20, 102)
        Me.LB_Sensitivity.Name = "LB_Sensitivity"
        Me.LB_Sensitivity.Size = New System.Drawing.Size(277, 30)
        Me.LB_Sensitivity.TabIndex = 5
        '
        'CB_ShowContinuations
        '
        Me.CB_ShowContinuations.Location = New System.Drawing.Point(20, 136)
        Me.CB_ShowContinuations.Name = "CB_ShowContinuations"
        Me.CB_ShowContinuations.Size = New System.Drawing.Size(277, 20)
        Me.CB_ShowContinuations.TabIndex = 6
        Me.CB_ShowContinuations.Text = "show further days of long appointments"
        '
        'CB_ShowCategories
        '
        Me.CB_ShowCategories.Location = New System.Drawing.Point(20, 160)
        Me.CB_ShowCategories.Name = "CB_ShowCategories"
        Me.CB_ShowCategories.Size = New System.Drawing.Size(277, 20)
        Me.CB_ShowCategories.TabIndex = 7
        Me.CB_ShowCategories.Text = "show only these categories:"
        '
        'TB_ShownCategories
        '
        Me.TB_ShownCategories.Location = New System.Drawing.Point(20, 182)
        Me.TB_ShownCategories.Name = "TB_ShownCategories"
        Me.TB_ShownCategories.Size = New System.Drawing.Size(277, 23)
        Me.TB_ShownCategories.TabIndex = 8
        '
        'CB_HideCategories
        '
        Me.CB_HideCategories.Location = New System.Drawing.Point(20, 210)
        Me.CB_HideCategories.Name = "CB_HideCategories"
        Me.CB_HideCategories.Size = New System.Drawing.Size(277, 20)
        Me.CB_HideCategories.TabIndex = 9
        Me.CB_HideCategories.Text = "hide these categories:"
        '
        'TB_HiddenCategories
        '
        Me.TB_HiddenCategories.Location = New System.Drawing.Point(20, 232)
        Me.TB_HiddenCategories.Name = "TB_HiddenCategories"
        Me.TB_HiddenCategories.Size = New System.Drawing.Size(277, 23)
        Me.TB_HiddenCategories.TabIndex = 10
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(64, 264)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 20)
        Me.BT_OK.TabIndex = 11
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(184, 264)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(72, 20)
        Me.BT_Cancel.TabIndex = 12
        Me.BT_Cancel.Text = "cancel"
        '
        'Filter
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(314, 295)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.TB_HiddenCategories)
        Me.Controls.Add(Me.CB_HideCategories)
        Me.Controls.Add(Me.TB_ShownCategories)
        Me.Controls.Add(Me.CB_ShowCategories)
        Me.Controls.Add(Me.CB_ShowContinuations)
        Me.Controls.Add(Me.LB_Sensitivity)
        Me.Controls.Add(Me.L_Sensitivity)
        Me.Controls.Add(Me.LB_Recurrence)
        Me.Controls.Add(Me.L_Recurrence)
        Me.Controls.Add(Me.CB_ShowAll)
        Me.Name = "Filter"
        Me.Text = "Filter"
        Me.ResumeLayout(False)

    End Sub

End Class
