<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEmail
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblFrom = New System.Windows.Forms.Label
        Me.txtFrom = New Pronto.Controls.TextBox
        Me.lblTo = New System.Windows.Forms.Label
        Me.txtTo = New Pronto.Controls.TextBox
        Me.lblCc = New System.Windows.Forms.Label
        Me.txtCc = New Pronto.Controls.TextBox
        Me.lblSubject = New System.Windows.Forms.Label
        Me.txtSubject = New Pronto.Controls.TextBox
        Me.lblDate = New System.Windows.Forms.Label
        Me.txtDate = New Pronto.Controls.TextBox
        Me.lblAttachments = New System.Windows.Forms.Label
        Me.lstAttachments = New System.Windows.Forms.ListBox
        Me.btnSaveAttachment = New System.Windows.Forms.Button
        Me.btnBody = New System.Windows.Forms.Button
        Me.btnAttachments = New System.Windows.Forms.Button
        Me.btnClose = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblFrom
        '
        Me.lblFrom.Location = New System.Drawing.Point(3, 3)
        Me.lblFrom.Name = "lblFrom"
        Me.lblFrom.Size = New System.Drawing.Size(60, 18)
        Me.lblFrom.TabIndex = 0
        Me.lblFrom.Text = "From"
        '
        'txtFrom
        '
        Me.txtFrom.Location = New System.Drawing.Point(66, 3)
        Me.txtFrom.Name = "txtFrom"
        Me.txtFrom.Size = New System.Drawing.Size(197, 20)
        Me.txtFrom.TabIndex = 1
        Me.txtFrom.ReadOnly = True
        '
        'lblTo
        '
        Me.lblTo.Location = New System.Drawing.Point(3, 26)
        Me.lblTo.Name = "lblTo"
        Me.lblTo.Size = New System.Drawing.Size(60, 18)
        Me.lblTo.TabIndex = 2
        Me.lblTo.Text = "To"
        '
        'txtTo
        '
        Me.txtTo.Location = New System.Drawing.Point(66, 26)
        Me.txtTo.Name = "txtTo"
        Me.txtTo.Size = New System.Drawing.Size(197, 20)
        Me.txtTo.TabIndex = 3
        Me.txtTo.ReadOnly = True
        '
        'lblCc
        '
        Me.lblCc.Location = New System.Drawing.Point(3, 49)
        Me.lblCc.Name = "lblCc"
        Me.lblCc.Size = New System.Drawing.Size(60, 18)
        Me.lblCc.TabIndex = 4
        Me.lblCc.Text = "Cc"
        '
        'txtCc
        '
        Me.txtCc.Location = New System.Drawing.Point(66, 49)
        Me.txtCc.Name = "txtCc"
        Me.txtCc.Size = New System.Drawing.Size(197, 20)
        Me.txtCc.TabIndex = 5
        Me.txtCc.ReadOnly = True
        '
        'lblSubject
        '
        Me.lblSubject.Location = New System.Drawing.Point(3, 72)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Size = New System.Drawing.Size(60, 18)
        Me.lblSubject.TabIndex = 6
        Me.lblSubject.Text = "Subject"
        '
        'txtSubject
        '
        Me.txtSubject.Location = New System.Drawing.Point(66, 72)
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(197, 20)
        Me.txtSubject.TabIndex = 7
        Me.txtSubject.ReadOnly = True
        '
        'lblDate
        '
        Me.lblDate.Location = New System.Drawing.Point(3, 95)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Size = New System.Drawing.Size(60, 18)
        Me.lblDate.TabIndex = 8
        Me.lblDate.Text = "Date"
        '
        'txtDate
        '
        Me.txtDate.Location = New System.Drawing.Point(66, 95)
        Me.txtDate.Name = "txtDate"
        Me.txtDate.Size = New System.Drawing.Size(197, 20)
        Me.txtDate.TabIndex = 9
        Me.txtDate.ReadOnly = True
        '
        'lblAttachments
        '
        Me.lblAttachments.Location = New System.Drawing.Point(3, 118)
        Me.lblAttachments.Name = "lblAttachments"
        Me.lblAttachments.Size = New System.Drawing.Size(60, 18)
        Me.lblAttachments.TabIndex = 10
        Me.lblAttachments.Text = "Attachments"
        '
        'lstAttachments
        '
        Me.lstAttachments.Location = New System.Drawing.Point(66, 118)
        Me.lstAttachments.Name = "lstAttachments"
        Me.lstAttachments.Size = New System.Drawing.Size(197, 44)
        Me.lstAttachments.TabIndex = 11
        '
        'btnSaveAttachment
        '
        Me.btnSaveAttachment.Location = New System.Drawing.Point(3, 170)
        Me.btnSaveAttachment.Name = "btnSaveAttachment"
        Me.btnSaveAttachment.Size = New System.Drawing.Size(62, 22)
        Me.btnSaveAttachment.TabIndex = 12
        Me.btnSaveAttachment.Text = "Save attachment"
        '
        'btnBody
        '
        Me.btnBody.Location = New System.Drawing.Point(68, 170)
        Me.btnBody.Name = "btnBody"
        Me.btnBody.Size = New System.Drawing.Size(62, 22)
        Me.btnBody.TabIndex = 13
        Me.btnBody.Text = "Body"
        '
        'btnAttachments
        '
        Me.btnAttachments.Location = New System.Drawing.Point(133, 170)
        Me.btnAttachments.Name = "btnAttachments"
        Me.btnAttachments.Size = New System.Drawing.Size(62, 22)
        Me.btnAttachments.TabIndex = 14
        Me.btnAttachments.Text = "Attachments"
        '
        'btnClose
        '
        Me.btnClose.Location = New System.Drawing.Point(198, 170)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(62, 22)
        Me.btnClose.TabIndex = 15
        Me.btnClose.Text = "Close"
        '
        'frmEmail
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(266, 200)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.btnAttachments)
        Me.Controls.Add(Me.btnBody)
        Me.Controls.Add(Me.btnSaveAttachment)
        Me.Controls.Add(Me.lstAttachments)
        Me.Controls.Add(Me.lblAttachments)
        Me.Controls.Add(Me.txtDate)
        Me.Controls.Add(Me.lblDate)
        Me.Controls.Add(Me.txtSubject)
        Me.Controls.Add(Me.lblSubject)
        Me.Controls.Add(Me.txtCc)
        Me.Controls.Add(Me.lblCc)
        Me.Controls.Add(Me.txtTo)
        Me.Controls.Add(Me.lblTo)
        Me.Controls.Add(Me.txtFrom)
        Me.Controls.Add(Me.lblFrom)
        Me.Name = "frmEmail"
        Me.Text = "Message"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblFrom As System.Windows.Forms.Label
    Friend WithEvents txtFrom As Pronto.Controls.TextBox
    Friend WithEvents lblTo As System.Windows.Forms.Label
    Friend WithEvents txtTo As Pronto.Controls.TextBox
    Friend WithEvents lblCc As System.Windows.Forms.Label
    Friend WithEvents txtCc As Pronto.Controls.TextBox
    Friend WithEvents lblSubject As System.Windows.Forms.Label
    Friend WithEvents txtSubject As Pronto.Controls.TextBox
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents txtDate As Pronto.Controls.TextBox
    Friend WithEvents lblAttachments As System.Windows.Forms.Label
    Friend WithEvents lstAttachments As System.Windows.Forms.ListBox
    Friend WithEvents btnSaveAttachment As System.Windows.Forms.Button
    Friend WithEvents btnBody As System.Windows.Forms.Button
    Friend WithEvents btnAttachments As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
End Class
