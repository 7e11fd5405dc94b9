Option Strict Off
Option Explicit On

Partial Class frmRemoteSR
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
	'Form overrides dispose to clean up the component list.
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		MyBase.Dispose(Disposing)
	End Sub
	Friend WithEvents MIMenu As System.Windows.Forms.MenuItem
	Friend WithEvents MIConnect As System.Windows.Forms.MenuItem
	Friend WithEvents MIDisconnect As System.Windows.Forms.MenuItem
	Friend WithEvents MISettings As System.Windows.Forms.MenuItem
	Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MIMenu = New System.Windows.Forms.MenuItem
        Me.MIConnect = New System.Windows.Forms.MenuItem
        Me.MIDisconnect = New System.Windows.Forms.MenuItem
        Me.MISettings = New System.Windows.Forms.MenuItem
        Me.MIGeneralSettings = New System.Windows.Forms.MenuItem
        Me.MIConnectionSettings = New System.Windows.Forms.MenuItem
        Me.t_AutoSuspend = New System.Windows.Forms.Timer
        Me.txtMessages = New Pronto.Controls.TextBox
        Me.t_br_display = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MIMenu)
        '
        'MIMenu
        '
        Me.MIMenu.MenuItems.Add(Me.MIConnect)
        Me.MIMenu.MenuItems.Add(Me.MIDisconnect)
        Me.MIMenu.MenuItems.Add(Me.MISettings)
        Me.MIMenu.Text = "Menu"
        '
        'MIConnect
        '
        Me.MIConnect.Text = "Connect"
        '
        'MIDisconnect
        '
        Me.MIDisconnect.Enabled = False
        Me.MIDisconnect.Text = "Disconnect"
        '
        'MISettings
        '
        Me.MISettings.MenuItems.Add(Me.MIGeneralSettings)
        Me.MISettings.MenuItems.Add(Me.MIConnectionSettings)
        Me.MISettings.Text = "Settings.."
        '
        'MIGeneralSettings
        '
        Me.MIGeneralSettings.Text = "General settings"
        '
        'MIConnectionSettings
        '
        Me.MIConnectionSettings.Text = "Connection settings"
        '
        't_AutoSuspend
        '
        Me.t_AutoSuspend.Interval = 5000
        '
        'txtMessages
        '
        Me.txtMessages.Location = New System.Drawing.Point(17, 33)
        Me.txtMessages.Name = "txtMessages"
        Me.txtMessages.ReadOnly = True
        Me.txtMessages.Size = New System.Drawing.Size(161, 23)
        Me.txtMessages.TabIndex = 0
        '
        't_br_display
        '
        Me.t_br_display.Interval = 500
        '
        'frmRemoteSR
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(215, 68)
        Me.Controls.Add(Me.txtMessages)
        Me.Menu = Me.MainMenu1
        Me.Name = "frmRemoteSR"
        Me.Text = "Remote Screen Reader"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents t_AutoSuspend As System.Windows.Forms.Timer
    Friend WithEvents txtMessages As Pronto.Controls.TextBox
    Friend WithEvents t_br_display As System.Windows.Forms.Timer
    Friend WithEvents MIGeneralSettings As System.Windows.Forms.MenuItem
    Friend WithEvents MIConnectionSettings As System.Windows.Forms.MenuItem
#End Region

End Class
