<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBluetoothHID
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not (components Is Nothing) Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	Private mainMenu1 As System.Windows.Forms.MainMenu
	Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
	Friend WithEvents L_RegisteredBluetoothHIDDevices As System.Windows.Forms.Label
	Friend WithEvents LB_RegisteredBluetoothHIDDevices As System.Windows.Forms.ListBox
	Friend WithEvents BT_BTHIDDeviceConnect As System.Windows.Forms.Button
	Friend WithEvents BT_BTHIDDeviceDisconnect As System.Windows.Forms.Button
	Friend WithEvents BT_OK As System.Windows.Forms.Button
	Friend WithEvents BT_Cancel As System.Windows.Forms.Button
	Friend WithEvents L_Info As System.Windows.Forms.Label
	Friend WithEvents TB_Info As Pronto.Controls.TextBox

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.mainMenu1 = New System.Windows.Forms.MainMenu
		Me.MenuItem1 = New System.Windows.Forms.MenuItem
		Me.L_RegisteredBluetoothHIDDevices = New System.Windows.Forms.Label
		Me.LB_RegisteredBluetoothHIDDevices = New System.Windows.Forms.ListBox
		Me.BT_BTHIDDeviceConnect = New System.Windows.Forms.Button
		Me.BT_BTHIDDeviceDisconnect = New System.Windows.Forms.Button
		Me.BT_OK = New System.Windows.Forms.Button
		Me.BT_Cancel = New System.Windows.Forms.Button
		Me.L_Info = New System.Windows.Forms.Label
		Me.TB_Info = New Pronto.Controls.TextBox
		Me.SuspendLayout()
		'
		'mainMenu1
		'
		Me.mainMenu1.MenuItems.Add(Me.MenuItem1)
		'
		'MenuItem1
		'
		Me.MenuItem1.Text = "menu"
		'
		'L_RegisteredBluetoothHIDDevices
		'
		Me.L_RegisteredBluetoothHIDDevices.Location = New System.Drawing.Point(3, 30)
		Me.L_RegisteredBluetoothHIDDevices.Name = "L_RegisteredBluetoothHIDDevices"
		Me.L_RegisteredBluetoothHIDDevices.Size = New System.Drawing.Size(100, 20)
		Me.L_RegisteredBluetoothHIDDevices.Text = "registered Bluetooth HID devices"
		'
		'LB_RegisteredBluetoothHIDDevices
		'
		Me.LB_RegisteredBluetoothHIDDevices.Location = New System.Drawing.Point(105, 30)
		Me.LB_RegisteredBluetoothHIDDevices.Name = "LB_RegisteredBluetoothHIDDevices"
		Me.LB_RegisteredBluetoothHIDDevices.Size = New System.Drawing.Size(120, 18)
		Me.LB_RegisteredBluetoothHIDDevices.TabIndex = 1
		'
		'BT_BTHIDDeviceConnect
		'
		Me.BT_BTHIDDeviceConnect.Location = New System.Drawing.Point(13, 60)
		Me.BT_BTHIDDeviceConnect.Name = "BT_BTHIDDeviceConnect"
		Me.BT_BTHIDDeviceConnect.Size = New System.Drawing.Size(100, 20)
		Me.BT_BTHIDDeviceConnect.TabIndex = 2
		Me.BT_BTHIDDeviceConnect.Text = "connect"
		'
		'BT_BTHIDDeviceDisconnect
		'
		Me.BT_BTHIDDeviceDisconnect.Location = New System.Drawing.Point(120, 60)
		Me.BT_BTHIDDeviceDisconnect.Name = "BT_BTHIDDeviceDisconnect"
		Me.BT_BTHIDDeviceDisconnect.Size = New System.Drawing.Size(100, 20)
		Me.BT_BTHIDDeviceDisconnect.TabIndex = 3
		Me.BT_BTHIDDeviceDisconnect.Text = "disconnect"
		'
		'BT_OK
		'
		Me.BT_OK.Location = New System.Drawing.Point(13, 90)
		Me.BT_OK.Name = "BT_OK"
		Me.BT_OK.Size = New System.Drawing.Size(100, 20)
		Me.BT_OK.TabIndex = 4
		Me.BT_OK.Text = "OK"
		'
		'BT_Cancel
		'
		Me.BT_Cancel.Location = New System.Drawing.Point(120, 90)
		Me.BT_Cancel.Name = "BT_Cancel"
		Me.BT_Cancel.Size = New System.Drawing.Size(100, 20)
		Me.BT_Cancel.TabIndex = 5
		Me.BT_Cancel.Text = "Cancel"
		'
		'L_Info
		'
		Me.L_Info.Location = New System.Drawing.Point(13, 120)
		Me.L_Info.Name = "L_Info"
		Me.L_Info.Size = New System.Drawing.Size(50, 20)
		Me.L_Info.Text = "Info"
		'
		'TB_Info
		'
		Me.TB_Info.Location = New System.Drawing.Point(70, 120)
		Me.TB_Info.Name = "TB_Info"
		Me.TB_Info.ReadOnly = True
		Me.TB_Info.Size = New System.Drawing.Size(150, 23)
		Me.TB_Info.TabIndex = 8
		'
		'frmBluetoothHID
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.AutoScroll = True
		Me.ClientSize = New System.Drawing.Size(638, 455)
		Me.Controls.Add(Me.TB_Info)
		Me.Controls.Add(Me.L_Info)
		Me.Controls.Add(Me.BT_Cancel)
		Me.Controls.Add(Me.BT_OK)
		Me.Controls.Add(Me.BT_BTHIDDeviceDisconnect)
		Me.Controls.Add(Me.BT_BTHIDDeviceConnect)
		Me.Controls.Add(Me.LB_RegisteredBluetoothHIDDevices)
		Me.Controls.Add(Me.L_RegisteredBluetoothHIDDevices)
		Me.Menu = Me.mainMenu1
		Me.Name = "frmBluetoothHID"
		Me.Text = "frmBluetoothHID"
		Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
		Me.ResumeLayout(False)

	End Sub

End Class
