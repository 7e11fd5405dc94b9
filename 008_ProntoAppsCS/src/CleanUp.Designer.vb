Partial Public Class CleanUp
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents TB_Date As Pronto.Controls.TextBox
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents L_Date As System.Windows.Forms.Label
    Friend WithEvents CB_UseFilter As System.Windows.Forms.CheckBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button

    'Required by the Windows Form Designer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.L_Date = New System.Windows.Forms.Label
        Me.TB_Date = New Pronto.Controls.TextBox
        Me.CB_UseFilter = New System.Windows.Forms.CheckBox
        Me.BT_OK = New System.Windows.Forms.Button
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
        'L_Date
        '
        Me.L_Date.Location = New System.Drawing.Point(20, 14)
        Me.L_Date.Name = "L_Date"
        Me.L_Date.Size = New System.Drawing.Size(291, 20)
        Me.L_Date.Text = "delete appointments that ended before:"
        '
        'TB_Date
        '
        Me.TB_Date.Location = New System.Drawing.Point(20, 37)
        Me.TB_Date.Name = "TB_Date"
        Me.TB_Date.Size = New System.Drawing.Size(107, 23)
        Me.TB_Date.TabIndex = 4
        '
        'CB_UseFilter
        '
        Me.CB_UseFilter.Checked = True
        Me.CB_UseFilter.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CB_UseFilter.Location = New System.Drawing.Point(20, 78)
        Me.CB_UseFilter.Name = "CB_UseFilter"
        Me.CB_UseFilter.Size = New System.Drawing.Size(277, 20)
        Me.CB_UseFilter.TabIndex = 3
        Me.CB_UseFilter.Text = "use the filter (delete shown appointments only)"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(64, 152)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 20)
        Me.BT_OK.TabIndex = 1
        Me.BT_OK.Text = "OK"
        '
        'CleanUp
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(314, 183)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.CB_UseFilter)
        Me.Controls.Add(Me.TB_Date)
        Me.Controls.Add(Me.L_Date)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Name = "CleanUp"
        Me.Text = "CleanUp"
        Me.ResumeLayout(False)

    End Sub

End Class
