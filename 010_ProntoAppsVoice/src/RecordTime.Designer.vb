<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RecordTime
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.txtRecTime = New Pronto.Controls.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblRecTime = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'txtRecTime
        '
        Me.txtRecTime.Location = New System.Drawing.Point(99, 32)
        Me.txtRecTime.Name = "txtRecTime"
        Me.txtRecTime.Size = New System.Drawing.Size(59, 23)
        Me.txtRecTime.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(49, 73)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(72, 20)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(158, 73)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(72, 20)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'lblRecTime
        '
        Me.lblRecTime.Location = New System.Drawing.Point(12, 9)
        Me.lblRecTime.Name = "lblRecTime"
        Me.lblRecTime.Size = New System.Drawing.Size(203, 20)
        Me.lblRecTime.Text = "Insert recording time in minutes"
        '
        'RecordTime
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(284, 115)
        Me.ControlBox = False
        Me.Controls.Add(Me.lblRecTime)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtRecTime)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "RecordTime"
        Me.Text = "RecordTime"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtRecTime As Pronto.Controls.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblRecTime As System.Windows.Forms.Label
End Class
