<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmNewEmail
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
        Me.lblTo = New System.Windows.Forms.Label
        Me.lblCc = New System.Windows.Forms.Label
        Me.btnClose = New System.Windows.Forms.Button
        Me.btnSend = New System.Windows.Forms.Button
        Me.txtTo = New Pronto.Controls.TextBox
        Me.lblSubject = New System.Windows.Forms.Label
        Me.txtCc = New Pronto.Controls.TextBox
        Me.txtSubject = New Pronto.Controls.TextBox
        Me.txtBCc = New Pronto.Controls.TextBox
        Me.lblBCC = New System.Windows.Forms.Label
        Me.lblFrom = New System.Windows.Forms.Label
        Me.lstFrom = New System.Windows.Forms.ListBox
        Me.btnBody = New System.Windows.Forms.Button
        Me.btnTO = New System.Windows.Forms.Button
        Me.btnCC = New System.Windows.Forms.Button
        Me.btnBCC = New System.Windows.Forms.Button
        Me.btnAttachments = New System.Windows.Forms.Button
        Me.btnSendLater = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblTo
        '
        Me.lblTo.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblTo.Location = New System.Drawing.Point(9, 36)
        Me.lblTo.Name = "lblTo"
        Me.lblTo.Size = New System.Drawing.Size(27, 18)
        Me.lblTo.Text = "To:"
        '
        'lblCc
        '
        Me.lblCc.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblCc.Location = New System.Drawing.Point(10, 56)
        Me.lblCc.Name = "lblCc"
        Me.lblCc.Size = New System.Drawing.Size(27, 19)
        Me.lblCc.Text = "Cc:"
        '
        'btnClose
        '
        Me.btnClose.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnClose.Location = New System.Drawing.Point(189, 149)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(47, 19)
        Me.btnClose.TabIndex = 4
        Me.btnClose.Text = "Close"
        '
        'btnSend
        '
        Me.btnSend.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnSend.Location = New System.Drawing.Point(85, 149)
        Me.btnSend.Name = "btnSend"
        Me.btnSend.Size = New System.Drawing.Size(51, 19)
        Me.btnSend.TabIndex = 6
        Me.btnSend.Text = "Send"
        '
        'txtTo
        '
        Me.txtTo.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtTo.Location = New System.Drawing.Point(38, 35)
        Me.txtTo.MaxLength = 256
        Me.txtTo.Name = "txtTo"
        Me.txtTo.Size = New System.Drawing.Size(184, 19)
        Me.txtTo.TabIndex = 7
        '
        'lblSubject
        '
        Me.lblSubject.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSubject.Location = New System.Drawing.Point(5, 105)
        Me.lblSubject.Name = "lblSubject"
        Me.lblSubject.Size = New System.Drawing.Size(55, 14)
        Me.lblSubject.Text = "Subject:"
        '
        'txtCc
        '
        Me.txtCc.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtCc.Location = New System.Drawing.Point(38, 60)
        Me.txtCc.MaxLength = 256
        Me.txtCc.Name = "txtCc"
        Me.txtCc.Size = New System.Drawing.Size(184, 19)
        Me.txtCc.TabIndex = 12
        '
        'txtSubject
        '
        Me.txtSubject.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtSubject.Location = New System.Drawing.Point(59, 105)
        Me.txtSubject.MaxLength = 256
        Me.txtSubject.Name = "txtSubject"
        Me.txtSubject.Size = New System.Drawing.Size(163, 19)
        Me.txtSubject.TabIndex = 14
        '
        'txtBCc
        '
        Me.txtBCc.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtBCc.Location = New System.Drawing.Point(38, 83)
        Me.txtBCc.MaxLength = 256
        Me.txtBCc.Name = "txtBCc"
        Me.txtBCc.Size = New System.Drawing.Size(184, 19)
        Me.txtBCc.TabIndex = 25
        '
        'lblBCC
        '
        Me.lblBCC.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblBCC.Location = New System.Drawing.Point(10, 84)
        Me.lblBCC.Name = "lblBCC"
        Me.lblBCC.Size = New System.Drawing.Size(27, 19)
        Me.lblBCC.Text = "BCc:"
        '
        'lblFrom
        '
        Me.lblFrom.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblFrom.Location = New System.Drawing.Point(5, 3)
        Me.lblFrom.Name = "lblFrom"
        Me.lblFrom.Size = New System.Drawing.Size(39, 18)
        Me.lblFrom.Text = "From:"
        '
        'lstFrom
        '
        Me.lstFrom.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lstFrom.Location = New System.Drawing.Point(38, 5)
        Me.lstFrom.Name = "lstFrom"
        Me.lstFrom.Size = New System.Drawing.Size(184, 24)
        Me.lstFrom.TabIndex = 35
        '
        'btnBody
        '
        Me.btnBody.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnBody.Location = New System.Drawing.Point(29, 149)
        Me.btnBody.Name = "btnBody"
        Me.btnBody.Size = New System.Drawing.Size(54, 19)
        Me.btnBody.TabIndex = 43
        Me.btnBody.Text = "Body"
        '
        'btnTO
        '
        Me.btnTO.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnTO.Location = New System.Drawing.Point(228, 42)
        Me.btnTO.Name = "btnTO"
        Me.btnTO.Size = New System.Drawing.Size(33, 18)
        Me.btnTO.TabIndex = 49
        Me.btnTO.Text = "To"
        '
        'btnCC
        '
        Me.btnCC.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnCC.Location = New System.Drawing.Point(228, 66)
        Me.btnCC.Name = "btnCC"
        Me.btnCC.Size = New System.Drawing.Size(33, 18)
        Me.btnCC.TabIndex = 50
        Me.btnCC.Text = "Cc"
        '
        'btnBCC
        '
        Me.btnBCC.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnBCC.Location = New System.Drawing.Point(228, 88)
        Me.btnBCC.Name = "btnBCC"
        Me.btnBCC.Size = New System.Drawing.Size(33, 18)
        Me.btnBCC.TabIndex = 51
        Me.btnBCC.Text = "Bcc"
        '
        'btnAttachments
        '
        Me.btnAttachments.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnAttachments.Location = New System.Drawing.Point(82, 127)
        Me.btnAttachments.Name = "btnAttachments"
        Me.btnAttachments.Size = New System.Drawing.Size(101, 19)
        Me.btnAttachments.TabIndex = 67
        Me.btnAttachments.Text = "Attachments..."
        '
        'btnSendLater
        '
        Me.btnSendLater.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnSendLater.Location = New System.Drawing.Point(137, 149)
        Me.btnSendLater.Name = "btnSendLater"
        Me.btnSendLater.Size = New System.Drawing.Size(51, 19)
        Me.btnSendLater.TabIndex = 73
        Me.btnSendLater.Text = "Send later"
        '
        'frmNewEmail
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(266, 176)
        Me.ControlBox = False
        Me.Controls.Add(Me.btnSendLater)
        Me.Controls.Add(Me.btnAttachments)
        Me.Controls.Add(Me.btnBCC)
        Me.Controls.Add(Me.btnCC)
        Me.Controls.Add(Me.btnTO)
        Me.Controls.Add(Me.btnBody)
        Me.Controls.Add(Me.lstFrom)
        Me.Controls.Add(Me.lblFrom)
        Me.Controls.Add(Me.txtBCc)
        Me.Controls.Add(Me.lblBCC)
        Me.Controls.Add(Me.txtSubject)
        Me.Controls.Add(Me.txtCc)
        Me.Controls.Add(Me.lblSubject)
        Me.Controls.Add(Me.txtTo)
        Me.Controls.Add(Me.btnSend)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.lblCc)
        Me.Controls.Add(Me.lblTo)
        Me.Name = "frmNewEmail"
        Me.Text = "New message"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblTo As System.Windows.Forms.Label
    Friend WithEvents lblCc As System.Windows.Forms.Label
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents txtTo As Pronto.Controls.TextBox
    Friend WithEvents lblSubject As System.Windows.Forms.Label
    Friend WithEvents txtCc As Pronto.Controls.TextBox
    Friend WithEvents txtSubject As Pronto.Controls.TextBox
    Friend WithEvents txtBCc As Pronto.Controls.TextBox
    Friend WithEvents lblBCC As System.Windows.Forms.Label
    Friend WithEvents lblFrom As System.Windows.Forms.Label
    Friend WithEvents lstFrom As System.Windows.Forms.ListBox
    Friend WithEvents btnBody As System.Windows.Forms.Button
    Friend WithEvents btnTO As System.Windows.Forms.Button
    Friend WithEvents btnCC As System.Windows.Forms.Button
    Friend WithEvents btnBCC As System.Windows.Forms.Button
    Friend WithEvents btnAttachments As System.Windows.Forms.Button
    Friend WithEvents btnSendLater As System.Windows.Forms.Button
End Class
