<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProfileBrailleDevicesProperty
    Inherits System.Windows.Forms.Form

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.L_Name = New System.Windows.Forms.Label
        Me.TB_Name = New Pronto.Controls.TextBox
        Me.L_ProtocolType = New System.Windows.Forms.Label
        Me.LB_ProtocolType = New System.Windows.Forms.ListBox
        Me.L_ConnectionType = New System.Windows.Forms.Label
        Me.LB_ConnectionType = New System.Windows.Forms.ListBox
        Me.L_BluetoothDevices = New System.Windows.Forms.Label
        Me.LB_BluetoothDevices = New System.Windows.Forms.ListBox
        Me.BT_OK = New System.Windows.Forms.Button
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuItem1)
        '
        'MenuItem1
        '
        Me.MenuItem1.Text = "&menu"
        '
        'L_Name
        '
        Me.L_Name.Location = New System.Drawing.Point(3, 30)
        Me.L_Name.Name = "L_Name"
        Me.L_Name.Size = New System.Drawing.Size(100, 20)
        Me.L_Name.Text = "&Name"
        '
        'TB_Name
        '
        Me.TB_Name.Location = New System.Drawing.Point(110, 30)
        Me.TB_Name.Name = "TB_Name"
        Me.TB_Name.Size = New System.Drawing.Size(150, 23)
        Me.TB_Name.TabIndex = 1
        '
        'L_ProtocolType
        '
        Me.L_ProtocolType.Location = New System.Drawing.Point(3, 55)
        Me.L_ProtocolType.Name = "L_ProtocolType"
        Me.L_ProtocolType.Size = New System.Drawing.Size(100, 20)
        Me.L_ProtocolType.Text = "&Type"
        '
        'LB_ProtocolType
        '
        Me.LB_ProtocolType.Location = New System.Drawing.Point(110, 55)
        Me.LB_ProtocolType.Name = "LB_ProtocolType"
        Me.LB_ProtocolType.Size = New System.Drawing.Size(150, 18)
        Me.LB_ProtocolType.TabIndex = 3
        '
        'L_ConnectionType
        '
        Me.L_ConnectionType.Location = New System.Drawing.Point(3, 80)
        Me.L_ConnectionType.Name = "L_ConnectionType"
        Me.L_ConnectionType.Size = New System.Drawing.Size(100, 20)
        Me.L_ConnectionType.Text = "connec&tion"
        '
        'LB_ConnectionType
        '
        Me.LB_ConnectionType.Location = New System.Drawing.Point(110, 80)
        Me.LB_ConnectionType.Name = "LB_ConnectionType"
        Me.LB_ConnectionType.Size = New System.Drawing.Size(150, 18)
        Me.LB_ConnectionType.TabIndex = 5
        '
        'L_BluetoothDevices
        '
        Me.L_BluetoothDevices.Location = New System.Drawing.Point(3, 105)
        Me.L_BluetoothDevices.Name = "L_BluetoothDevices"
        Me.L_BluetoothDevices.Size = New System.Drawing.Size(100, 20)
        Me.L_BluetoothDevices.Text = "registered &bluetooth devices"
        '
        'LB_BluetoothDevices
        '
        Me.LB_BluetoothDevices.Location = New System.Drawing.Point(110, 105)
        Me.LB_BluetoothDevices.Name = "LB_BluetoothDevices"
        Me.LB_BluetoothDevices.Size = New System.Drawing.Size(150, 18)
        Me.LB_BluetoothDevices.TabIndex = 7
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(114, 130)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(60, 20)
        Me.BT_OK.TabIndex = 9
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(190, 130)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(60, 20)
        Me.BT_Cancel.TabIndex = 10
        Me.BT_Cancel.Text = "Cancel"
        '
        'frmProfileBrailleDevicesProperty
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.LB_BluetoothDevices)
        Me.Controls.Add(Me.L_BluetoothDevices)
        Me.Controls.Add(Me.LB_ConnectionType)
        Me.Controls.Add(Me.L_ConnectionType)
        Me.Controls.Add(Me.LB_ProtocolType)
        Me.Controls.Add(Me.L_ProtocolType)
        Me.Controls.Add(Me.TB_Name)
        Me.Controls.Add(Me.L_Name)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmProfileBrailleDevicesProperty"
        Me.Text = "frmProfileBrailleDevicesProperty"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents L_Name As System.Windows.Forms.Label
    Friend WithEvents TB_Name As Pronto.Controls.TextBox
    Friend WithEvents L_ProtocolType As System.Windows.Forms.Label
    Friend WithEvents LB_ProtocolType As System.Windows.Forms.ListBox
    Friend WithEvents L_ConnectionType As System.Windows.Forms.Label
    Friend WithEvents LB_ConnectionType As System.Windows.Forms.ListBox
    Friend WithEvents L_BluetoothDevices As System.Windows.Forms.Label
    Friend WithEvents LB_BluetoothDevices As System.Windows.Forms.ListBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button

End Class
