Partial Public Class frmAppPhoneConfig
    Inherits System.Windows.Forms.Form

    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents AutoForegroundOnEventCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents PhoneNoToNameCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents frmAppPhoneConfigMainMenu As System.Windows.Forms.MainMenu
    Friend WithEvents PhoneNoToNameListBox As System.Windows.Forms.ListBox
    Friend WithEvents ProfilLabel As System.Windows.Forms.Label
    Friend WithEvents ProfilListBox As System.Windows.Forms.ListBox
    Friend WithEvents MI_Menu As System.Windows.Forms.MenuItem
    Friend WithEvents MI_SetToForegroundIfCall As System.Windows.Forms.MenuItem
    Friend WithEvents MI_DetermineCallerUsingAdressbook As System.Windows.Forms.MenuItem
    Friend WithEvents MI_PartnerProfile As System.Windows.Forms.MenuItem

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.AutoForegroundOnEventCheckBox = New System.Windows.Forms.CheckBox()
        Me.PhoneNoToNameCheckBox = New System.Windows.Forms.CheckBox()
        Me.frmAppPhoneConfigMainMenu = New System.Windows.Forms.MainMenu()
        Me.MI_Menu = New System.Windows.Forms.MenuItem()
        Me.MI_SetToForegroundIfCall = New System.Windows.Forms.MenuItem()
        Me.MI_DetermineCallerUsingAdressbook = New System.Windows.Forms.MenuItem()
        Me.MI_PartnerProfile = New System.Windows.Forms.MenuItem()
        Me.PhoneNoToNameListBox = New System.Windows.Forms.ListBox()
        Me.ProfilLabel = New System.Windows.Forms.Label()
        Me.ProfilListBox = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(8, 120)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(74, 24)
        Me.OKButton.TabIndex = 6
        Me.OKButton.Text = "ok"
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(96, 120)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(74, 24)
        Me.CancelButton.TabIndex = 5
        Me.CancelButton.Text = "Cancel"
        '
        'AutoForegroundOnEventCheckBox
        '
        Me.AutoForegroundOnEventCheckBox.Location = New System.Drawing.Point(0, 56)
        Me.AutoForegroundOnEventCheckBox.Name = "AutoForegroundOnEventCheckBox"
        Me.AutoForegroundOnEventCheckBox.Size = New System.Drawing.Size(272, 24)
        Me.AutoForegroundOnEventCheckBox.TabIndex = 4
        Me.AutoForegroundOnEventCheckBox.Text = "set to fo&reground if call"
        '
        'PhoneNoToNameCheckBox
        '
        Me.PhoneNoToNameCheckBox.Location = New System.Drawing.Point(0, 88)
        Me.PhoneNoToNameCheckBox.Name = "PhoneNoToNameCheckBox"
        Me.PhoneNoToNameCheckBox.Size = New System.Drawing.Size(232, 24)
        Me.PhoneNoToNameCheckBox.TabIndex = 3
        Me.PhoneNoToNameCheckBox.Text = "deter&mine caller in addressbook"
        '
        'frmAppPhoneConfigMainMenu
        '
        Me.frmAppPhoneConfigMainMenu.MenuItems.Add(Me.MI_Menu)
        '
        'MI_Menu
        '
        Me.MI_Menu.MenuItems.Add(Me.MI_SetToForegroundIfCall)
        Me.MI_Menu.MenuItems.Add(Me.MI_DetermineCallerUsingAdressbook)
        Me.MI_Menu.MenuItems.Add(Me.MI_PartnerProfile)
        Me.MI_Menu.Text = "&menu"
        '
        'MI_SetToForegroundIfCall
        '
        Me.MI_SetToForegroundIfCall.Text = "set to fo&reground if call"
        '
        'MI_DetermineCallerUsingAdressbook
        '
        Me.MI_DetermineCallerUsingAdressbook.Text = "deter&mine caller in adressbook"
        '
        'MI_PartnerProfile
        '
        Me.MI_PartnerProfile.Text = "partner &profile"
        '
        'PhoneNoToNameListBox
        '
        Me.PhoneNoToNameListBox.Location = New System.Drawing.Point(240, 88)
        Me.PhoneNoToNameListBox.Name = "PhoneNoToNameListBox"
        Me.PhoneNoToNameListBox.Size = New System.Drawing.Size(80, 18)
        Me.PhoneNoToNameListBox.TabIndex = 2
        '
        'ProfilLabel
        '
        Me.ProfilLabel.Location = New System.Drawing.Point(8, 24)
        Me.ProfilLabel.Name = "ProfilLabel"
        Me.ProfilLabel.Size = New System.Drawing.Size(112, 24)
        Me.ProfilLabel.Text = "partner &profile"
        '
        'ProfilListBox
        '
        Me.ProfilListBox.Location = New System.Drawing.Point(128, 24)
        Me.ProfilListBox.Name = "ProfilListBox"
        Me.ProfilListBox.Size = New System.Drawing.Size(136, 18)
        Me.ProfilListBox.TabIndex = 0
        '
        'frmAppPhoneConfig
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.ProfilListBox)
        Me.Controls.Add(Me.ProfilLabel)
        Me.Controls.Add(Me.PhoneNoToNameListBox)
        Me.Controls.Add(Me.PhoneNoToNameCheckBox)
        Me.Controls.Add(Me.AutoForegroundOnEventCheckBox)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.Menu = Me.frmAppPhoneConfigMainMenu
        Me.Name = "frmAppPhoneConfig"
        Me.Text = "frmAppPhoneConfig"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
