<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditRAS
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

	'Das Windows Form-Linien erforderlich ist.
	'Änderungen können mit dem Windows Form-Designer vorgenommen werden.  
	Private mainMenu1 As System.Windows.Forms.MainMenu

	Friend WithEvents L_Name As System.Windows.Forms.Label
	Friend WithEvents TB_Name As Pronto.Controls.TextBox
	Friend WithEvents L_PhoneNumber As System.Windows.Forms.Label
	Friend WithEvents TB_PhoneNumber As Pronto.Controls.TextBox
	Friend WithEvents L_User As System.Windows.Forms.Label
	Friend WithEvents TB_User As Pronto.Controls.TextBox
	Friend WithEvents L_Password As System.Windows.Forms.Label
	Friend WithEvents TB_Password As Pronto.Controls.TextBox
	Friend WithEvents L_Device As System.Windows.Forms.Label
	Friend WithEvents LB_Device As System.Windows.Forms.ListBox
	Friend WithEvents BT_OK As System.Windows.Forms.Button
	Friend WithEvents BT_Cancel As System.Windows.Forms.Button
	Friend WithEvents MI_Main As System.Windows.Forms.MenuItem
	Friend WithEvents TB_Device As Pronto.Controls.TextBox
	Friend WithEvents L_CurrentDevice As System.Windows.Forms.Label
    Friend WithEvents L_AccessPointName As System.Windows.Forms.Label
    Friend WithEvents TB_AccessPointName As Pronto.Controls.TextBox
    Friend WithEvents BT_ExtendedSettings As System.Windows.Forms.Button

	'Die Form überschreibt den Löschvorgang der Basisklasse und führt die durch.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Wird vom Windows Form-Designer benötigt
	Private components As System.ComponentModel.IContainer

	'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
	'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
	'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.mainMenu1 = New System.Windows.Forms.MainMenu
		Me.MI_Main = New System.Windows.Forms.MenuItem
		Me.L_Name = New System.Windows.Forms.Label
		Me.TB_Name = New Pronto.Controls.TextBox
		Me.L_PhoneNumber = New System.Windows.Forms.Label
		Me.TB_PhoneNumber = New Pronto.Controls.TextBox
		Me.L_User = New System.Windows.Forms.Label
		Me.TB_User = New Pronto.Controls.TextBox
		Me.L_Password = New System.Windows.Forms.Label
		Me.TB_Password = New Pronto.Controls.TextBox
		Me.L_Device = New System.Windows.Forms.Label
		Me.LB_Device = New System.Windows.Forms.ListBox
		Me.BT_OK = New System.Windows.Forms.Button
		Me.BT_Cancel = New System.Windows.Forms.Button
		Me.TB_Device = New Pronto.Controls.TextBox
		Me.L_CurrentDevice = New System.Windows.Forms.Label
		Me.L_AccessPointName = New System.Windows.Forms.Label
		Me.TB_AccessPointName = New Pronto.Controls.TextBox
		Me.BT_ExtendedSettings = New System.Windows.Forms.Button
		Me.SuspendLayout()
		'
		'mainMenu1
		'
		Me.mainMenu1.MenuItems.Add(Me.MI_Main)
		'
		'MI_Main
		'
		Me.MI_Main.Text = "&menu"
		'
		'L_Name
		'
		Me.L_Name.Location = New System.Drawing.Point(15, 20)
		Me.L_Name.Name = "L_Name"
		Me.L_Name.Size = New System.Drawing.Size(100, 20)
		Me.L_Name.Text = "Name"
		'
		'TB_Name
		'
		Me.TB_Name.Location = New System.Drawing.Point(116, 20)
		Me.TB_Name.Name = "TB_Name"
		Me.TB_Name.Size = New System.Drawing.Size(150, 23)
		Me.TB_Name.TabIndex = 1
		'
		'L_PhoneNumber
		'
		Me.L_PhoneNumber.Location = New System.Drawing.Point(15, 45)
		Me.L_PhoneNumber.Name = "L_PhoneNumber"
		Me.L_PhoneNumber.Size = New System.Drawing.Size(100, 20)
		Me.L_PhoneNumber.Text = "phone number"
		'
		'TB_PhoneNumber
		'
		Me.TB_PhoneNumber.Location = New System.Drawing.Point(116, 45)
		Me.TB_PhoneNumber.Name = "TB_PhoneNumber"
		Me.TB_PhoneNumber.Size = New System.Drawing.Size(150, 23)
		Me.TB_PhoneNumber.TabIndex = 3
		Me.TB_PhoneNumber.Text = "*99#"
		'
		'L_User
		'
		Me.L_User.Location = New System.Drawing.Point(15, 69)
		Me.L_User.Name = "L_User"
		Me.L_User.Size = New System.Drawing.Size(30, 20)
		Me.L_User.Text = "User"
		'
		'TB_User
		'
		Me.TB_User.Location = New System.Drawing.Point(46, 69)
		Me.TB_User.Name = "TB_User"
		Me.TB_User.Size = New System.Drawing.Size(50, 23)
		Me.TB_User.TabIndex = 5
		'
		'L_Password
		'
		Me.L_Password.Location = New System.Drawing.Point(100, 69)
		Me.L_Password.Name = "L_Password"
		Me.L_Password.Size = New System.Drawing.Size(65, 20)
		Me.L_Password.Text = "Password"
		'
		'TB_Password
		'
		Me.TB_Password.Location = New System.Drawing.Point(166, 69)
		Me.TB_Password.Name = "TB_Password"
		Me.TB_Password.PasswordChar = "*"c
		Me.TB_Password.Size = New System.Drawing.Size(99, 23)
		Me.TB_Password.TabIndex = 7
		'
		'L_Device
		'
		Me.L_Device.Location = New System.Drawing.Point(15, 93)
		Me.L_Device.Name = "L_Device"
		Me.L_Device.Size = New System.Drawing.Size(100, 18)
		Me.L_Device.Text = "Device"
		'
		'LB_Device
		'
		Me.LB_Device.Location = New System.Drawing.Point(116, 93)
		Me.LB_Device.Name = "LB_Device"
		Me.LB_Device.Size = New System.Drawing.Size(150, 18)
		Me.LB_Device.TabIndex = 9
		'
		'BT_OK
		'
		Me.BT_OK.Location = New System.Drawing.Point(15, 160)
		Me.BT_OK.Name = "BT_OK"
		Me.BT_OK.Size = New System.Drawing.Size(70, 26)
		Me.BT_OK.TabIndex = 10
		Me.BT_OK.Text = "OK"
		'
		'BT_Cancel
		'
		Me.BT_Cancel.Location = New System.Drawing.Point(116, 160)
		Me.BT_Cancel.Name = "BT_Cancel"
		Me.BT_Cancel.Size = New System.Drawing.Size(70, 26)
		Me.BT_Cancel.TabIndex = 11
		Me.BT_Cancel.Text = "Cancel"
		'
		'TB_Device
		'
		Me.TB_Device.Location = New System.Drawing.Point(116, 112)
		Me.TB_Device.Name = "TB_Device"
		Me.TB_Device.ReadOnly = True
		Me.TB_Device.Size = New System.Drawing.Size(150, 23)
		Me.TB_Device.TabIndex = 17
		'
		'L_CurrentDevice
		'
		Me.L_CurrentDevice.Location = New System.Drawing.Point(15, 112)
		Me.L_CurrentDevice.Name = "L_CurrentDevice"
		Me.L_CurrentDevice.Size = New System.Drawing.Size(100, 20)
		Me.L_CurrentDevice.Text = "current device"
		'
		'L_AccessPointName
		'
		Me.L_AccessPointName.Location = New System.Drawing.Point(15, 136)
		Me.L_AccessPointName.Name = "L_AccessPointName"
		Me.L_AccessPointName.Size = New System.Drawing.Size(50, 20)
		Me.L_AccessPointName.Text = "access point name"
		'
		'TB_AccessPointName
		'
		Me.TB_AccessPointName.Location = New System.Drawing.Point(67, 136)
		Me.TB_AccessPointName.Name = "TB_AccessPointName"
		Me.TB_AccessPointName.Size = New System.Drawing.Size(100, 23)
		Me.TB_AccessPointName.TabIndex = 24
		'
		'BT_ExtendedSettings
		'
		Me.BT_ExtendedSettings.Location = New System.Drawing.Point(172, 136)
		Me.BT_ExtendedSettings.Name = "BT_ExtendedSettings"
		Me.BT_ExtendedSettings.Size = New System.Drawing.Size(90, 20)
		Me.BT_ExtendedSettings.TabIndex = 25
		Me.BT_ExtendedSettings.Text = "extended settings"
		'
		'frmEditRAS
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.AutoScroll = True
		Me.ClientSize = New System.Drawing.Size(638, 455)
		Me.Controls.Add(Me.BT_ExtendedSettings)
		Me.Controls.Add(Me.TB_AccessPointName)
		Me.Controls.Add(Me.L_AccessPointName)
		Me.Controls.Add(Me.L_CurrentDevice)
		Me.Controls.Add(Me.TB_Device)
		Me.Controls.Add(Me.BT_Cancel)
		Me.Controls.Add(Me.BT_OK)
		Me.Controls.Add(Me.LB_Device)
		Me.Controls.Add(Me.L_Device)
		Me.Controls.Add(Me.TB_Password)
		Me.Controls.Add(Me.L_Password)
		Me.Controls.Add(Me.TB_User)
		Me.Controls.Add(Me.L_User)
		Me.Controls.Add(Me.TB_PhoneNumber)
		Me.Controls.Add(Me.L_PhoneNumber)
		Me.Controls.Add(Me.TB_Name)
		Me.Controls.Add(Me.L_Name)
		Me.Menu = Me.mainMenu1
		Me.Name = "frmEditRAS"
		Me.Text = "frmEditRAS"
		Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
		Me.ResumeLayout(False)

	End Sub

#End Region

End Class
