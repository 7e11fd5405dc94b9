Partial Public Class CategoryMngm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents L_Categories As System.Windows.Forms.Label
    Friend WithEvents LB_Categories As System.Windows.Forms.ListBox
    Friend WithEvents BT_New As System.Windows.Forms.Button
    Friend WithEvents BT_Delete As System.Windows.Forms.Button
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.L_Categories = New System.Windows.Forms.Label
        Me.LB_Categories = New System.Windows.Forms.ListBox
        Me.BT_New = New System.Windows.Forms.Button
        Me.BT_Delete = New System.Windows.Forms.Button
        Me.BT_OK = New System.Windows.Forms.Button
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'L_Categories
        '
        Me.L_Categories.Location = New System.Drawing.Point(20, 8)
        Me.L_Categories.Name = "L_Categories"
        Me.L_Categories.Size = New System.Drawing.Size(277, 16)
        Me.L_Categories.TabIndex = 1
        Me.L_Categories.Text = "categories:"
        '
        'LB_Categories
        '
        Me.LB_Categories.Location = New System.Drawing.Point(20, 26)
        Me.LB_Categories.Name = "LB_Categories"
        Me.LB_Categories.Size = New System.Drawing.Size(277, 82)
        Me.LB_Categories.TabIndex = 2
        '
        'BT_New
        '
        Me.BT_New.Location = New System.Drawing.Point(20, 116)
        Me.BT_New.Name = "BT_New"
        Me.BT_New.Size = New System.Drawing.Size(120, 20)
        Me.BT_New.TabIndex = 3
        Me.BT_New.Text = "new category..."
        '
        'BT_Delete
        '
        Me.BT_Delete.Location = New System.Drawing.Point(177, 116)
        Me.BT_Delete.Name = "BT_Delete"
        Me.BT_Delete.Size = New System.Drawing.Size(120, 20)
        Me.BT_Delete.TabIndex = 4
        Me.BT_Delete.Text = "delete category"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(64, 152)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 20)
        Me.BT_OK.TabIndex = 5
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(184, 152)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(72, 20)
        Me.BT_Cancel.TabIndex = 6
        Me.BT_Cancel.Text = "cancel"
        '
        'CategoryMngm
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(314, 183)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.BT_Delete)
        Me.Controls.Add(Me.BT_New)
        Me.Controls.Add(Me.LB_Categories)
        Me.Controls.Add(Me.L_Categories)
        Me.Name = "CategoryMngm"
        Me.Text = "categories"
        Me.ResumeLayout(False)

    End Sub

End Class
