<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTuneIn
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblFreq = New System.Windows.Forms.Label
        Me.btnSet = New System.Windows.Forms.Button
        Me.txtFreq = New Pronto.Controls.TextBox
        Me.btnClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblFreq
        '
        Me.lblFreq.Location = New System.Drawing.Point(19, 10)
        Me.lblFreq.Name = "lblFreq"
        Me.lblFreq.Size = New System.Drawing.Size(87, 23)
        Me.lblFreq.Text = "Freq in MHz:"
        '
        'btnSet
        '
        Me.btnSet.Location = New System.Drawing.Point(19, 48)
        Me.btnSet.Name = "btnSet"
        Me.btnSet.Size = New System.Drawing.Size(51, 23)
        Me.btnSet.TabIndex = 1
        Me.btnSet.Text = "Set"
        '
        'txtFreq
        '
        Me.txtFreq.Location = New System.Drawing.Point(112, 10)
        Me.txtFreq.Name = "txtFreq"
        Me.txtFreq.Size = New System.Drawing.Size(45, 23)
        Me.txtFreq.TabIndex = 2
        Me.txtFreq.Text = "88.9"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(106, 48)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(51, 23)
        Me.btnClose.TabIndex = 3
        Me.btnClose.Text = "Close"
        '
        'frmTuneIn
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(175, 86)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.txtFreq)
        Me.Controls.Add(Me.btnSet)
        Me.Controls.Add(Me.lblFreq)
        Me.Name = "frmTuneIn"
        Me.Text = "frmTuneIn"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents lblFreq As System.Windows.Forms.Label
    Friend WithEvents btnSet As System.Windows.Forms.Button
    Friend WithEvents txtFreq As Pronto.Controls.TextBox
    Friend WithEvents btnClose As System.Windows.Forms.Button
End Class
