Partial Public Class CategoryNew
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents L_NewCategory As System.Windows.Forms.Label
    Friend WithEvents TB_NewCategory As Pronto.Controls.TextBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button

    'Required by the Windows Form Designer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.L_NewCategory = New System.Windows.Forms.Label
        Me.BT_OK = New System.Windows.Forms.Button
        Me.TB_NewCategory = New Pronto.Controls.TextBox
        Me.SuspendLayout()
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(184, 100)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(72, 20)
        Me.BT_Cancel.TabIndex = 6
        Me.BT_Cancel.Text = "cancel"
        '
        'L_NewCategory
        '
        Me.L_NewCategory.Location = New System.Drawing.Point(18, 40)
        Me.L_NewCategory.Name = "L_NewCategory"
        Me.L_NewCategory.Size = New System.Drawing.Size(275, 20)
        Me.L_NewCategory.Text = "new category:"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(50, 100)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 20)
        Me.BT_OK.TabIndex = 1
        Me.BT_OK.Text = "OK"
        '
        'TB_NewCategory
        '
        Me.TB_NewCategory.Location = New System.Drawing.Point(18, 63)
        Me.TB_NewCategory.Name = "TB_NewCategory"
        Me.TB_NewCategory.Size = New System.Drawing.Size(265, 23)
        Me.TB_NewCategory.TabIndex = 16
        '
        'CategoryNew
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(314, 183)
        Me.Controls.Add(Me.TB_NewCategory)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.L_NewCategory)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Name = "CategoryNew"
        Me.Text = "new category"
        Me.ResumeLayout(False)

    End Sub

End Class
