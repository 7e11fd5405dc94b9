Partial Class frmAccounts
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
      Me.lstAccounts = New System.Windows.Forms.ListBox
      Me.btnCancel = New System.Windows.Forms.Button
      Me.btnSetAsDefault = New System.Windows.Forms.Button
      Me.btnAdd = New System.Windows.Forms.Button
      Me.btnEdit = New System.Windows.Forms.Button
      Me.btnDelete = New System.Windows.Forms.Button
      Me.btnOK = New System.Windows.Forms.Button
      Me.lblAccounts = New System.Windows.Forms.Label
      Me.SuspendLayout()
      '
      'lstAccounts
      '
      Me.lstAccounts.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
      Me.lstAccounts.Location = New System.Drawing.Point(3, 19)
      Me.lstAccounts.Name = "lstAccounts"
      Me.lstAccounts.Size = New System.Drawing.Size(214, 57)
      Me.lstAccounts.TabIndex = 0
      '
      'btnCancel
      '
      Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
      Me.btnCancel.Location = New System.Drawing.Point(123, 137)
      Me.btnCancel.Name = "btnCancel"
      Me.btnCancel.Size = New System.Drawing.Size(50, 22)
      Me.btnCancel.TabIndex = 2
      Me.btnCancel.Text = "Cancel"
      '
      'btnSetAsDefault
      '
      Me.btnSetAsDefault.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
      Me.btnSetAsDefault.Location = New System.Drawing.Point(3, 81)
      Me.btnSetAsDefault.Name = "btnSetAsDefault"
      Me.btnSetAsDefault.Size = New System.Drawing.Size(99, 22)
      Me.btnSetAsDefault.TabIndex = 3
      Me.btnSetAsDefault.Text = "Set as default"
      '
      'btnAdd
      '
      Me.btnAdd.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
      Me.btnAdd.Location = New System.Drawing.Point(13, 109)
      Me.btnAdd.Name = "btnAdd"
      Me.btnAdd.Size = New System.Drawing.Size(44, 22)
      Me.btnAdd.TabIndex = 4
      Me.btnAdd.Text = "Add"
      '
      'btnEdit
      '
      Me.btnEdit.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
      Me.btnEdit.Location = New System.Drawing.Point(80, 109)
      Me.btnEdit.Name = "btnEdit"
      Me.btnEdit.Size = New System.Drawing.Size(59, 22)
      Me.btnEdit.TabIndex = 5
      Me.btnEdit.Text = "Edit"
      '
      'btnDelete
      '
      Me.btnDelete.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
      Me.btnDelete.Location = New System.Drawing.Point(158, 109)
      Me.btnDelete.Name = "btnDelete"
      Me.btnDelete.Size = New System.Drawing.Size(59, 22)
      Me.btnDelete.TabIndex = 6
      Me.btnDelete.Text = "Delete"
      '
      'btnOK
      '
      Me.btnOK.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
      Me.btnOK.Location = New System.Drawing.Point(48, 137)
      Me.btnOK.Name = "btnOK"
      Me.btnOK.Size = New System.Drawing.Size(44, 22)
      Me.btnOK.TabIndex = 7
      Me.btnOK.Text = "OK"
      '
      'lblAccounts
      '
      Me.lblAccounts.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
      Me.lblAccounts.Location = New System.Drawing.Point(2, 3)
      Me.lblAccounts.Name = "lblAccounts"
      Me.lblAccounts.Size = New System.Drawing.Size(64, 16)
      Me.lblAccounts.Text = "Accounts"
      '
      'frmAccounts
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
      Me.AutoScroll = True
      Me.ClientSize = New System.Drawing.Size(223, 166)
      Me.Controls.Add(Me.lblAccounts)
      Me.Controls.Add(Me.btnOK)
      Me.Controls.Add(Me.btnDelete)
      Me.Controls.Add(Me.btnEdit)
      Me.Controls.Add(Me.btnAdd)
      Me.Controls.Add(Me.btnSetAsDefault)
      Me.Controls.Add(Me.btnCancel)
      Me.Controls.Add(Me.lstAccounts)
      Me.Name = "frmAccounts"
      Me.Text = "Accounts"
      Me.ResumeLayout(False)

   End Sub
   Friend WithEvents lstAccounts As System.Windows.Forms.ListBox
   Friend WithEvents btnCancel As System.Windows.Forms.Button
   Friend WithEvents btnSetAsDefault As System.Windows.Forms.Button
   Friend WithEvents btnAdd As System.Windows.Forms.Button
   Friend WithEvents btnEdit As System.Windows.Forms.Button
   Friend WithEvents btnDelete As System.Windows.Forms.Button
   Friend WithEvents btnOK As System.Windows.Forms.Button
   Friend WithEvents lblAccounts As System.Windows.Forms.Label
End Class
