<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEmailClientSettings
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
    Me.Label1 = New System.Windows.Forms.Label
    Me.chkUseRTFformat = New System.Windows.Forms.CheckBox
    Me.SuspendLayout()
    '
    'Label1
    '
    Me.Label1.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
    Me.Label1.Location = New System.Drawing.Point(3, 9)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(148, 17)
    Me.Label1.Text = "Sending email options:"
    '
    'chkUseRTFformat
    '
    Me.chkUseRTFformat.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
    Me.chkUseRTFformat.Location = New System.Drawing.Point(0, 29)
    Me.chkUseRTFformat.Name = "chkUseRTFformat"
    Me.chkUseRTFformat.Size = New System.Drawing.Size(203, 20)
    Me.chkUseRTFformat.TabIndex = 51
    Me.chkUseRTFformat.Text = "Use RTF format instead of plain text"
    '
    'frmEmailClientSettings
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
    Me.AutoScroll = True
    Me.ClientSize = New System.Drawing.Size(252, 165)
    Me.Controls.Add(Me.chkUseRTFformat)
    Me.Controls.Add(Me.Label1)
    Me.Name = "frmEmailClientSettings"
    Me.Text = "frmEmailClientSettings"
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents chkUseRTFformat As System.Windows.Forms.CheckBox
End Class
