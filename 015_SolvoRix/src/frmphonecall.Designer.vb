Partial Class frmPhoneCall
    Inherits System.Windows.Forms.Form

#Region " Vom Windows Form Designer generierter Code "

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Sie kann mit dem Windows Form-Designer modifiziert werden.  Verwenden Sie nicht den
    'Code-Editor zur Bearbeitung.
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents PhoneNoLabel As System.Windows.Forms.Label
    Friend WithEvents PhoneNoTextBox As Pronto.Controls.TextBox
    Friend WithEvents PhoneNoChoiceButton As System.Windows.Forms.Button
    Friend WithEvents PhoneCallButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
    Friend WithEvents MI_Menu As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Call As System.Windows.Forms.MenuItem
    Friend WithEvents MI_PhonenumberChoice As System.Windows.Forms.MenuItem
    Friend WithEvents MI_phonenumber As System.Windows.Forms.MenuItem
    Friend WithEvents MI_PhonenumberClearInControl As System.Windows.Forms.MenuItem
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MI_Menu = New System.Windows.Forms.MenuItem
        Me.MI_Call = New System.Windows.Forms.MenuItem
        Me.MI_PhonenumberChoice = New System.Windows.Forms.MenuItem
        Me.MI_phonenumber = New System.Windows.Forms.MenuItem
        Me.MI_PhonenumberClearInControl = New System.Windows.Forms.MenuItem
        Me.PhoneNoLabel = New System.Windows.Forms.Label
        Me.PhoneNoTextBox = New Pronto.Controls.TextBox
        Me.PhoneNoChoiceButton = New System.Windows.Forms.Button
        Me.PhoneCallButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MI_Menu)
        '
        'MI_Menu
        '
        Me.MI_Menu.MenuItems.Add(Me.MI_Call)
        Me.MI_Menu.MenuItems.Add(Me.MI_PhonenumberChoice)
        Me.MI_Menu.MenuItems.Add(Me.MI_phonenumber)
        Me.MI_Menu.MenuItems.Add(Me.MI_PhonenumberClearInControl)
        Me.MI_Menu.Text = "&menu"
        '
        'MI_Call
        '
        Me.MI_Call.Text = "ca&ll"
        '
        'MI_PhonenumberChoice
        '
        Me.MI_PhonenumberChoice.Text = "phonenumber select&ion ..."
        '
        'MI_phonenumber
        '
        Me.MI_phonenumber.Text = "&phonenumber"
        '
        'MI_PhonenumberClearInControl
        '
        Me.MI_PhonenumberClearInControl.Text = "phonenumber cl&ear in control"
        '
        'PhoneNoLabel
        '
        Me.PhoneNoLabel.Location = New System.Drawing.Point(16, 32)
        Me.PhoneNoLabel.Name = "PhoneNoLabel"
        Me.PhoneNoLabel.Size = New System.Drawing.Size(200, 16)
        Me.PhoneNoLabel.Text = "&phonenumber"
        '
        'PhoneNoTextBox
        '
        Me.PhoneNoTextBox.Location = New System.Drawing.Point(16, 56)
        Me.PhoneNoTextBox.Name = "PhoneNoTextBox"
        Me.PhoneNoTextBox.Size = New System.Drawing.Size(272, 23)
        Me.PhoneNoTextBox.TabIndex = 3
        '
        'PhoneNoChoiceButton
        '
        Me.PhoneNoChoiceButton.Location = New System.Drawing.Point(16, 80)
        Me.PhoneNoChoiceButton.Name = "PhoneNoChoiceButton"
        Me.PhoneNoChoiceButton.Size = New System.Drawing.Size(216, 24)
        Me.PhoneNoChoiceButton.TabIndex = 2
        Me.PhoneNoChoiceButton.Text = "phonenumber select&ion ..."
        '
        'PhoneCallButton
        '
        Me.PhoneCallButton.Location = New System.Drawing.Point(16, 112)
        Me.PhoneCallButton.Name = "PhoneCallButton"
        Me.PhoneCallButton.Size = New System.Drawing.Size(88, 24)
        Me.PhoneCallButton.TabIndex = 1
        Me.PhoneCallButton.Text = "ca&ll"
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(144, 112)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(88, 24)
        Me.CancelButton.TabIndex = 0
        Me.CancelButton.Text = "cancel"
        '
        'frmPhoneCall
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.PhoneCallButton)
        Me.Controls.Add(Me.PhoneNoChoiceButton)
        Me.Controls.Add(Me.PhoneNoTextBox)
        Me.Controls.Add(Me.PhoneNoLabel)
        Me.Menu = Me.MainMenu1
        Me.Name = "frmPhoneCall"
        Me.Text = "frmPhoneCall"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
