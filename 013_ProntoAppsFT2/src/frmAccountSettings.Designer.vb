<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAccountSettings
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
        Me.lblPOP = New System.Windows.Forms.Label
        Me.lblSMTPServer = New System.Windows.Forms.Label
        Me.lblUserName = New System.Windows.Forms.Label
        Me.lblPassword = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.txtPOPAddress = New Pronto.Controls.TextBox
        Me.txtSMTPAddress = New Pronto.Controls.TextBox
        Me.txtUserName = New Pronto.Controls.TextBox
        Me.txtPassword = New Pronto.Controls.TextBox
        Me.txtEmailAddress = New Pronto.Controls.TextBox
        Me.lblEmailAddress = New System.Windows.Forms.Label
        Me.lblAccountName = New System.Windows.Forms.Label
        Me.txtName = New Pronto.Controls.TextBox
        Me.chkDifferentUserAndPasswordForSMTP = New System.Windows.Forms.CheckBox
        Me.txtSMTPPassword = New Pronto.Controls.TextBox
        Me.txtSMTPUserName = New Pronto.Controls.TextBox
        Me.lblSMTPPassword = New System.Windows.Forms.Label
        Me.lblSMTPUserName = New System.Windows.Forms.Label
        Me.txtYourName = New Pronto.Controls.TextBox
        Me.lblYourName = New System.Windows.Forms.Label
        Me.chkLeaveMessagesOnTheServer = New System.Windows.Forms.CheckBox
        Me.txtPOPPort = New Pronto.Controls.TextBox
        Me.lblPopPort = New System.Windows.Forms.Label
        Me.txtSMTPPort = New Pronto.Controls.TextBox
        Me.lblSMTPPort = New System.Windows.Forms.Label
        Me.txtPasswordRepeat = New Pronto.Controls.TextBox
        Me.lblPasswordRepeat = New System.Windows.Forms.Label
        Me.txtSMTPPasswordRepeat = New Pronto.Controls.TextBox
        Me.lblSMTPPasswordRepeat = New System.Windows.Forms.Label
        Me.chkIncludeThisAccountWhenReceivingMessages = New System.Windows.Forms.CheckBox
        Me.chkIncludeThisAccountWhenSendingMessages = New System.Windows.Forms.CheckBox
        Me.chkUseImap = New System.Windows.Forms.CheckBox
        Me.chkUsePOP = New System.Windows.Forms.CheckBox
        Me.txtIMAPPort = New Pronto.Controls.TextBox
        Me.lblIMAPPort = New System.Windows.Forms.Label
        Me.txtIMAPAddress = New Pronto.Controls.TextBox
        Me.lblIMAPAddress = New System.Windows.Forms.Label
        Me.chkUseSSL = New System.Windows.Forms.CheckBox
        Me.btnAdvancedSettings = New System.Windows.Forms.Button
        Me.chkCheckForNewMessages = New System.Windows.Forms.CheckBox
        Me.lstCheckEveryNMinutes = New System.Windows.Forms.ListBox
        Me.lblCheckIntervalInMinutes = New System.Windows.Forms.Label
        Me.chkSMTPuseSSL = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'lblPOP
        '
        Me.lblPOP.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblPOP.Location = New System.Drawing.Point(3, 93)
        Me.lblPOP.Name = "lblPOP"
        Me.lblPOP.Size = New System.Drawing.Size(62, 19)
        Me.lblPOP.Text = "POP server:"
        '
        'lblSMTPServer
        '
        Me.lblSMTPServer.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSMTPServer.Location = New System.Drawing.Point(2, 117)
        Me.lblSMTPServer.Name = "lblSMTPServer"
        Me.lblSMTPServer.Size = New System.Drawing.Size(72, 20)
        Me.lblSMTPServer.Text = "SMTP Server:"
        '
        'lblUserName
        '
        Me.lblUserName.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblUserName.Location = New System.Drawing.Point(-1, 138)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(76, 20)
        Me.lblUserName.Text = "User name:"
        '
        'lblPassword
        '
        Me.lblPassword.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblPassword.Location = New System.Drawing.Point(168, 141)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(60, 20)
        Me.lblPassword.Text = "Password:"
        '
        'btnOK
        '
        Me.btnOK.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnOK.Location = New System.Drawing.Point(168, 338)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(42, 16)
        Me.btnOK.TabIndex = 26
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnCancel.Location = New System.Drawing.Point(216, 339)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(54, 16)
        Me.btnCancel.TabIndex = 27
        Me.btnCancel.Text = "Cancel"
        '
        'txtPOPAddress
        '
        Me.txtPOPAddress.Enabled = False
        Me.txtPOPAddress.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtPOPAddress.Location = New System.Drawing.Point(62, 93)
        Me.txtPOPAddress.Name = "txtPOPAddress"
        Me.txtPOPAddress.Size = New System.Drawing.Size(123, 18)
        Me.txtPOPAddress.TabIndex = 8
        '
        'txtSMTPAddress
        '
        Me.txtSMTPAddress.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtSMTPAddress.Location = New System.Drawing.Point(62, 117)
        Me.txtSMTPAddress.Name = "txtSMTPAddress"
        Me.txtSMTPAddress.Size = New System.Drawing.Size(123, 18)
        Me.txtSMTPAddress.TabIndex = 10
        '
        'txtUserName
        '
        Me.txtUserName.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtUserName.Location = New System.Drawing.Point(61, 138)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(92, 18)
        Me.txtUserName.TabIndex = 13
        '
        'txtPassword
        '
        Me.txtPassword.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtPassword.Location = New System.Drawing.Point(222, 143)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(75, 18)
        Me.txtPassword.TabIndex = 14
        '
        'txtEmailAddress
        '
        Me.txtEmailAddress.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtEmailAddress.Location = New System.Drawing.Point(79, 27)
        Me.txtEmailAddress.Name = "txtEmailAddress"
        Me.txtEmailAddress.Size = New System.Drawing.Size(222, 18)
        Me.txtEmailAddress.TabIndex = 2
        '
        'lblEmailAddress
        '
        Me.lblEmailAddress.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblEmailAddress.Location = New System.Drawing.Point(6, 26)
        Me.lblEmailAddress.Name = "lblEmailAddress"
        Me.lblEmailAddress.Size = New System.Drawing.Size(75, 15)
        Me.lblEmailAddress.Text = "Email address:"
        '
        'lblAccountName
        '
        Me.lblAccountName.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblAccountName.Location = New System.Drawing.Point(6, 3)
        Me.lblAccountName.Name = "lblAccountName"
        Me.lblAccountName.Size = New System.Drawing.Size(43, 19)
        Me.lblAccountName.Text = "Account Name:"
        '
        'txtName
        '
        Me.txtName.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtName.Location = New System.Drawing.Point(43, 3)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(94, 18)
        Me.txtName.TabIndex = 0
        '
        'chkDifferentUserAndPasswordForSMTP
        '
        Me.chkDifferentUserAndPasswordForSMTP.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkDifferentUserAndPasswordForSMTP.Location = New System.Drawing.Point(-1, 179)
        Me.chkDifferentUserAndPasswordForSMTP.Name = "chkDifferentUserAndPasswordForSMTP"
        Me.chkDifferentUserAndPasswordForSMTP.Size = New System.Drawing.Size(186, 18)
        Me.chkDifferentUserAndPasswordForSMTP.TabIndex = 16
        Me.chkDifferentUserAndPasswordForSMTP.Text = "Different SMTP user and password"
        '
        'txtSMTPPassword
        '
        Me.txtSMTPPassword.Enabled = False
        Me.txtSMTPPassword.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtSMTPPassword.Location = New System.Drawing.Point(222, 201)
        Me.txtSMTPPassword.Name = "txtSMTPPassword"
        Me.txtSMTPPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSMTPPassword.Size = New System.Drawing.Size(75, 18)
        Me.txtSMTPPassword.TabIndex = 18
        '
        'txtSMTPUserName
        '
        Me.txtSMTPUserName.Enabled = False
        Me.txtSMTPUserName.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtSMTPUserName.Location = New System.Drawing.Point(81, 198)
        Me.txtSMTPUserName.Name = "txtSMTPUserName"
        Me.txtSMTPUserName.Size = New System.Drawing.Size(75, 18)
        Me.txtSMTPUserName.TabIndex = 17
        '
        'lblSMTPPassword
        '
        Me.lblSMTPPassword.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSMTPPassword.Location = New System.Drawing.Point(184, 201)
        Me.lblSMTPPassword.Name = "lblSMTPPassword"
        Me.lblSMTPPassword.Size = New System.Drawing.Size(44, 20)
        Me.lblSMTPPassword.Text = "SMTP password:"
        '
        'lblSMTPUserName
        '
        Me.lblSMTPUserName.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSMTPUserName.Location = New System.Drawing.Point(2, 198)
        Me.lblSMTPUserName.Name = "lblSMTPUserName"
        Me.lblSMTPUserName.Size = New System.Drawing.Size(94, 20)
        Me.lblSMTPUserName.Text = "SMTP user name:"
        '
        'txtYourName
        '
        Me.txtYourName.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtYourName.Location = New System.Drawing.Point(180, 6)
        Me.txtYourName.Name = "txtYourName"
        Me.txtYourName.Size = New System.Drawing.Size(121, 18)
        Me.txtYourName.TabIndex = 1
        '
        'lblYourName
        '
        Me.lblYourName.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblYourName.Location = New System.Drawing.Point(140, 6)
        Me.lblYourName.Name = "lblYourName"
        Me.lblYourName.Size = New System.Drawing.Size(92, 19)
        Me.lblYourName.Text = "Your Name:"
        '
        'chkLeaveMessagesOnTheServer
        '
        Me.chkLeaveMessagesOnTheServer.Enabled = False
        Me.chkLeaveMessagesOnTheServer.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkLeaveMessagesOnTheServer.Location = New System.Drawing.Point(-4, 309)
        Me.chkLeaveMessagesOnTheServer.Name = "chkLeaveMessagesOnTheServer"
        Me.chkLeaveMessagesOnTheServer.Size = New System.Drawing.Size(203, 25)
        Me.chkLeaveMessagesOnTheServer.TabIndex = 24
        Me.chkLeaveMessagesOnTheServer.Text = "Leave received messages on the server"
        '
        'txtPOPPort
        '
        Me.txtPOPPort.Enabled = False
        Me.txtPOPPort.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtPOPPort.Location = New System.Drawing.Point(257, 98)
        Me.txtPOPPort.Name = "txtPOPPort"
        Me.txtPOPPort.Size = New System.Drawing.Size(40, 18)
        Me.txtPOPPort.TabIndex = 9
        Me.txtPOPPort.Text = "110"
        '
        'lblPopPort
        '
        Me.lblPopPort.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblPopPort.Location = New System.Drawing.Point(214, 98)
        Me.lblPopPort.Name = "lblPopPort"
        Me.lblPopPort.Size = New System.Drawing.Size(51, 19)
        Me.lblPopPort.Text = "POP port:"
        '
        'txtSMTPPort
        '
        Me.txtSMTPPort.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtSMTPPort.Location = New System.Drawing.Point(289, 121)
        Me.txtSMTPPort.Name = "txtSMTPPort"
        Me.txtSMTPPort.Size = New System.Drawing.Size(40, 18)
        Me.txtSMTPPort.TabIndex = 12
        Me.txtSMTPPort.Text = "25"
        '
        'lblSMTPPort
        '
        Me.lblSMTPPort.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSMTPPort.Location = New System.Drawing.Point(243, 121)
        Me.lblSMTPPort.Name = "lblSMTPPort"
        Me.lblSMTPPort.Size = New System.Drawing.Size(58, 19)
        Me.lblSMTPPort.Text = "SMTP port:"
        '
        'txtPasswordRepeat
        '
        Me.txtPasswordRepeat.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtPasswordRepeat.Location = New System.Drawing.Point(222, 164)
        Me.txtPasswordRepeat.Name = "txtPasswordRepeat"
        Me.txtPasswordRepeat.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPasswordRepeat.Size = New System.Drawing.Size(75, 18)
        Me.txtPasswordRepeat.TabIndex = 15
        '
        'lblPasswordRepeat
        '
        Me.lblPasswordRepeat.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblPasswordRepeat.Location = New System.Drawing.Point(168, 162)
        Me.lblPasswordRepeat.Name = "lblPasswordRepeat"
        Me.lblPasswordRepeat.Size = New System.Drawing.Size(60, 20)
        Me.lblPasswordRepeat.Text = "Password repeat:"
        '
        'txtSMTPPasswordRepeat
        '
        Me.txtSMTPPasswordRepeat.Enabled = False
        Me.txtSMTPPasswordRepeat.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtSMTPPasswordRepeat.Location = New System.Drawing.Point(222, 223)
        Me.txtSMTPPasswordRepeat.Name = "txtSMTPPasswordRepeat"
        Me.txtSMTPPasswordRepeat.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSMTPPasswordRepeat.Size = New System.Drawing.Size(75, 18)
        Me.txtSMTPPasswordRepeat.TabIndex = 19
        '
        'lblSMTPPasswordRepeat
        '
        Me.lblSMTPPasswordRepeat.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblSMTPPasswordRepeat.Location = New System.Drawing.Point(178, 219)
        Me.lblSMTPPasswordRepeat.Name = "lblSMTPPasswordRepeat"
        Me.lblSMTPPasswordRepeat.Size = New System.Drawing.Size(44, 20)
        Me.lblSMTPPasswordRepeat.Text = "SMTP password repeat:"
        '
        'chkIncludeThisAccountWhenReceivingMessages
        '
        Me.chkIncludeThisAccountWhenReceivingMessages.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkIncludeThisAccountWhenReceivingMessages.Location = New System.Drawing.Point(-4, 258)
        Me.chkIncludeThisAccountWhenReceivingMessages.Name = "chkIncludeThisAccountWhenReceivingMessages"
        Me.chkIncludeThisAccountWhenReceivingMessages.Size = New System.Drawing.Size(226, 25)
        Me.chkIncludeThisAccountWhenReceivingMessages.TabIndex = 21
        Me.chkIncludeThisAccountWhenReceivingMessages.Text = "Include this account when receiving messages"
        '
        'chkIncludeThisAccountWhenSendingMessages
        '
        Me.chkIncludeThisAccountWhenSendingMessages.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkIncludeThisAccountWhenSendingMessages.Location = New System.Drawing.Point(-4, 239)
        Me.chkIncludeThisAccountWhenSendingMessages.Name = "chkIncludeThisAccountWhenSendingMessages"
        Me.chkIncludeThisAccountWhenSendingMessages.Size = New System.Drawing.Size(226, 25)
        Me.chkIncludeThisAccountWhenSendingMessages.TabIndex = 20
        Me.chkIncludeThisAccountWhenSendingMessages.Text = "Include this account when sending messages"
        '
        'chkUseImap
        '
        Me.chkUseImap.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkUseImap.Location = New System.Drawing.Point(6, 51)
        Me.chkUseImap.Name = "chkUseImap"
        Me.chkUseImap.Size = New System.Drawing.Size(86, 13)
        Me.chkUseImap.TabIndex = 3
        Me.chkUseImap.Text = "Use IMAP"
        '
        'chkUsePOP
        '
        Me.chkUsePOP.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkUsePOP.Location = New System.Drawing.Point(99, 51)
        Me.chkUsePOP.Name = "chkUsePOP"
        Me.chkUsePOP.Size = New System.Drawing.Size(86, 13)
        Me.chkUsePOP.TabIndex = 4
        Me.chkUsePOP.Text = "Use POP"
        '
        'txtIMAPPort
        '
        Me.txtIMAPPort.Enabled = False
        Me.txtIMAPPort.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtIMAPPort.Location = New System.Drawing.Point(291, 74)
        Me.txtIMAPPort.Name = "txtIMAPPort"
        Me.txtIMAPPort.Size = New System.Drawing.Size(40, 18)
        Me.txtIMAPPort.TabIndex = 7
        Me.txtIMAPPort.Text = "143"
        '
        'lblIMAPPort
        '
        Me.lblIMAPPort.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblIMAPPort.Location = New System.Drawing.Point(245, 74)
        Me.lblIMAPPort.Name = "lblIMAPPort"
        Me.lblIMAPPort.Size = New System.Drawing.Size(51, 19)
        Me.lblIMAPPort.Text = "IMAP port:"
        '
        'txtIMAPAddress
        '
        Me.txtIMAPAddress.Enabled = False
        Me.txtIMAPAddress.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.txtIMAPAddress.Location = New System.Drawing.Point(62, 70)
        Me.txtIMAPAddress.Name = "txtIMAPAddress"
        Me.txtIMAPAddress.Size = New System.Drawing.Size(123, 18)
        Me.txtIMAPAddress.TabIndex = 5
        '
        'lblIMAPAddress
        '
        Me.lblIMAPAddress.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblIMAPAddress.Location = New System.Drawing.Point(3, 70)
        Me.lblIMAPAddress.Name = "lblIMAPAddress"
        Me.lblIMAPAddress.Size = New System.Drawing.Size(62, 19)
        Me.lblIMAPAddress.Text = "IMAP server:"
        '
        'chkUseSSL
        '
        Me.chkUseSSL.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkUseSSL.Location = New System.Drawing.Point(188, 70)
        Me.chkUseSSL.Name = "chkUseSSL"
        Me.chkUseSSL.Size = New System.Drawing.Size(55, 22)
        Me.chkUseSSL.TabIndex = 6
        Me.chkUseSSL.Text = "Secure"
        '
        'btnAdvancedSettings
        '
        Me.btnAdvancedSettings.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.btnAdvancedSettings.Location = New System.Drawing.Point(7, 336)
        Me.btnAdvancedSettings.Name = "btnAdvancedSettings"
        Me.btnAdvancedSettings.Size = New System.Drawing.Size(112, 16)
        Me.btnAdvancedSettings.TabIndex = 25
        Me.btnAdvancedSettings.Text = "Advanced IMAP settings"
        '
        'chkCheckForNewMessages
        '
        Me.chkCheckForNewMessages.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkCheckForNewMessages.Location = New System.Drawing.Point(-4, 278)
        Me.chkCheckForNewMessages.Name = "chkCheckForNewMessages"
        Me.chkCheckForNewMessages.Size = New System.Drawing.Size(141, 25)
        Me.chkCheckForNewMessages.TabIndex = 22
        Me.chkCheckForNewMessages.Text = "Check for new messages"
        '
        'lstCheckEveryNMinutes
        '
        Me.lstCheckEveryNMinutes.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lstCheckEveryNMinutes.Items.Add("5")
        Me.lstCheckEveryNMinutes.Items.Add("10")
        Me.lstCheckEveryNMinutes.Items.Add("15")
        Me.lstCheckEveryNMinutes.Items.Add("20")
        Me.lstCheckEveryNMinutes.Items.Add("25")
        Me.lstCheckEveryNMinutes.Items.Add("30")
        Me.lstCheckEveryNMinutes.Location = New System.Drawing.Point(166, 300)
        Me.lstCheckEveryNMinutes.Name = "lstCheckEveryNMinutes"
        Me.lstCheckEveryNMinutes.Size = New System.Drawing.Size(74, 13)
        Me.lstCheckEveryNMinutes.TabIndex = 23
        '
        'lblCheckIntervalInMinutes
        '
        Me.lblCheckIntervalInMinutes.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.lblCheckIntervalInMinutes.Location = New System.Drawing.Point(58, 295)
        Me.lblCheckIntervalInMinutes.Name = "lblCheckIntervalInMinutes"
        Me.lblCheckIntervalInMinutes.Size = New System.Drawing.Size(114, 18)
        Me.lblCheckIntervalInMinutes.Text = "Check interval in minutes"
        '
        'chkSMTPuseSSL
        '
        Me.chkSMTPuseSSL.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular)
        Me.chkSMTPuseSSL.Location = New System.Drawing.Point(187, 118)
        Me.chkSMTPuseSSL.Name = "chkSMTPuseSSL"
        Me.chkSMTPuseSSL.Size = New System.Drawing.Size(55, 22)
        Me.chkSMTPuseSSL.TabIndex = 11
        Me.chkSMTPuseSSL.Text = "Secure"
        '
        'frmAccountSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(338, 362)
        Me.ControlBox = False
        Me.Controls.Add(Me.chkSMTPuseSSL)
        Me.Controls.Add(Me.lblCheckIntervalInMinutes)
        Me.Controls.Add(Me.lstCheckEveryNMinutes)
        Me.Controls.Add(Me.chkCheckForNewMessages)
        Me.Controls.Add(Me.btnAdvancedSettings)
        Me.Controls.Add(Me.chkUseSSL)
        Me.Controls.Add(Me.txtIMAPPort)
        Me.Controls.Add(Me.lblIMAPPort)
        Me.Controls.Add(Me.txtIMAPAddress)
        Me.Controls.Add(Me.lblIMAPAddress)
        Me.Controls.Add(Me.chkUsePOP)
        Me.Controls.Add(Me.chkUseImap)
        Me.Controls.Add(Me.chkIncludeThisAccountWhenSendingMessages)
        Me.Controls.Add(Me.chkIncludeThisAccountWhenReceivingMessages)
        Me.Controls.Add(Me.txtSMTPPasswordRepeat)
        Me.Controls.Add(Me.lblSMTPPasswordRepeat)
        Me.Controls.Add(Me.txtPasswordRepeat)
        Me.Controls.Add(Me.lblPasswordRepeat)
        Me.Controls.Add(Me.txtSMTPPort)
        Me.Controls.Add(Me.lblSMTPPort)
        Me.Controls.Add(Me.txtPOPPort)
        Me.Controls.Add(Me.lblPopPort)
        Me.Controls.Add(Me.chkLeaveMessagesOnTheServer)
        Me.Controls.Add(Me.txtYourName)
        Me.Controls.Add(Me.lblYourName)
        Me.Controls.Add(Me.txtSMTPPassword)
        Me.Controls.Add(Me.txtSMTPUserName)
        Me.Controls.Add(Me.lblSMTPPassword)
        Me.Controls.Add(Me.lblSMTPUserName)
        Me.Controls.Add(Me.chkDifferentUserAndPasswordForSMTP)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblAccountName)
        Me.Controls.Add(Me.txtEmailAddress)
        Me.Controls.Add(Me.lblEmailAddress)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.txtSMTPAddress)
        Me.Controls.Add(Me.txtPOPAddress)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.lblSMTPServer)
        Me.Controls.Add(Me.lblPOP)
        Me.Name = "frmAccountSettings"
        Me.Text = "Account settings"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblPOP As System.Windows.Forms.Label
    Friend WithEvents lblSMTPServer As System.Windows.Forms.Label
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents txtPOPAddress As Pronto.Controls.TextBox
    Friend WithEvents txtSMTPAddress As Pronto.Controls.TextBox
    Friend WithEvents txtUserName As Pronto.Controls.TextBox
    Friend WithEvents txtPassword As Pronto.Controls.TextBox
    Friend WithEvents txtEmailAddress As Pronto.Controls.TextBox
    Friend WithEvents lblEmailAddress As System.Windows.Forms.Label
    Friend WithEvents lblAccountName As System.Windows.Forms.Label
    Friend WithEvents txtName As Pronto.Controls.TextBox
    Friend WithEvents chkDifferentUserAndPasswordForSMTP As System.Windows.Forms.CheckBox
    Friend WithEvents txtSMTPPassword As Pronto.Controls.TextBox
    Friend WithEvents txtSMTPUserName As Pronto.Controls.TextBox
    Friend WithEvents lblSMTPPassword As System.Windows.Forms.Label
    Friend WithEvents lblSMTPUserName As System.Windows.Forms.Label
    Friend WithEvents txtYourName As Pronto.Controls.TextBox
    Friend WithEvents lblYourName As System.Windows.Forms.Label
    Friend WithEvents chkLeaveMessagesOnTheServer As System.Windows.Forms.CheckBox
    Friend WithEvents txtPOPPort As Pronto.Controls.TextBox
    Friend WithEvents lblPopPort As System.Windows.Forms.Label
    Friend WithEvents txtSMTPPort As Pronto.Controls.TextBox
    Friend WithEvents lblSMTPPort As System.Windows.Forms.Label
    Friend WithEvents txtPasswordRepeat As Pronto.Controls.TextBox
    Friend WithEvents lblPasswordRepeat As System.Windows.Forms.Label
    Friend WithEvents txtSMTPPasswordRepeat As Pronto.Controls.TextBox
    Friend WithEvents lblSMTPPasswordRepeat As System.Windows.Forms.Label
    Friend WithEvents chkIncludeThisAccountWhenReceivingMessages As System.Windows.Forms.CheckBox
    Friend WithEvents chkIncludeThisAccountWhenSendingMessages As System.Windows.Forms.CheckBox
    Friend WithEvents chkUseImap As System.Windows.Forms.CheckBox
    Friend WithEvents chkUsePOP As System.Windows.Forms.CheckBox
    Friend WithEvents txtIMAPPort As Pronto.Controls.TextBox
    Friend WithEvents lblIMAPPort As System.Windows.Forms.Label
    Friend WithEvents txtIMAPAddress As Pronto.Controls.TextBox
    Friend WithEvents lblIMAPAddress As System.Windows.Forms.Label
    Friend WithEvents chkUseSSL As System.Windows.Forms.CheckBox
    Friend WithEvents btnAdvancedSettings As System.Windows.Forms.Button
    Friend WithEvents chkCheckForNewMessages As System.Windows.Forms.CheckBox
    Friend WithEvents lstCheckEveryNMinutes As System.Windows.Forms.ListBox
    Friend WithEvents lblCheckIntervalInMinutes As System.Windows.Forms.Label
    Friend WithEvents chkSMTPuseSSL As System.Windows.Forms.CheckBox
End Class
