Partial Class AppPhone
    Inherits System.Windows.Forms.Form

    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents HangUpButton As System.Windows.Forms.Button
    Friend WithEvents StatusLabel As System.Windows.Forms.Label
    Friend WithEvents SettingButton As System.Windows.Forms.Button
    Friend WithEvents SMSSendButton As System.Windows.Forms.Button
    Friend WithEvents AnswerButton As System.Windows.Forms.Button
    Friend WithEvents frmAppPhoneMainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents PortSwitchButton As System.Windows.Forms.Button
    Friend WithEvents PhoneConnectionTimer As System.Windows.Forms.Timer
    Friend WithEvents ATCommandTimeoutTimer As System.Windows.Forms.Timer
    Friend WithEvents SMSReadButton As System.Windows.Forms.Button
    Friend WithEvents CallButton As System.Windows.Forms.Button
    Friend WithEvents StatusTextBox As Pronto.Controls.TextBox
    Friend WithEvents InfoListBox As System.Windows.Forms.ListBox
    Friend WithEvents PhoneComPollingTimer As System.Windows.Forms.Timer
    Friend WithEvents MI_menu As System.Windows.Forms.MenuItem
    Friend WithEvents MI_hangUp As System.Windows.Forms.MenuItem
    Friend WithEvents MI_AnswerCall As System.Windows.Forms.MenuItem
    Friend WithEvents MI_MakeCall As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ConnectDisconnect As System.Windows.Forms.MenuItem
    Friend WithEvents MI_SendSMS As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ReadSMS As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ShowReadSMSDialog As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Settings As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Info As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Status As System.Windows.Forms.MenuItem

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.InfoLabel = New System.Windows.Forms.Label()
        Me.StatusLabel = New System.Windows.Forms.Label()
        Me.SettingButton = New System.Windows.Forms.Button()
        Me.SMSSendButton = New System.Windows.Forms.Button()
        Me.AnswerButton = New System.Windows.Forms.Button()
        Me.HangUpButton = New System.Windows.Forms.Button()
        Me.frmAppPhoneMainMenu = New System.Windows.Forms.MainMenu()
        Me.MI_menu = New System.Windows.Forms.MenuItem()
        Me.MI_hangUp = New System.Windows.Forms.MenuItem()
        Me.MI_AnswerCall = New System.Windows.Forms.MenuItem()
        Me.MI_MakeCall = New System.Windows.Forms.MenuItem()
        Me.MI_ConnectDisconnect = New System.Windows.Forms.MenuItem()
        Me.MI_SendSMS = New System.Windows.Forms.MenuItem()
        Me.MI_ReadSMS = New System.Windows.Forms.MenuItem()
        Me.MI_ShowReadSMSDialog = New System.Windows.Forms.MenuItem()
        Me.MI_Settings = New System.Windows.Forms.MenuItem()
        Me.MI_Info = New System.Windows.Forms.MenuItem()
        Me.MI_Status = New System.Windows.Forms.MenuItem()
        Me.PortSwitchButton = New System.Windows.Forms.Button()
        Me.PhoneConnectionTimer = New System.Windows.Forms.Timer()
        Me.ATCommandTimeoutTimer = New System.Windows.Forms.Timer()
        Me.SMSReadButton = New System.Windows.Forms.Button()
        Me.CallButton = New System.Windows.Forms.Button()
        Me.StatusTextBox = New Pronto.Controls.TextBox()
        Me.InfoListBox = New System.Windows.Forms.ListBox()
        Me.PhoneComPollingTimer = New System.Windows.Forms.Timer()
        Me.SuspendLayout()
        '
        'InfoLabel
        '
        Me.InfoLabel.Location = New System.Drawing.Point(3, 24)
        Me.InfoLabel.Name = "InfoLabel"
        Me.InfoLabel.Size = New System.Drawing.Size(48, 16)
        Me.InfoLabel.Text = "&info"
        '
        'StatusLabel
        '
        Me.StatusLabel.Location = New System.Drawing.Point(8, 76)
        Me.StatusLabel.Name = "StatusLabel"
        Me.StatusLabel.Size = New System.Drawing.Size(56, 16)
        Me.StatusLabel.Text = "stat&us"
        '
        'SettingButton
        '
        Me.SettingButton.Location = New System.Drawing.Point(200, 46)
        Me.SettingButton.Name = "SettingButton"
        Me.SettingButton.Size = New System.Drawing.Size(98, 24)
        Me.SettingButton.TabIndex = 8
        Me.SettingButton.Text = "s&ettings ..."
        '
        'SMSSendButton
        '
        Me.SMSSendButton.Location = New System.Drawing.Point(3, 126)
        Me.SMSSendButton.Name = "SMSSendButton"
        Me.SMSSendButton.Size = New System.Drawing.Size(120, 20)
        Me.SMSSendButton.TabIndex = 7
        Me.SMSSendButton.Text = "&send S M S  ..."
        '
        'AnswerButton
        '
        Me.AnswerButton.Location = New System.Drawing.Point(3, 152)
        Me.AnswerButton.Name = "AnswerButton"
        Me.AnswerButton.Size = New System.Drawing.Size(120, 20)
        Me.AnswerButton.TabIndex = 6
        Me.AnswerButton.Text = "answer call"
        '
        'HangUpButton
        '
        Me.HangUpButton.Location = New System.Drawing.Point(140, 152)
        Me.HangUpButton.Name = "HangUpButton"
        Me.HangUpButton.Size = New System.Drawing.Size(120, 20)
        Me.HangUpButton.TabIndex = 5
        Me.HangUpButton.Text = "hang up"
        '
        'frmAppPhoneMainMenu
        '
        Me.frmAppPhoneMainMenu.MenuItems.Add(Me.MI_menu)
        '
        'MI_menu
        '
        Me.MI_menu.MenuItems.Add(Me.MI_hangUp)
        Me.MI_menu.MenuItems.Add(Me.MI_AnswerCall)
        Me.MI_menu.MenuItems.Add(Me.MI_MakeCall)
        Me.MI_menu.MenuItems.Add(Me.MI_ConnectDisconnect)
        Me.MI_menu.MenuItems.Add(Me.MI_SendSMS)
        Me.MI_menu.MenuItems.Add(Me.MI_ReadSMS)
        Me.MI_menu.MenuItems.Add(Me.MI_ShowReadSMSDialog)
        Me.MI_menu.MenuItems.Add(Me.MI_Settings)
        Me.MI_menu.MenuItems.Add(Me.MI_Info)
        Me.MI_menu.MenuItems.Add(Me.MI_Status)
        Me.MI_menu.Text = "&menu"
        '
        'MI_hangUp
        '
        Me.MI_hangUp.Text = "hang up B7"
        '
        'MI_AnswerCall
        '
        Me.MI_AnswerCall.Text = "answer call B8"
        '
        'MI_MakeCall
        '
        Me.MI_MakeCall.Text = "make ca&ll ..."
        '
        'MI_ConnectDisconnect
        '
        Me.MI_ConnectDisconnect.Text = "co&nnect / disconnect"
        '
        'MI_SendSMS
        '
        Me.MI_SendSMS.Text = "&send S M S  ..."
        '
        'MI_ReadSMS
        '
        Me.MI_ReadSMS.Text = "&read S M S ..."
        '
        'MI_ShowReadSMSDialog
        '
        Me.MI_ShowReadSMSDialog.Text = "show rea&d S M S Dialog ... "
        '
        'MI_Settings
        '
        Me.MI_Settings.Text = "s&ettings ..."
        '
        'MI_Info
        '
        Me.MI_Info.Text = "&info"
        '
        'MI_Status
        '
        Me.MI_Status.Text = "stat&us"
        '
        'PortSwitchButton
        '
        Me.PortSwitchButton.Location = New System.Drawing.Point(8, 46)
        Me.PortSwitchButton.Name = "PortSwitchButton"
        Me.PortSwitchButton.Size = New System.Drawing.Size(176, 24)
        Me.PortSwitchButton.TabIndex = 4
        Me.PortSwitchButton.Text = "disco&nnect"
        '
        'PhoneConnectionTimer
        '
        Me.PhoneConnectionTimer.Interval = 9900
        '
        'ATCommandTimeoutTimer
        '
        Me.ATCommandTimeoutTimer.Interval = 200
        '
        'SMSReadButton
        '
        Me.SMSReadButton.Location = New System.Drawing.Point(140, 126)
        Me.SMSReadButton.Name = "SMSReadButton"
        Me.SMSReadButton.Size = New System.Drawing.Size(120, 20)
        Me.SMSReadButton.TabIndex = 3
        Me.SMSReadButton.Text = "&read S M S  ..."
        '
        'CallButton
        '
        Me.CallButton.Location = New System.Drawing.Point(3, 100)
        Me.CallButton.Name = "CallButton"
        Me.CallButton.Size = New System.Drawing.Size(120, 20)
        Me.CallButton.TabIndex = 2
        Me.CallButton.Text = "ca&ll ..."
        '
        'StatusTextBox
        '
        Me.StatusTextBox.Location = New System.Drawing.Point(72, 76)
        Me.StatusTextBox.Name = "StatusTextBox"
        Me.StatusTextBox.ReadOnly = True
        Me.StatusTextBox.Size = New System.Drawing.Size(216, 23)
        Me.StatusTextBox.TabIndex = 1
        '
        'InfoListBox
        '
        Me.InfoListBox.Location = New System.Drawing.Point(64, 24)
        Me.InfoListBox.Name = "InfoListBox"
        Me.InfoListBox.Size = New System.Drawing.Size(244, 18)
        Me.InfoListBox.TabIndex = 0
        '
        'PhoneComPollingTimer
        '
        Me.PhoneComPollingTimer.Interval = 200
        '
        'AppPhone
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.InfoListBox)
        Me.Controls.Add(Me.StatusTextBox)
        Me.Controls.Add(Me.CallButton)
        Me.Controls.Add(Me.SMSReadButton)
        Me.Controls.Add(Me.PortSwitchButton)
        Me.Controls.Add(Me.HangUpButton)
        Me.Controls.Add(Me.AnswerButton)
        Me.Controls.Add(Me.SMSSendButton)
        Me.Controls.Add(Me.SettingButton)
        Me.Controls.Add(Me.StatusLabel)
        Me.Controls.Add(Me.InfoLabel)
        Me.Menu = Me.frmAppPhoneMainMenu
        Me.Name = "AppPhone"
        Me.Text = "AppPhone"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
