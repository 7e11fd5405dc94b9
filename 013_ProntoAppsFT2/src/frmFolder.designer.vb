<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<CLSCompliant(False)> _
Partial Class frmFolder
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
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblNewFolder = New System.Windows.Forms.Label
        Me.txtFolderName = New Pronto.Controls.TextBox
        Me.lstFolders = New System.Windows.Forms.ListBox
        Me.lblSubFolderOf = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(39, 106)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(40, 18)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(116, 106)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(51, 18)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "Cancel"
        '
        'lblNewFolder
        '
        Me.lblNewFolder.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblNewFolder.Location = New System.Drawing.Point(3, 7)
        Me.lblNewFolder.Name = "lblNewFolder"
        Me.lblNewFolder.Size = New System.Drawing.Size(86, 12)
        Me.lblNewFolder.Text = "Folder name:"
        '
        'txtFolderName
        '
        Me.txtFolderName.Location = New System.Drawing.Point(8, 22)
        Me.txtFolderName.Name = "txtFolderName"
        Me.txtFolderName.Size = New System.Drawing.Size(190, 23)
        Me.txtFolderName.TabIndex = 3
        '
        'lstFolders
        '
        Me.lstFolders.Location = New System.Drawing.Point(8, 66)
        Me.lstFolders.Name = "lstFolders"
        Me.lstFolders.Size = New System.Drawing.Size(190, 34)
        Me.lstFolders.TabIndex = 5
        '
        'lblSubFolderOf
        '
        Me.lblSubFolderOf.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.lblSubFolderOf.Location = New System.Drawing.Point(3, 51)
        Me.lblSubFolderOf.Name = "lblSubFolderOf"
        Me.lblSubFolderOf.Size = New System.Drawing.Size(86, 12)
        Me.lblSubFolderOf.Text = "As subfolder of:"
        '
        'frmFolder
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(207, 132)
        Me.Controls.Add(Me.lblSubFolderOf)
        Me.Controls.Add(Me.lstFolders)
        Me.Controls.Add(Me.txtFolderName)
        Me.Controls.Add(Me.lblNewFolder)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Name = "frmFolder"
        Me.Text = "Folder name:"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblNewFolder As System.Windows.Forms.Label
    Friend WithEvents txtFolderName As Pronto.Controls.TextBox
    Friend WithEvents lstFolders As System.Windows.Forms.ListBox
    Friend WithEvents lblSubFolderOf As System.Windows.Forms.Label
End Class
