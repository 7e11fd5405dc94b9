Partial Class frmSendSMSWrite
  Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		MyBase.Dispose(disposing)
	End Sub

  Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
  Friend WithEvents SMSTextLabel As System.Windows.Forms.Label
  Friend WithEvents SMSTextBox As Pronto.Controls.TextBox
  Friend WithEvents SendenButton As System.Windows.Forms.Button
  Friend WithEvents CancelButton As System.Windows.Forms.Button
  Friend WithEvents CharCounterLabel As System.Windows.Forms.Label
  Friend WithEvents CharCounterBox As Pronto.Controls.TextBox
  Friend WithEvents MI_Menu As System.Windows.Forms.MenuItem
  Friend WithEvents MI_Send As System.Windows.Forms.MenuItem
  Friend WithEvents MI_SMSText As System.Windows.Forms.MenuItem
  Friend WithEvents MI_ClearSMSText As System.Windows.Forms.MenuItem
  Friend WithEvents MI_QuantityChars As System.Windows.Forms.MenuItem

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.MainMenu1 = New System.Windows.Forms.MainMenu()
    Me.MI_Menu = New System.Windows.Forms.MenuItem()
    Me.MI_Send = New System.Windows.Forms.MenuItem()
    Me.MI_SMSText = New System.Windows.Forms.MenuItem()
    Me.MI_ClearSMSText = New System.Windows.Forms.MenuItem()
    Me.MI_QuantityChars = New System.Windows.Forms.MenuItem()
    Me.SMSTextLabel = New System.Windows.Forms.Label()
    Me.SMSTextBox = New Pronto.Controls.TextBox()
    Me.SendenButton = New System.Windows.Forms.Button()
    Me.CancelButton = New System.Windows.Forms.Button()
    Me.CharCounterLabel = New System.Windows.Forms.Label()
    Me.CharCounterBox = New Pronto.Controls.TextBox()
    Me.SuspendLayout()
    '
    'MainMenu1
    '
    Me.MainMenu1.MenuItems.Add(Me.MI_Menu)
    '
    'MI_Menu
    '
    Me.MI_Menu.MenuItems.Add(Me.MI_Send)
    Me.MI_Menu.MenuItems.Add(Me.MI_SMSText)
    Me.MI_Menu.MenuItems.Add(Me.MI_ClearSMSText)
    Me.MI_Menu.MenuItems.Add(Me.MI_QuantityChars)
    Me.MI_Menu.Text = "&menu"
    '
    'MI_Send
    '
    Me.MI_Send.Text = "&send"
    '
    'MI_SMSText
    '
    Me.MI_SMSText.Text = "S M S &text "
    '
    'MI_ClearSMSText
    '
    Me.MI_ClearSMSText.Text = "cl&ear SMS text"
    '
    'MI_QuantityChars
    '
    Me.MI_QuantityChars.Text = "&quantity characters"
    '
    'SMSTextLabel
    '
    Me.SMSTextLabel.Location = New System.Drawing.Point(8, 32)
    Me.SMSTextLabel.Name = "SMSTextLabel"
    Me.SMSTextLabel.Size = New System.Drawing.Size(72, 16)
    Me.SMSTextLabel.Text = "S M S &text"
    '
    'SMSTextBox
    '
    Me.SMSTextBox.Location = New System.Drawing.Point(88, 32)
    Me.SMSTextBox.Name = "SMSTextBox"
    Me.SMSTextBox.Size = New System.Drawing.Size(192, 23)
    Me.SMSTextBox.TabIndex = 4
    '
    'SendenButton
    '
    Me.SendenButton.Location = New System.Drawing.Point(16, 88)
    Me.SendenButton.Name = "SendenButton"
    Me.SendenButton.Size = New System.Drawing.Size(104, 24)
    Me.SendenButton.TabIndex = 3
    Me.SendenButton.Text = "&send"
    '
    'CancelButton
    '
    Me.CancelButton.Location = New System.Drawing.Point(152, 88)
    Me.CancelButton.Name = "CancelButton"
    Me.CancelButton.Size = New System.Drawing.Size(104, 24)
    Me.CancelButton.TabIndex = 2
    Me.CancelButton.Text = "cancel"
    '
    'CharCounterLabel
    '
    Me.CharCounterLabel.Location = New System.Drawing.Point(8, 56)
    Me.CharCounterLabel.Name = "CharCounterLabel"
    Me.CharCounterLabel.Size = New System.Drawing.Size(120, 24)
    Me.CharCounterLabel.Text = "&quantity characters"
    '
    'CharCounterBox
    '
    Me.CharCounterBox.Location = New System.Drawing.Point(144, 56)
    Me.CharCounterBox.Name = "CharCounterBox"
    Me.CharCounterBox.ReadOnly = True
    Me.CharCounterBox.Size = New System.Drawing.Size(40, 23)
    Me.CharCounterBox.TabIndex = 0
    '
    'frmSendSMSWrite
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
    Me.ClientSize = New System.Drawing.Size(638, 455)
    Me.Controls.Add(Me.CharCounterBox)
    Me.Controls.Add(Me.CharCounterLabel)
    Me.Controls.Add(Me.CancelButton)
    Me.Controls.Add(Me.SendenButton)
    Me.Controls.Add(Me.SMSTextBox)
    Me.Controls.Add(Me.SMSTextLabel)
    Me.Menu = Me.MainMenu1
    Me.Name = "frmSendSMSWrite"
    Me.Text = "frmSendSMSWrite"
    Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
    Me.ResumeLayout(False)

  End Sub

#End Region
End Class
