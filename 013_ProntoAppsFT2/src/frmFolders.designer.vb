<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<CLSCompliant(False)> _
Partial Class frmFolders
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
        Me.lstDestinationFolders = New System.Windows.Forms.ListBox
        Me.lblSelectTheDestinationFolder = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lstDestinationFolders
        '
        Me.lstDestinationFolders.Location = New System.Drawing.Point(3, 26)
        Me.lstDestinationFolders.Name = "lstDestinationFolders"
        Me.lstDestinationFolders.Size = New System.Drawing.Size(219, 82)
        Me.lstDestinationFolders.TabIndex = 0
        '
        'lblSelectTheDestinationFolder
        '
        Me.lblSelectTheDestinationFolder.Location = New System.Drawing.Point(3, 3)
        Me.lblSelectTheDestinationFolder.Name = "lblSelectTheDestinationFolder"
        Me.lblSelectTheDestinationFolder.Size = New System.Drawing.Size(219, 20)
        Me.lblSelectTheDestinationFolder.Text = "Select the destination folder"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(15, 114)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(43, 18)
        Me.btnOK.TabIndex = 2
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(163, 114)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(43, 18)
        Me.btnCancel.TabIndex = 3
        Me.btnCancel.Text = "Cancel"
        '
        'frmFolders
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(225, 138)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblSelectTheDestinationFolder)
        Me.Controls.Add(Me.lstDestinationFolders)
        Me.Name = "frmFolders"
        Me.Text = "frmFolders"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lstDestinationFolders As System.Windows.Forms.ListBox
    Friend WithEvents lblSelectTheDestinationFolder As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
