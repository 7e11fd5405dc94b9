<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAddBluetoothDevice
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.L_BTDevices = New System.Windows.Forms.Label
        Me.LB_BTDevicesInRange = New System.Windows.Forms.ListBox
        Me.BT_DiscoverDevices = New System.Windows.Forms.Button
        Me.BT_Select = New System.Windows.Forms.Button
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.Timer_DiscoverDevices = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'L_BTDevices
        '
        Me.L_BTDevices.Location = New System.Drawing.Point(3, 25)
        Me.L_BTDevices.Name = "L_BTDevices"
        Me.L_BTDevices.Size = New System.Drawing.Size(251, 19)
        Me.L_BTDevices.Text = "unregistered Bluetooth &devices in range"
        '
        'LB_BTDevicesInRange
        '
        Me.LB_BTDevicesInRange.Location = New System.Drawing.Point(3, 47)
        Me.LB_BTDevicesInRange.Name = "LB_BTDevicesInRange"
        Me.LB_BTDevicesInRange.Size = New System.Drawing.Size(175, 66)
        Me.LB_BTDevicesInRange.TabIndex = 1
        '
        'BT_DiscoverDevices
        '
        Me.BT_DiscoverDevices.Location = New System.Drawing.Point(185, 47)
        Me.BT_DiscoverDevices.Name = "BT_DiscoverDevices"
        Me.BT_DiscoverDevices.Size = New System.Drawing.Size(70, 20)
        Me.BT_DiscoverDevices.TabIndex = 2
        Me.BT_DiscoverDevices.Text = "&refresh"
        '
        'BT_Select
        '
        Me.BT_Select.Location = New System.Drawing.Point(3, 118)
        Me.BT_Select.Name = "BT_Select"
        Me.BT_Select.Size = New System.Drawing.Size(70, 20)
        Me.BT_Select.TabIndex = 3
        Me.BT_Select.Text = "&select ..."
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(85, 118)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(70, 20)
        Me.BT_Cancel.TabIndex = 4
        Me.BT_Cancel.Text = "Cancel"
        '
        'Timer_DiscoverDevices
        '
        Me.Timer_DiscoverDevices.Interval = 5000
        '
        'frmAddBluetoothDevice
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_Select)
        Me.Controls.Add(Me.BT_DiscoverDevices)
        Me.Controls.Add(Me.LB_BTDevicesInRange)
        Me.Controls.Add(Me.L_BTDevices)
        Me.Name = "frmAddBluetoothDevice"
        Me.Text = "frmAddBluetoothDevice"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents L_BTDevices As System.Windows.Forms.Label
    Friend WithEvents LB_BTDevicesInRange As System.Windows.Forms.ListBox
    Friend WithEvents BT_DiscoverDevices As System.Windows.Forms.Button
    Friend WithEvents BT_Select As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents Timer_DiscoverDevices As System.Windows.Forms.Timer
End Class
