<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBluetoothIdentity

    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer. 
    'Do not modify it using the code editor.
    Friend WithEvents L_BluetoothIdentity As System.Windows.Forms.Label
    Friend WithEvents TB_BluetoothIdentity As Pronto.Controls.TextBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.L_BluetoothIdentity = New System.Windows.Forms.Label
        Me.TB_BluetoothIdentity = New Pronto.Controls.TextBox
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
        Me.MenuItem1.Text = "menu"
        '
        'L_BluetoothIdentity
        '
        Me.L_BluetoothIdentity.Location = New System.Drawing.Point(3, 30)
        Me.L_BluetoothIdentity.Name = "L_BluetoothIdentity"
        Me.L_BluetoothIdentity.Size = New System.Drawing.Size(100, 20)
        Me.L_BluetoothIdentity.Text = "Bluetooth identity"
        '
        'TB_BluetoothIdentity
        '
        Me.TB_BluetoothIdentity.Location = New System.Drawing.Point(105, 30)
        Me.TB_BluetoothIdentity.Name = "TB_BluetoothIdentity"
        Me.TB_BluetoothIdentity.Size = New System.Drawing.Size(140, 23)
        Me.TB_BluetoothIdentity.TabIndex = 1
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(3, 60)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(100, 20)
        Me.BT_OK.TabIndex = 2
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(140, 60)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(100, 20)
        Me.BT_Cancel.TabIndex = 3
        Me.BT_Cancel.Text = "Cancel"
        '
        'frmBluetoothIdentity
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.TB_BluetoothIdentity)
        Me.Controls.Add(Me.L_BluetoothIdentity)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmBluetoothIdentity"
        Me.Text = "frmBluetoothIdentity"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
End Class
