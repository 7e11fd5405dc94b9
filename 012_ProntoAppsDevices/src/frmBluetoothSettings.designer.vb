<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBluetoothSettings
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer
    Private mainMenu1 As System.Windows.Forms.MainMenu

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.L_BluetoothScanVisibility = New System.Windows.Forms.Label
        Me.LB_BluetoothScanVisibility = New System.Windows.Forms.ListBox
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
        'L_BluetoothScanVisibility
        '
        Me.L_BluetoothScanVisibility.Location = New System.Drawing.Point(3, 30)
        Me.L_BluetoothScanVisibility.Name = "L_BluetoothScanVisibility"
        Me.L_BluetoothScanVisibility.Size = New System.Drawing.Size(100, 20)
        Me.L_BluetoothScanVisibility.Text = "Bluetooth scan"
        '
        'LB_BluetoothScanVisibility
        '
        Me.LB_BluetoothScanVisibility.Location = New System.Drawing.Point(105, 30)
        Me.LB_BluetoothScanVisibility.Name = "LB_BluetoothScanVisibility"
        Me.LB_BluetoothScanVisibility.Size = New System.Drawing.Size(150, 18)
        Me.LB_BluetoothScanVisibility.TabIndex = 1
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
        Me.BT_Cancel.Location = New System.Drawing.Point(150, 60)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(100, 20)
        Me.BT_Cancel.TabIndex = 3
        Me.BT_Cancel.Text = "Cancel"
        '
        'frmBluetoothSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.LB_BluetoothScanVisibility)
        Me.Controls.Add(Me.L_BluetoothScanVisibility)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmBluetoothSettings"
        Me.Text = "frmBluetoothSettings"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents L_BluetoothScanVisibility As System.Windows.Forms.Label
    Friend WithEvents LB_BluetoothScanVisibility As System.Windows.Forms.ListBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
End Class
