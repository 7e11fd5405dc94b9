Partial Class Find
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Windows Form designer support
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.L_SearchFor = New System.Windows.Forms.Label
        Me.TB_SearchFor = New Pronto.Controls.TextBox
        Me.CB_Subject = New System.Windows.Forms.CheckBox
        Me.CB_Location = New System.Windows.Forms.CheckBox
        Me.BT_OK = New System.Windows.Forms.Button
        Me.CB_backwards = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(184, 152)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(72, 20)
        Me.BT_Cancel.TabIndex = 6
        Me.BT_Cancel.Text = "cancel"
        '
        'L_SearchFor
        '
        Me.L_SearchFor.Location = New System.Drawing.Point(16, 16)
        Me.L_SearchFor.Name = "L_SearchFor"
        Me.L_SearchFor.Size = New System.Drawing.Size(100, 20)
        Me.L_SearchFor.Text = "search for:"
        '
        'TB_SearchFor
        '
        Me.TB_SearchFor.Location = New System.Drawing.Point(128, 16)
        Me.TB_SearchFor.Name = "TB_SearchFor"
        Me.TB_SearchFor.Size = New System.Drawing.Size(160, 23)
        Me.TB_SearchFor.TabIndex = 4
        '
        'CB_Subject
        '
        Me.CB_Subject.Checked = True
        Me.CB_Subject.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CB_Subject.Location = New System.Drawing.Point(24, 56)
        Me.CB_Subject.Name = "CB_Subject"
        Me.CB_Subject.Size = New System.Drawing.Size(160, 20)
        Me.CB_Subject.TabIndex = 3
        Me.CB_Subject.Text = "in subject-field"
        '
        'CB_Location
        '
        Me.CB_Location.Checked = True
        Me.CB_Location.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CB_Location.Location = New System.Drawing.Point(24, 88)
        Me.CB_Location.Name = "CB_Location"
        Me.CB_Location.Size = New System.Drawing.Size(160, 20)
        Me.CB_Location.TabIndex = 2
        Me.CB_Location.Text = "in location-field"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(64, 152)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 20)
        Me.BT_OK.TabIndex = 1
        Me.BT_OK.Text = "OK"
        '
        'CB_backwards
        '
        Me.CB_backwards.Location = New System.Drawing.Point(24, 120)
        Me.CB_backwards.Name = "CB_backwards"
        Me.CB_backwards.Size = New System.Drawing.Size(160, 20)
        Me.CB_backwards.TabIndex = 0
        Me.CB_backwards.Text = "search backwards"
        '
        'frmFind
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(314, 183)
        Me.Controls.Add(Me.CB_backwards)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.CB_Location)
        Me.Controls.Add(Me.CB_Subject)
        Me.Controls.Add(Me.TB_SearchFor)
        Me.Controls.Add(Me.L_SearchFor)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Name = "frmFind"
        Me.Text = "Find"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TB_SearchFor As Pronto.Controls.TextBox
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents L_SearchFor As System.Windows.Forms.Label
    Friend WithEvents CB_Subject As System.Windows.Forms.CheckBox
    Friend WithEvents CB_Location As System.Windows.Forms.CheckBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents CB_backwards As System.Windows.Forms.CheckBox
End Class
