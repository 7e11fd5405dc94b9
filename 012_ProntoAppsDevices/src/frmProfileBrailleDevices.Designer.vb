<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProfileBrailleDevices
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
        Me.CB_ExternBrailleDeviceSwitch = New System.Windows.Forms.CheckBox()
        Me.L_ProfileList = New System.Windows.Forms.Label()
        Me.LB_ProfileList = New System.Windows.Forms.ListBox()
        Me.BT_AddProfile = New System.Windows.Forms.Button()
        Me.BT_DeleteProfile = New System.Windows.Forms.Button()
        Me.BT_ProfileProperty = New System.Windows.Forms.Button()
        Me.BT_OK = New System.Windows.Forms.Button()
        Me.BT_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'CB_ExternBrailleDeviceSwitch
        '
        Me.CB_ExternBrailleDeviceSwitch.Location = New System.Drawing.Point(15, 3)
        Me.CB_ExternBrailleDeviceSwitch.Name = "CB_ExternBrailleDeviceSwitch"
        Me.CB_ExternBrailleDeviceSwitch.Size = New System.Drawing.Size(265, 22)
        Me.CB_ExternBrailleDeviceSwitch.TabIndex = 0
        Me.CB_ExternBrailleDeviceSwitch.Text = "extern & braille device"
        '
        'L_ProfileList
        '
        Me.L_ProfileList.Location = New System.Drawing.Point(15, 28)
        Me.L_ProfileList.Name = "L_ProfileList"
        Me.L_ProfileList.Size = New System.Drawing.Size(280, 20)
        Me.L_ProfileList.Text = "profiles &extern braille devices"
        '
        'LB_ProfileList
        '
        Me.LB_ProfileList.Location = New System.Drawing.Point(15, 51)
        Me.LB_ProfileList.Name = "LB_ProfileList"
        Me.LB_ProfileList.Size = New System.Drawing.Size(171, 82)
        Me.LB_ProfileList.TabIndex = 2
        '
        'BT_AddProfile
        '
        Me.BT_AddProfile.Location = New System.Drawing.Point(192, 51)
        Me.BT_AddProfile.Name = "BT_AddProfile"
        Me.BT_AddProfile.Size = New System.Drawing.Size(120, 20)
        Me.BT_AddProfile.TabIndex = 3
        Me.BT_AddProfile.Text = "&add profile..."
        '
        'BT_DeleteProfile
        '
        Me.BT_DeleteProfile.Location = New System.Drawing.Point(192, 77)
        Me.BT_DeleteProfile.Name = "BT_DeleteProfile"
        Me.BT_DeleteProfile.Size = New System.Drawing.Size(120, 20)
        Me.BT_DeleteProfile.TabIndex = 4
        Me.BT_DeleteProfile.Text = "&delete profile..."
        '
        'BT_ProfileProperty
        '
        Me.BT_ProfileProperty.Location = New System.Drawing.Point(192, 103)
        Me.BT_ProfileProperty.Name = "BT_ProfileProperty"
        Me.BT_ProfileProperty.Size = New System.Drawing.Size(120, 20)
        Me.BT_ProfileProperty.TabIndex = 5
        Me.BT_ProfileProperty.Text = "&property..."
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(15, 139)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(120, 20)
        Me.BT_OK.TabIndex = 6
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(160, 139)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(120, 20)
        Me.BT_Cancel.TabIndex = 8
        Me.BT_Cancel.Text = "Cancel"
        '
        'frmProfileBrailleDevices
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.BT_ProfileProperty)
        Me.Controls.Add(Me.BT_DeleteProfile)
        Me.Controls.Add(Me.BT_AddProfile)
        Me.Controls.Add(Me.LB_ProfileList)
        Me.Controls.Add(Me.L_ProfileList)
        Me.Controls.Add(Me.CB_ExternBrailleDeviceSwitch)
        Me.Name = "frmProfileBrailleDevices"
        Me.Text = "frmProfileBrailleDevices"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CB_ExternBrailleDeviceSwitch As System.Windows.Forms.CheckBox
    Friend WithEvents L_ProfileList As System.Windows.Forms.Label
    Friend WithEvents LB_ProfileList As System.Windows.Forms.ListBox
    Friend WithEvents BT_AddProfile As System.Windows.Forms.Button
    Friend WithEvents BT_DeleteProfile As System.Windows.Forms.Button
    Friend WithEvents BT_ProfileProperty As System.Windows.Forms.Button
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button

End Class
