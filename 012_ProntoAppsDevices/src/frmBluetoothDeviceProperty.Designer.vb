Imports Microsoft.VisualBasic
Imports System
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBluetoothDeviceProperty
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

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.L_DeviceName = New System.Windows.Forms.Label
        Me.TB_DeviceName = New Pronto.Controls.TextBox
        Me.L_UserName = New System.Windows.Forms.Label
        Me.TB_UserName = New Pronto.Controls.TextBox
        Me.L_PIN = New System.Windows.Forms.Label
        Me.TB_PIN = New Pronto.Controls.TextBox
        Me.BT_OK = New System.Windows.Forms.Button
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.L_ChangeRole = New System.Windows.Forms.Label
        Me.LB_ChangeRole = New System.Windows.Forms.ListBox
        Me.SuspendLayout()
        '
        'L_DeviceName
        '
        Me.L_DeviceName.Location = New System.Drawing.Point(3, 33)
        Me.L_DeviceName.Name = "L_DeviceName"
        Me.L_DeviceName.Size = New System.Drawing.Size(86, 20)
        Me.L_DeviceName.Text = "&device name"
        '
        'TB_DeviceName
        '
        Me.TB_DeviceName.Location = New System.Drawing.Point(95, 33)
        Me.TB_DeviceName.Name = "TB_DeviceName"
        Me.TB_DeviceName.ReadOnly = True
        Me.TB_DeviceName.Size = New System.Drawing.Size(154, 23)
        Me.TB_DeviceName.TabIndex = 1
        '
        'L_UserName
        '
        Me.L_UserName.Location = New System.Drawing.Point(3, 58)
        Me.L_UserName.Name = "L_UserName"
        Me.L_UserName.Size = New System.Drawing.Size(86, 20)
        Me.L_UserName.Text = "&user name"
        '
        'TB_UserName
        '
        Me.TB_UserName.Location = New System.Drawing.Point(95, 58)
        Me.TB_UserName.Name = "TB_UserName"
        Me.TB_UserName.Size = New System.Drawing.Size(154, 23)
        Me.TB_UserName.TabIndex = 3
        '
        'L_PIN
        '
        Me.L_PIN.Location = New System.Drawing.Point(3, 83)
        Me.L_PIN.Name = "L_PIN"
        Me.L_PIN.Size = New System.Drawing.Size(86, 20)
        Me.L_PIN.Text = "&PIN"
        '
        'TB_PIN
        '
        Me.TB_PIN.Location = New System.Drawing.Point(95, 83)
        Me.TB_PIN.Name = "TB_PIN"
        Me.TB_PIN.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TB_PIN.Size = New System.Drawing.Size(154, 23)
        Me.TB_PIN.TabIndex = 5
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(3, 128)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(70, 20)
        Me.BT_OK.TabIndex = 6
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(95, 128)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(70, 20)
        Me.BT_Cancel.TabIndex = 7
        Me.BT_Cancel.Text = "Cancel"
        '
        'L_ChangeRole
        '
        Me.L_ChangeRole.Location = New System.Drawing.Point(3, 108)
        Me.L_ChangeRole.Name = "L_ChangeRole"
        Me.L_ChangeRole.Size = New System.Drawing.Size(86, 18)
        Me.L_ChangeRole.Text = "Role"
        '
        'LB_ChangeRole
        '
        Me.LB_ChangeRole.Location = New System.Drawing.Point(95, 108)
        Me.LB_ChangeRole.Name = "LB_ChangeRole"
        Me.LB_ChangeRole.Size = New System.Drawing.Size(154, 18)
        Me.LB_ChangeRole.TabIndex = 12
        '
        'frmBluetoothDeviceProperty
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.LB_ChangeRole)
        Me.Controls.Add(Me.L_ChangeRole)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.TB_PIN)
        Me.Controls.Add(Me.L_PIN)
        Me.Controls.Add(Me.TB_UserName)
        Me.Controls.Add(Me.L_UserName)
        Me.Controls.Add(Me.TB_DeviceName)
        Me.Controls.Add(Me.L_DeviceName)
        Me.Name = "frmBluetoothDeviceProperty"
        Me.Text = "frmBluetoothDeviceProperty"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents L_DeviceName As System.Windows.Forms.Label
    Friend WithEvents TB_DeviceName As Pronto.Controls.TextBox
    Friend WithEvents L_UserName As System.Windows.Forms.Label
    Friend WithEvents TB_UserName As Pronto.Controls.TextBox
    Friend WithEvents L_PIN As System.Windows.Forms.Label
    Friend WithEvents TB_PIN As Pronto.Controls.TextBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents L_ChangeRole As System.Windows.Forms.Label
    Friend WithEvents LB_ChangeRole As System.Windows.Forms.ListBox
End Class
