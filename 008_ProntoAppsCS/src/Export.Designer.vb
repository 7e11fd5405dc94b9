Partial Public Class Export
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents TB_Date2 As Pronto.Controls.TextBox
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents L_Date2 As System.Windows.Forms.Label
    Friend WithEvents CB_UseFilter As System.Windows.Forms.CheckBox
    Friend WithEvents L_Date1 As System.Windows.Forms.Label
    Friend WithEvents TB_Date1 As Pronto.Controls.TextBox
    Friend WithEvents L_Filename As System.Windows.Forms.Label
    Friend WithEvents TB_Filename As Pronto.Controls.TextBox
    Friend WithEvents BT_Browse As System.Windows.Forms.Button
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.L_Date2 = New System.Windows.Forms.Label
        Me.TB_Date2 = New Pronto.Controls.TextBox
        Me.CB_UseFilter = New System.Windows.Forms.CheckBox
        Me.BT_OK = New System.Windows.Forms.Button
        Me.L_Date1 = New System.Windows.Forms.Label
        Me.TB_Date1 = New Pronto.Controls.TextBox
        Me.L_Filename = New System.Windows.Forms.Label
        Me.TB_Filename = New Pronto.Controls.TextBox
        Me.BT_Browse = New System.Windows.Forms.Button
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
        'L_Date2
        '
        Me.L_Date2.Location = New System.Drawing.Point(0, 45)
        Me.L_Date2.Name = "L_Date2"
        Me.L_Date2.Size = New System.Drawing.Size(225, 20)
        Me.L_Date2.Text = "export appointments starting before:"
        '
        'TB_Date2
        '
        Me.TB_Date2.Location = New System.Drawing.Point(225, 45)
        Me.TB_Date2.Name = "TB_Date2"
        Me.TB_Date2.Size = New System.Drawing.Size(89, 23)
        Me.TB_Date2.TabIndex = 4
        '
        'CB_UseFilter
        '
        Me.CB_UseFilter.Checked = True
        Me.CB_UseFilter.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CB_UseFilter.Location = New System.Drawing.Point(3, 73)
        Me.CB_UseFilter.Name = "CB_UseFilter"
        Me.CB_UseFilter.Size = New System.Drawing.Size(308, 20)
        Me.CB_UseFilter.TabIndex = 3
        Me.CB_UseFilter.Text = "use the filter (export shown appointments only)"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(64, 152)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 20)
        Me.BT_OK.TabIndex = 1
        Me.BT_OK.Text = "OK"
        '
        'L_Date1
        '
        Me.L_Date1.Location = New System.Drawing.Point(0, 15)
        Me.L_Date1.Name = "L_Date1"
        Me.L_Date1.Size = New System.Drawing.Size(225, 20)
        Me.L_Date1.Text = "export appointments starting on or after:"
        '
        'TB_Date1
        '
        Me.TB_Date1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.TB_Date1.Location = New System.Drawing.Point(225, 15)
        Me.TB_Date1.Name = "TB_Date1"
        Me.TB_Date1.Size = New System.Drawing.Size(89, 23)
        Me.TB_Date1.TabIndex = 8
        '
        'L_Filename
        '
        Me.L_Filename.Location = New System.Drawing.Point(4, 100)
        Me.L_Filename.Name = "L_Filename"
        Me.L_Filename.Size = New System.Drawing.Size(177, 20)
        Me.L_Filename.Text = "filename:"
        '
        'TB_Filename
        '
        Me.TB_Filename.Location = New System.Drawing.Point(4, 124)
        Me.TB_Filename.Name = "TB_Filename"
        Me.TB_Filename.NonLiteraryContext = True
        Me.TB_Filename.ReadOnly = True
        Me.TB_Filename.Size = New System.Drawing.Size(225, 23)
        Me.TB_Filename.TabIndex = 10
        '
        'BT_Browse
        '
        Me.BT_Browse.Location = New System.Drawing.Point(236, 124)
        Me.BT_Browse.Name = "BT_Browse"
        Me.BT_Browse.Size = New System.Drawing.Size(72, 20)
        Me.BT_Browse.TabIndex = 11
        Me.BT_Browse.Text = "browse"
        '
        'Export
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(314, 183)
        Me.Controls.Add(Me.BT_Browse)
        Me.Controls.Add(Me.TB_Filename)
        Me.Controls.Add(Me.L_Filename)
        Me.Controls.Add(Me.TB_Date1)
        Me.Controls.Add(Me.L_Date1)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.CB_UseFilter)
        Me.Controls.Add(Me.TB_Date2)
        Me.Controls.Add(Me.L_Date2)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Name = "Export"
        Me.Text = "Export Appointments"
        Me.ResumeLayout(False)

    End Sub

End Class
