Partial Public Class ShownParameters
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents LB_Items As System.Windows.Forms.ListBox
    Friend WithEvents BT_ShowHide As System.Windows.Forms.Button
    Friend WithEvents BT_Up As System.Windows.Forms.Button
    Friend WithEvents BT_Down As System.Windows.Forms.Button
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.LB_Items = New System.Windows.Forms.ListBox
        Me.BT_ShowHide = New System.Windows.Forms.Button
        Me.BT_Up = New System.Windows.Forms.Button
        Me.BT_Down = New System.Windows.Forms.Button
        Me.BT_OK = New System.Windows.Forms.Button
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'LB_Items
        '
        Me.LB_Items.Location = New System.Drawing.Point(20, 8)
        Me.LB_Items.Name = "LB_Items"
        Me.LB_Items.Size = New System.Drawing.Size(277, 108)
        Me.LB_Items.TabIndex = 1
        '
        'BT_ShowHide
        '
        Me.BT_ShowHide.Location = New System.Drawing.Point(20, 122)
        Me.BT_ShowHide.Name = "BT_ShowHide"
        Me.BT_ShowHide.Size = New System.Drawing.Size(85, 20)
        Me.BT_ShowHide.TabIndex = 2
        Me.BT_ShowHide.Text = "show/hide"
        '
        'BT_Up
        '
        Me.BT_Up.Location = New System.Drawing.Point(116, 122)
        Me.BT_Up.Name = "BT_Up"
        Me.BT_Up.Size = New System.Drawing.Size(85, 20)
        Me.BT_Up.TabIndex = 3
        Me.BT_Up.Text = "move up"
        '
        'BT_Down
        '
        Me.BT_Down.Location = New System.Drawing.Point(212, 122)
        Me.BT_Down.Name = "BT_Down"
        Me.BT_Down.Size = New System.Drawing.Size(85, 20)
        Me.BT_Down.TabIndex = 4
        Me.BT_Down.Text = "move down"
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
        'ShownParameters
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(314, 183)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.BT_Down)
        Me.Controls.Add(Me.BT_Up)
        Me.Controls.Add(Me.BT_ShowHide)
        Me.Controls.Add(Me.LB_Items)
        Me.Name = "ShownParameters"
        Me.Text = "view"
        Me.ResumeLayout(False)

    End Sub

End Class
