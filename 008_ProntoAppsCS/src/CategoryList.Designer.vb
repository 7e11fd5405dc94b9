Partial Public Class CategoryList
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents L_Categories As System.Windows.Forms.Label
    Friend WithEvents CLB_Categories As System.Windows.Forms.CheckedListBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.L_Categories = New System.Windows.Forms.Label
        Me.CLB_Categories = New System.Windows.Forms.CheckedListBox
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
        Me.L_Categories.Text = "categories of the appointment:"
        '
        'CLB_Categories
        '
        Me.CLB_Categories.Location = New System.Drawing.Point(20, 26)
        Me.CLB_Categories.Name = "CLB_Categories"
        Me.CLB_Categories.Size = New System.Drawing.Size(277, 112)
        Me.CLB_Categories.TabIndex = 2
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(64, 152)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 20)
        Me.BT_OK.TabIndex = 3
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(184, 152)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(72, 20)
        Me.BT_Cancel.TabIndex = 4
        Me.BT_Cancel.Text = "cancel"
        '
        'CategoryList
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(314, 183)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.CLB_Categories)
        Me.Controls.Add(Me.L_Categories)
        Me.Name = "CategoryList"
        Me.Text = "select categories"
        Me.ResumeLayout(False)

    End Sub

End Class
