<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBluetoothDevices
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.CB_BluetoothSwitch = New System.Windows.Forms.CheckBox
        Me.L_BluetoothDeviceList = New System.Windows.Forms.Label
        Me.LB_RegisteredBluetoothDevices = New System.Windows.Forms.ListBox
        Me.BT_AddDevice = New System.Windows.Forms.Button
        Me.BT_RemoveDevice = New System.Windows.Forms.Button
        Me.BT_Property = New System.Windows.Forms.Button
        Me.BT_OK = New System.Windows.Forms.Button
        Me.Timer_AutomaticBluetoothStop = New System.Windows.Forms.Timer
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MI_SetBluetoothIdendity = New System.Windows.Forms.MenuItem
        Me.MI_RunningBluetoothConnections = New System.Windows.Forms.MenuItem
        Me.MI_Settings = New System.Windows.Forms.MenuItem
        Me.Timer_ChangeRole = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'CB_BluetoothSwitch
        '
        Me.CB_BluetoothSwitch.Location = New System.Drawing.Point(15, 30)
        Me.CB_BluetoothSwitch.Name = "CB_BluetoothSwitch"
        Me.CB_BluetoothSwitch.Size = New System.Drawing.Size(222, 17)
        Me.CB_BluetoothSwitch.TabIndex = 0
        Me.CB_BluetoothSwitch.Text = "&Bluetooth"
        '
        'L_BluetoothDeviceList
        '
        Me.L_BluetoothDeviceList.Location = New System.Drawing.Point(15, 53)
        Me.L_BluetoothDeviceList.Name = "L_BluetoothDeviceList"
        Me.L_BluetoothDeviceList.Size = New System.Drawing.Size(176, 17)
        Me.L_BluetoothDeviceList.Text = "registered Bluetooth &devices"
        '
        'LB_RegisteredBluetoothDevices
        '
        Me.LB_RegisteredBluetoothDevices.Location = New System.Drawing.Point(15, 73)
        Me.LB_RegisteredBluetoothDevices.Name = "LB_RegisteredBluetoothDevices"
        Me.LB_RegisteredBluetoothDevices.Size = New System.Drawing.Size(222, 50)
        Me.LB_RegisteredBluetoothDevices.TabIndex = 2
        '
        'BT_AddDevice
        '
        Me.BT_AddDevice.Location = New System.Drawing.Point(15, 130)
        Me.BT_AddDevice.Name = "BT_AddDevice"
        Me.BT_AddDevice.Size = New System.Drawing.Size(70, 20)
        Me.BT_AddDevice.TabIndex = 3
        Me.BT_AddDevice.Text = "&add ..."
        '
        'BT_RemoveDevice
        '
        Me.BT_RemoveDevice.Location = New System.Drawing.Point(91, 130)
        Me.BT_RemoveDevice.Name = "BT_RemoveDevice"
        Me.BT_RemoveDevice.Size = New System.Drawing.Size(70, 20)
        Me.BT_RemoveDevice.TabIndex = 4
        Me.BT_RemoveDevice.Text = "&remove ..."
        '
        'BT_Property
        '
        Me.BT_Property.Location = New System.Drawing.Point(167, 130)
        Me.BT_Property.Name = "BT_Property"
        Me.BT_Property.Size = New System.Drawing.Size(70, 20)
        Me.BT_Property.TabIndex = 5
        Me.BT_Property.Text = "&property ..."
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(15, 155)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(70, 20)
        Me.BT_OK.TabIndex = 6
        Me.BT_OK.Text = "OK"
        '
        'Timer_AutomaticBluetoothStop
        '
        Me.Timer_AutomaticBluetoothStop.Interval = 30000
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(91, 155)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(70, 20)
        Me.BT_Cancel.TabIndex = 8
        Me.BT_Cancel.Text = "Cancel"
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MenuItem1)
        '
        'MenuItem1
        '
        Me.MenuItem1.MenuItems.Add(Me.MI_SetBluetoothIdendity)
        Me.MenuItem1.MenuItems.Add(Me.MI_RunningBluetoothConnections)
        Me.MenuItem1.MenuItems.Add(Me.MI_Settings)
        Me.MenuItem1.Text = "menu"
        '
        'MI_SetBluetoothIdendity
        '
        Me.MI_SetBluetoothIdendity.Text = "set Bluetooth identity..."
        '
        'MI_RunningBluetoothConnections
        '
        Me.MI_RunningBluetoothConnections.Text = "running Bluetooth connections..."
        '
        'MI_Settings
        '
        Me.MI_Settings.Text = "settings..."
        '
        'Timer_ChangeRole
        '
        Me.Timer_ChangeRole.Interval = 1000
        '
        'frmBluetoothDevices
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.BT_Property)
        Me.Controls.Add(Me.BT_RemoveDevice)
        Me.Controls.Add(Me.BT_AddDevice)
        Me.Controls.Add(Me.LB_RegisteredBluetoothDevices)
        Me.Controls.Add(Me.L_BluetoothDeviceList)
        Me.Controls.Add(Me.CB_BluetoothSwitch)
        Me.Menu = Me.MainMenu1
        Me.Name = "frmBluetoothDevices"
        Me.Text = "frmBluetoothDevices"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CB_BluetoothSwitch As System.Windows.Forms.CheckBox
    Friend WithEvents L_BluetoothDeviceList As System.Windows.Forms.Label
    Friend WithEvents LB_RegisteredBluetoothDevices As System.Windows.Forms.ListBox
    Friend WithEvents BT_AddDevice As System.Windows.Forms.Button
    Friend WithEvents BT_RemoveDevice As System.Windows.Forms.Button
    Friend WithEvents BT_Property As System.Windows.Forms.Button
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents Timer_AutomaticBluetoothStop As System.Windows.Forms.Timer
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MI_SetBluetoothIdendity As System.Windows.Forms.MenuItem
    Friend WithEvents MI_RunningBluetoothConnections As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Settings As System.Windows.Forms.MenuItem
    Friend WithEvents Timer_ChangeRole As System.Windows.Forms.Timer
#End Region

End Class
