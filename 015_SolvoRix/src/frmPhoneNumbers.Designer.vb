Partial Class frmPhoneNumbers
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)

    End Sub

    Friend WithEvents PhoneNoListLabel As System.Windows.Forms.Label
    Friend WithEvents ListBoxPhoneNo As System.Windows.Forms.ListBox
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents MI_Menu As System.Windows.Forms.MenuItem
    Friend WithEvents MI_PhonenumberChoice As System.Windows.Forms.MenuItem

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ListBoxPhoneNo = New System.Windows.Forms.ListBox()
        Me.PhoneNoListLabel = New System.Windows.Forms.Label()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MI_Menu = New System.Windows.Forms.MenuItem()
        Me.MI_PhonenumberChoice = New System.Windows.Forms.MenuItem()
        Me.SuspendLayout()
        '
        'ListBoxPhoneNo
        '
        Me.ListBoxPhoneNo.Location = New System.Drawing.Point(16, 72)
        Me.ListBoxPhoneNo.Name = "ListBoxPhoneNo"
        Me.ListBoxPhoneNo.Size = New System.Drawing.Size(272, 18)
        Me.ListBoxPhoneNo.TabIndex = 3
        '
        'PhoneNoListLabel
        '
        Me.PhoneNoListLabel.Location = New System.Drawing.Point(16, 40)
        Me.PhoneNoListLabel.Name = "PhoneNoListLabel"
        Me.PhoneNoListLabel.Size = New System.Drawing.Size(264, 16)
        Me.PhoneNoListLabel.Text = "phonenumber select&ion"
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(24, 114)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(80, 24)
        Me.OKButton.TabIndex = 1
        Me.OKButton.Text = "ok"
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(152, 114)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(80, 24)
        Me.CancelButton.TabIndex = 0
        Me.CancelButton.Text = "cancel"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MI_Menu)
        '
        'MI_Menu
        '
        Me.MI_Menu.MenuItems.Add(Me.MI_PhonenumberChoice)
        Me.MI_Menu.Text = "&menu"
        '
        'MI_PhonenumberChoice
        '
        Me.MI_PhonenumberChoice.Text = "phonenumber select&ion"
        '
        'frmPhoneNumbers
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.PhoneNoListLabel)
        Me.Controls.Add(Me.ListBoxPhoneNo)
        Me.Menu = Me.MainMenu1
        Me.Name = "frmPhoneNumbers"
        Me.Text = "frmPhoneNumbers"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
