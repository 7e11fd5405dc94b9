Partial Class frmSMS
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents SMSPhoneNoListBox As System.Windows.Forms.ListBox
    Friend WithEvents PhoneNoLabel As System.Windows.Forms.Label
    Friend WithEvents SMSTextLabel As System.Windows.Forms.Label
    Friend WithEvents SMSTextTextBox As Pronto.Controls.TextBox
    Friend WithEvents DateLabel As System.Windows.Forms.Label
    Friend WithEvents DateTextBox As Pronto.Controls.TextBox
    Friend WithEvents ClearButton As System.Windows.Forms.Button
    Friend WithEvents SendButton As System.Windows.Forms.Button
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents ShownStatusLabel As System.Windows.Forms.Label
    Friend WithEvents ShownStatusListBox As System.Windows.Forms.ListBox
    Friend WithEvents MI_Menu As System.Windows.Forms.MenuItem
    Friend WithEvents MI_SMSSendTo As System.Windows.Forms.MenuItem
    Friend WithEvents MI_SMSDelete As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Phonenumber As System.Windows.Forms.MenuItem
    Friend WithEvents MI_DetermineSenderUsingTheAddressbook As System.Windows.Forms.MenuItem
    Friend WithEvents MI_SMSText As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ClearSMSText As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Date As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Display As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NewSMSReadIn As System.Windows.Forms.MenuItem
    Friend WithEvents MI_CancelReadingSMS As System.Windows.Forms.MenuItem

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SMSPhoneNoListBox = New System.Windows.Forms.ListBox
        Me.PhoneNoLabel = New System.Windows.Forms.Label
        Me.SMSTextLabel = New System.Windows.Forms.Label
        Me.SMSTextTextBox = New Pronto.Controls.TextBox
        Me.DateLabel = New System.Windows.Forms.Label
        Me.DateTextBox = New Pronto.Controls.TextBox
        Me.ClearButton = New System.Windows.Forms.Button
        Me.SendButton = New System.Windows.Forms.Button
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MI_Menu = New System.Windows.Forms.MenuItem
        Me.MI_SMSSendTo = New System.Windows.Forms.MenuItem
        Me.MI_SMSDelete = New System.Windows.Forms.MenuItem
        Me.MI_Phonenumber = New System.Windows.Forms.MenuItem
        Me.MI_DetermineSenderUsingTheAddressbook = New System.Windows.Forms.MenuItem
        Me.MI_SMSText = New System.Windows.Forms.MenuItem
        Me.MI_ClearSMSText = New System.Windows.Forms.MenuItem
        Me.MI_Date = New System.Windows.Forms.MenuItem
        Me.MI_Display = New System.Windows.Forms.MenuItem
        Me.MI_NewSMSReadIn = New System.Windows.Forms.MenuItem
        Me.MI_CancelReadingSMS = New System.Windows.Forms.MenuItem
        Me.CancelButton = New System.Windows.Forms.Button
        Me.ShownStatusLabel = New System.Windows.Forms.Label
        Me.ShownStatusListBox = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'SMSPhoneNoListBox
        '
        Me.SMSPhoneNoListBox.Location = New System.Drawing.Point(112, 32)
        Me.SMSPhoneNoListBox.Name = "SMSPhoneNoListBox"
        Me.SMSPhoneNoListBox.Size = New System.Drawing.Size(168, 18)
        Me.SMSPhoneNoListBox.TabIndex = 10
        '
        'PhoneNoLabel
        '
        Me.PhoneNoLabel.Location = New System.Drawing.Point(8, 32)
        Me.PhoneNoLabel.Name = "PhoneNoLabel"
        Me.PhoneNoLabel.Size = New System.Drawing.Size(95, 16)
        Me.PhoneNoLabel.Text = "&phonenumber"
        '
        'SMSTextLabel
        '
        Me.SMSTextLabel.Location = New System.Drawing.Point(8, 64)
        Me.SMSTextLabel.Name = "SMSTextLabel"
        Me.SMSTextLabel.Size = New System.Drawing.Size(88, 24)
        Me.SMSTextLabel.Text = "S M S t&ext"
        '
        'SMSTextTextBox
        '
        Me.SMSTextTextBox.Location = New System.Drawing.Point(112, 64)
        Me.SMSTextTextBox.Name = "SMSTextTextBox"
        Me.SMSTextTextBox.Size = New System.Drawing.Size(168, 23)
        Me.SMSTextTextBox.TabIndex = 7
        '
        'DateLabel
        '
        Me.DateLabel.Location = New System.Drawing.Point(8, 96)
        Me.DateLabel.Name = "DateLabel"
        Me.DateLabel.Size = New System.Drawing.Size(88, 24)
        Me.DateLabel.Text = "&date"
        '
        'DateTextBox
        '
        Me.DateTextBox.Location = New System.Drawing.Point(112, 96)
        Me.DateTextBox.Name = "DateTextBox"
        Me.DateTextBox.ReadOnly = True
        Me.DateTextBox.Size = New System.Drawing.Size(168, 23)
        Me.DateTextBox.TabIndex = 5
        '
        'ClearButton
        '
        Me.ClearButton.Location = New System.Drawing.Point(8, 160)
        Me.ClearButton.Name = "ClearButton"
        Me.ClearButton.Size = New System.Drawing.Size(88, 24)
        Me.ClearButton.TabIndex = 4
        Me.ClearButton.Text = "de&lete"
        '
        'SendButton
        '
        Me.SendButton.Location = New System.Drawing.Point(104, 160)
        Me.SendButton.Name = "SendButton"
        Me.SendButton.Size = New System.Drawing.Size(88, 24)
        Me.SendButton.TabIndex = 3
        Me.SendButton.Text = "&send"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MI_Menu)
        '
        'MI_Menu
        '
        Me.MI_Menu.MenuItems.Add(Me.MI_SMSSendTo)
        Me.MI_Menu.MenuItems.Add(Me.MI_SMSDelete)
        Me.MI_Menu.MenuItems.Add(Me.MI_Phonenumber)
        Me.MI_Menu.MenuItems.Add(Me.MI_DetermineSenderUsingTheAddressbook)
        Me.MI_Menu.MenuItems.Add(Me.MI_SMSText)
        Me.MI_Menu.MenuItems.Add(Me.MI_ClearSMSText)
        Me.MI_Menu.MenuItems.Add(Me.MI_Date)
        Me.MI_Menu.MenuItems.Add(Me.MI_Display)
        Me.MI_Menu.MenuItems.Add(Me.MI_NewSMSReadIn)
        Me.MI_Menu.MenuItems.Add(Me.MI_CancelReadingSMS)
        Me.MI_Menu.Text = "&menu"
        '
        'MI_SMSSendTo
        '
        Me.MI_SMSSendTo.Text = "S M S &send to"
        '
        'MI_SMSDelete
        '
        Me.MI_SMSDelete.Text = "S M S de&lete"
        '
        'MI_Phonenumber
        '
        Me.MI_Phonenumber.Text = "&phonenumber"
        '
        'MI_DetermineSenderUsingTheAddressbook
        '
        Me.MI_DetermineSenderUsingTheAddressbook.Text = "determine se&nder using the addressbook"
        '
        'MI_SMSText
        '
        Me.MI_SMSText.Text = "S M S &text"
        '
        'MI_ClearSMSText
        '
        Me.MI_ClearSMSText.Text = "cl&ear S M S Text"
        '
        'MI_Date
        '
        Me.MI_Date.Text = "&date"
        '
        'MI_Display
        '
        Me.MI_Display.Text = "d&isplay"
        '
        'MI_NewSMSReadIn
        '
        Me.MI_NewSMSReadIn.Text = "ne&w S M S read in"
        '
        'MI_CancelReadingSMS
        '
        Me.MI_CancelReadingSMS.Text = "cancel &reading S M S"
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(200, 160)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(88, 24)
        Me.CancelButton.TabIndex = 2
        Me.CancelButton.Text = "cancel"
        '
        'ShownStatusLabel
        '
        Me.ShownStatusLabel.Location = New System.Drawing.Point(8, 128)
        Me.ShownStatusLabel.Name = "ShownStatusLabel"
        Me.ShownStatusLabel.Size = New System.Drawing.Size(88, 24)
        Me.ShownStatusLabel.Text = "D&isplay"
        '
        'ShownStatusListBox
        '
        Me.ShownStatusListBox.Location = New System.Drawing.Point(112, 128)
        Me.ShownStatusListBox.Name = "ShownStatusListBox"
        Me.ShownStatusListBox.Size = New System.Drawing.Size(168, 18)
        Me.ShownStatusListBox.TabIndex = 0
        '
        'frmSMS
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.ShownStatusListBox)
        Me.Controls.Add(Me.ShownStatusLabel)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.SendButton)
        Me.Controls.Add(Me.ClearButton)
        Me.Controls.Add(Me.DateTextBox)
        Me.Controls.Add(Me.DateLabel)
        Me.Controls.Add(Me.SMSTextTextBox)
        Me.Controls.Add(Me.SMSTextLabel)
        Me.Controls.Add(Me.PhoneNoLabel)
        Me.Controls.Add(Me.SMSPhoneNoListBox)
        Me.Menu = Me.MainMenu1
        Me.Name = "frmSMS"
        Me.Text = "frmSMS"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
