<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBluetoothPAN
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
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.mainMenu1 = New System.Windows.Forms.MainMenu
    Me.MenuItem1 = New System.Windows.Forms.MenuItem
    Me.CB_PANActive = New System.Windows.Forms.CheckBox
    Me.L_RegisteredBluetoothPANDevices = New System.Windows.Forms.Label
    Me.LB_RegisteredBluetoothPANDevices = New System.Windows.Forms.ListBox
    Me.BT_Connect = New System.Windows.Forms.Button
    Me.BT_Disconnect = New System.Windows.Forms.Button
    Me.BT_OK = New System.Windows.Forms.Button
    Me.BT_Cancel = New System.Windows.Forms.Button
    Me.L_Status = New System.Windows.Forms.Label
    Me.TB_Status = New Pronto.Controls.TextBox
    Me.L_RemoteAdapterType = New System.Windows.Forms.Label
    Me.LB_RemoteAdapterType = New System.Windows.Forms.ListBox
    Me.Timer_CheckIP = New System.Windows.Forms.Timer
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
    'CB_PANActive
    '
    Me.CB_PANActive.Location = New System.Drawing.Point(3, 30)
    Me.CB_PANActive.Name = "CB_PANActive"
    Me.CB_PANActive.Size = New System.Drawing.Size(240, 20)
    Me.CB_PANActive.TabIndex = 0
    Me.CB_PANActive.Text = "PAN Active"
    '
    'L_RegisteredBluetoothPANDevices
    '
    Me.L_RegisteredBluetoothPANDevices.Location = New System.Drawing.Point(3, 55)
    Me.L_RegisteredBluetoothPANDevices.Name = "L_RegisteredBluetoothPANDevices"
    Me.L_RegisteredBluetoothPANDevices.Size = New System.Drawing.Size(100, 20)
    Me.L_RegisteredBluetoothPANDevices.Text = "registered Bluetooth PAN devices"
    '
    'LB_RegisteredBluetoothPANDevices
    '
    Me.LB_RegisteredBluetoothPANDevices.Location = New System.Drawing.Point(105, 55)
    Me.LB_RegisteredBluetoothPANDevices.Name = "LB_RegisteredBluetoothPANDevices"
    Me.LB_RegisteredBluetoothPANDevices.Size = New System.Drawing.Size(120, 18)
    Me.LB_RegisteredBluetoothPANDevices.TabIndex = 2
    '
    'BT_Connect
    '
    Me.BT_Connect.Location = New System.Drawing.Point(13, 105)
    Me.BT_Connect.Name = "BT_Connect"
    Me.BT_Connect.Size = New System.Drawing.Size(100, 20)
    Me.BT_Connect.TabIndex = 3
    Me.BT_Connect.Text = "connect"
    '
    'BT_Disconnect
    '
    Me.BT_Disconnect.Location = New System.Drawing.Point(120, 105)
    Me.BT_Disconnect.Name = "BT_Disconnect"
    Me.BT_Disconnect.Size = New System.Drawing.Size(100, 20)
    Me.BT_Disconnect.TabIndex = 4
    Me.BT_Disconnect.Text = "disconnect"
    '
    'BT_OK
    '
    Me.BT_OK.Location = New System.Drawing.Point(13, 155)
    Me.BT_OK.Name = "BT_OK"
    Me.BT_OK.Size = New System.Drawing.Size(100, 20)
    Me.BT_OK.TabIndex = 5
    Me.BT_OK.Text = "OK"
    '
    'BT_Cancel
    '
    Me.BT_Cancel.Location = New System.Drawing.Point(120, 155)
    Me.BT_Cancel.Name = "BT_Cancel"
    Me.BT_Cancel.Size = New System.Drawing.Size(100, 20)
    Me.BT_Cancel.TabIndex = 6
    Me.BT_Cancel.Text = "Cancel"
    '
    'L_Status
    '
    Me.L_Status.Location = New System.Drawing.Point(3, 130)
    Me.L_Status.Name = "L_Status"
    Me.L_Status.Size = New System.Drawing.Size(100, 20)
    Me.L_Status.Text = "Status"
    '
    'TB_Status
    '
    Me.TB_Status.Location = New System.Drawing.Point(105, 130)
    Me.TB_Status.Name = "TB_Status"
    Me.TB_Status.ReadOnly = True
    Me.TB_Status.Size = New System.Drawing.Size(120, 23)
    Me.TB_Status.TabIndex = 8
    '
    'L_RemoteAdapterType
    '
    Me.L_RemoteAdapterType.Location = New System.Drawing.Point(3, 80)
    Me.L_RemoteAdapterType.Name = "L_RemoteAdapterType"
    Me.L_RemoteAdapterType.Size = New System.Drawing.Size(100, 20)
    Me.L_RemoteAdapterType.Text = "Remote Adapter Type"
    '
    'LB_RemoteAdapterType
    '
    Me.LB_RemoteAdapterType.Location = New System.Drawing.Point(105, 80)
    Me.LB_RemoteAdapterType.Name = "LB_RemoteAdapterType"
    Me.LB_RemoteAdapterType.Size = New System.Drawing.Size(50, 18)
    Me.LB_RemoteAdapterType.TabIndex = 10
    '
    'Timer_CheckIP
    '
    Me.Timer_CheckIP.Interval = 1000
    '
    'frmBluetoothPAN
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
    Me.AutoScroll = True
    Me.ClientSize = New System.Drawing.Size(638, 455)
    Me.Controls.Add(Me.LB_RemoteAdapterType)
    Me.Controls.Add(Me.L_RemoteAdapterType)
    Me.Controls.Add(Me.TB_Status)
    Me.Controls.Add(Me.L_Status)
    Me.Controls.Add(Me.BT_Cancel)
    Me.Controls.Add(Me.BT_OK)
    Me.Controls.Add(Me.BT_Disconnect)
    Me.Controls.Add(Me.BT_Connect)
    Me.Controls.Add(Me.LB_RegisteredBluetoothPANDevices)
    Me.Controls.Add(Me.L_RegisteredBluetoothPANDevices)
    Me.Controls.Add(Me.CB_PANActive)
    Me.Menu = Me.mainMenu1
    Me.Name = "frmBluetoothPAN"
    Me.Text = "frmBluetoothPAN"
    Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
  Friend WithEvents CB_PANActive As System.Windows.Forms.CheckBox
  Friend WithEvents L_RegisteredBluetoothPANDevices As System.Windows.Forms.Label
  Friend WithEvents LB_RegisteredBluetoothPANDevices As System.Windows.Forms.ListBox
  Friend WithEvents BT_Connect As System.Windows.Forms.Button
  Friend WithEvents BT_Disconnect As System.Windows.Forms.Button

  Friend WithEvents BT_OK As System.Windows.Forms.Button
  Friend WithEvents BT_Cancel As System.Windows.Forms.Button
  Friend WithEvents L_Status As System.Windows.Forms.Label
  Friend WithEvents TB_Status As Pronto.Controls.TextBox
  Friend WithEvents L_RemoteAdapterType As System.Windows.Forms.Label
  Friend WithEvents LB_RemoteAdapterType As System.Windows.Forms.ListBox
  Friend WithEvents Timer_CheckIP As System.Windows.Forms.Timer
End Class
