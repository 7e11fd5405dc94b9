<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class frmActiveSync
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MI_ResetActiveSync = New System.Windows.Forms.MenuItem
        Me.BT_OK = New System.Windows.Forms.Button
        Me.L_RegisteredBluetoothDevices = New System.Windows.Forms.Label
        Me.LB_RegisteredBluetoothDevices = New System.Windows.Forms.ListBox
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.BT_StartBluetoothActiveSync = New System.Windows.Forms.Button
        Me.BT_StopBluetoothActiveSync = New System.Windows.Forms.Button
        Me.Timer_BluetoothCheck = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuItem1)
        '
        'MenuItem1
        '
        Me.MenuItem1.MenuItems.Add(Me.MI_ResetActiveSync)
        Me.MenuItem1.Text = "&menu"
        '
        'MI_ResetActiveSync
        '
        Me.MI_ResetActiveSync.Text = "Reset Active Sync"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(3, 90)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(100, 24)
        Me.BT_OK.TabIndex = 3
        Me.BT_OK.Text = "OK"
        '
        'L_RegisteredBluetoothDevices
        '
        Me.L_RegisteredBluetoothDevices.Location = New System.Drawing.Point(3, 30)
        Me.L_RegisteredBluetoothDevices.Name = "L_RegisteredBluetoothDevices"
        Me.L_RegisteredBluetoothDevices.Size = New System.Drawing.Size(100, 18)
        Me.L_RegisteredBluetoothDevices.Text = "registered Bluetooth devices"
        '
        'LB_RegisteredBluetoothDevices
        '
        Me.LB_RegisteredBluetoothDevices.Location = New System.Drawing.Point(111, 30)
        Me.LB_RegisteredBluetoothDevices.Name = "LB_RegisteredBluetoothDevices"
        Me.LB_RegisteredBluetoothDevices.Size = New System.Drawing.Size(140, 18)
        Me.LB_RegisteredBluetoothDevices.TabIndex = 7
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(147, 90)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(100, 24)
        Me.BT_Cancel.TabIndex = 10
        Me.BT_Cancel.Text = "Cancel"
        '
        'BT_StartBluetoothActiveSync
        '
        Me.BT_StartBluetoothActiveSync.Location = New System.Drawing.Point(3, 60)
        Me.BT_StartBluetoothActiveSync.Name = "BT_StartBluetoothActiveSync"
        Me.BT_StartBluetoothActiveSync.Size = New System.Drawing.Size(100, 24)
        Me.BT_StartBluetoothActiveSync.TabIndex = 14
        Me.BT_StartBluetoothActiveSync.Text = "Start Bluetooth Active Sync"
        '
        'BT_StopBluetoothActiveSync
        '
        Me.BT_StopBluetoothActiveSync.Location = New System.Drawing.Point(147, 60)
        Me.BT_StopBluetoothActiveSync.Name = "BT_StopBluetoothActiveSync"
        Me.BT_StopBluetoothActiveSync.Size = New System.Drawing.Size(100, 24)
        Me.BT_StopBluetoothActiveSync.TabIndex = 15
        Me.BT_StopBluetoothActiveSync.Text = "Stop Bluetooth Active Sync"
        '
        'Timer_BluetoothCheck
        '
        Me.Timer_BluetoothCheck.Interval = 5000
        '
        'frmActiveSync
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_StopBluetoothActiveSync)
        Me.Controls.Add(Me.BT_StartBluetoothActiveSync)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.LB_RegisteredBluetoothDevices)
        Me.Controls.Add(Me.L_RegisteredBluetoothDevices)
        Me.Controls.Add(Me.BT_OK)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmActiveSync"
        Me.Text = "frmActiveSync"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents L_RegisteredBluetoothDevices As System.Windows.Forms.Label
    Friend WithEvents LB_RegisteredBluetoothDevices As System.Windows.Forms.ListBox
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents BT_StartBluetoothActiveSync As System.Windows.Forms.Button
    Friend WithEvents BT_StopBluetoothActiveSync As System.Windows.Forms.Button
    Friend WithEvents Timer_BluetoothCheck As System.Windows.Forms.Timer
    Friend WithEvents MI_ResetActiveSync As System.Windows.Forms.MenuItem
End Class
