Option Strict Off

Partial Class frmSettings
    Inherits System.Windows.Forms.Form

#Region "Windows"

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lstControlType As System.Windows.Forms.ListBox
    Friend WithEvents lblHint As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button

    'NOTA: la procedura che segue è richiesta da Windows Form Designer
    'Può essere modificata usando Windows Form Designer.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblHint = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lstControlType = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'lblHint
        '
        Me.lblHint.Location = New System.Drawing.Point(5, 0)
        Me.lblHint.Name = "lblHint"
        Me.lblHint.Size = New System.Drawing.Size(155, 22)
        Me.lblHint.Text = "Select the control type:"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(22, 92)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(48, 20)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(76, 92)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 20)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.Text = "Cancel"
        '
        'lstControlType
        '
        Me.lstControlType.Location = New System.Drawing.Point(5, 20)
        Me.lstControlType.Name = "lstControlType"
        Me.lstControlType.Size = New System.Drawing.Size(151, 66)
        Me.lstControlType.TabIndex = 6
        '
        'frmSettings
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(159, 117)
        Me.Controls.Add(Me.lstControlType)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblHint)
        Me.Name = "frmSettings"
        Me.Text = "General settings"
        Me.ResumeLayout(False)

    End Sub


#End Region

End Class
