Partial Class frmSendSMS

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Friend WithEvents PhoneNoLabel As System.Windows.Forms.Label
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents frmSendSMSMainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents TextBoxPhoneNo As Pronto.Controls.TextBox
    Friend WithEvents PhoneNoChoiceButton As System.Windows.Forms.Button
    Friend WithEvents MI_Menu As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Send As System.Windows.Forms.MenuItem
    Friend WithEvents MI_PhonenumberChoice As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Phonenumber As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ClearPhonenumber As System.Windows.Forms.MenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

        Me.PhoneNoLabel = New System.Windows.Forms.Label
        Me.OKButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.frmSendSMSMainMenu = New System.Windows.Forms.MainMenu
        Me.MI_Menu = New System.Windows.Forms.MenuItem
        Me.MI_Send = New System.Windows.Forms.MenuItem
        Me.MI_PhonenumberChoice = New System.Windows.Forms.MenuItem
        Me.MI_Phonenumber = New System.Windows.Forms.MenuItem
        Me.MI_ClearPhonenumber = New System.Windows.Forms.MenuItem
        Me.TextBoxPhoneNo = New Pronto.Controls.TextBox
        Me.PhoneNoChoiceButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'PhoneNoLabel
        '
        Me.PhoneNoLabel.Location = New System.Drawing.Point(16, 32)
        Me.PhoneNoLabel.Name = "PhoneNoLabel"
        Me.PhoneNoLabel.Size = New System.Drawing.Size(186, 16)
        Me.PhoneNoLabel.Text = "S M S to &phonenumber"
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(16, 128)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(74, 24)
        Me.OKButton.TabIndex = 3
        Me.OKButton.Text = "&send"
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(104, 128)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(112, 24)
        Me.CancelButton.TabIndex = 2
        Me.CancelButton.Text = "cancel"
        '
        'frmSendSMSMainMenu
        '
        Me.frmSendSMSMainMenu.MenuItems.Add(Me.MI_Menu)
        '
        'MI_Menu
        '
        Me.MI_Menu.MenuItems.Add(Me.MI_Send)
        Me.MI_Menu.MenuItems.Add(Me.MI_PhonenumberChoice)
        Me.MI_Menu.MenuItems.Add(Me.MI_Phonenumber)
        Me.MI_Menu.MenuItems.Add(Me.MI_ClearPhonenumber)
        Me.MI_Menu.Text = "&menu"
        '
        'MI_Send
        '
        Me.MI_Send.Text = "&send"
        '
        'MI_PhonenumberChoice
        '
        Me.MI_PhonenumberChoice.Text = "phonenumber select&ion ..."
        '
        'MI_Phonenumber
        '
        Me.MI_Phonenumber.Text = "&phonenumber"
        '
        'MI_ClearPhonenumber
        '
        Me.MI_ClearPhonenumber.Text = "cl&ear phonenumber"
        '
        'TextBoxPhoneNo
        '
        Me.TextBoxPhoneNo.Location = New System.Drawing.Point(16, 56)
        Me.TextBoxPhoneNo.Name = "TextBoxPhoneNo"
        Me.TextBoxPhoneNo.Size = New System.Drawing.Size(200, 23)
        Me.TextBoxPhoneNo.TabIndex = 1
        '
        'PhoneNoChoiceButton
        '
        Me.PhoneNoChoiceButton.Location = New System.Drawing.Point(16, 90)
        Me.PhoneNoChoiceButton.Name = "PhoneNoChoiceButton"
        Me.PhoneNoChoiceButton.Size = New System.Drawing.Size(200, 24)
        Me.PhoneNoChoiceButton.TabIndex = 0
        Me.PhoneNoChoiceButton.Text = "phonenumber select&ion"
        '
        'frmSendSMS
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.PhoneNoChoiceButton)
        Me.Controls.Add(Me.TextBoxPhoneNo)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.PhoneNoLabel)
        Me.Menu = Me.frmSendSMSMainMenu
        Me.Name = "frmSendSMS"
        Me.Text = "frmSendSMS"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
