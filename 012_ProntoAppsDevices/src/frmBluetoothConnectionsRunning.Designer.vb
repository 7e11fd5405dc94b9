Option Strict Off
Option Explicit On

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBluetoothConnectionsRunning
    Inherits System.Windows.Forms.Form

    ' Overrides dispose to clean up the components list.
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
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents L_RunningBluetoothDevices As System.Windows.Forms.Label
    Friend WithEvents LB_RunningBluetoothDevices As System.Windows.Forms.ListBox
    Friend WithEvents BT_Refresh As System.Windows.Forms.Button
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents BT_CloseBTConnection As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MenuItem1 = New System.Windows.Forms.MenuItem()
        Me.L_RunningBluetoothDevices = New System.Windows.Forms.Label()
        Me.LB_RunningBluetoothDevices = New System.Windows.Forms.ListBox()
        Me.BT_Refresh = New System.Windows.Forms.Button()
        Me.BT_OK = New System.Windows.Forms.Button()
        Me.BT_Cancel = New System.Windows.Forms.Button()
        Me.BT_CloseBTConnection = New System.Windows.Forms.Button()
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
        'L_RunningBluetoothDevices
        '
        Me.L_RunningBluetoothDevices.Location = New System.Drawing.Point(3, 30)
        Me.L_RunningBluetoothDevices.Name = "L_RunningBluetoothDevices"
        Me.L_RunningBluetoothDevices.Size = New System.Drawing.Size(200, 20)
        Me.L_RunningBluetoothDevices.Text = "running Bluetooth devices"
        '
        'LB_RunningBluetoothDevices
        '
        Me.LB_RunningBluetoothDevices.Location = New System.Drawing.Point(3, 55)
        Me.LB_RunningBluetoothDevices.Name = "LB_RunningBluetoothDevices"
        Me.LB_RunningBluetoothDevices.Size = New System.Drawing.Size(210, 66)
        Me.LB_RunningBluetoothDevices.TabIndex = 1
        '
        'BT_Refresh
        '
        Me.BT_Refresh.Location = New System.Drawing.Point(3, 123)
        Me.BT_Refresh.Name = "BT_Refresh"
        Me.BT_Refresh.Size = New System.Drawing.Size(100, 20)
        Me.BT_Refresh.TabIndex = 2
        Me.BT_Refresh.Text = "refresh"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(3, 145)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(100, 20)
        Me.BT_OK.TabIndex = 3
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(110, 145)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(100, 20)
        Me.BT_Cancel.TabIndex = 4
        Me.BT_Cancel.Text = "Cancel"
        '
        'BT_CloseBTConnection
        '
        Me.BT_CloseBTConnection.Location = New System.Drawing.Point(110, 123)
        Me.BT_CloseBTConnection.Name = "BT_CloseBTConnection"
        Me.BT_CloseBTConnection.Size = New System.Drawing.Size(100, 20)
        Me.BT_CloseBTConnection.TabIndex = 6
        Me.BT_CloseBTConnection.Text = "close connection..."
        '
        'frmBluetoothConnectionsRunning
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_CloseBTConnection)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.BT_Refresh)
        Me.Controls.Add(Me.LB_RunningBluetoothDevices)
        Me.Controls.Add(Me.L_RunningBluetoothDevices)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmBluetoothConnectionsRunning"
        Me.Text = "frmBluetoothConnectionsRunning"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
