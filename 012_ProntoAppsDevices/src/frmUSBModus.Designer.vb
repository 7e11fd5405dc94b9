<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmUSBModus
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
        Me.BT_OK = New System.Windows.Forms.Button
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.L_USBModus = New System.Windows.Forms.Label
        Me.LB_USBModus = New System.Windows.Forms.ListBox
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MenuItem1)
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(30, 71)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(80, 24)
        Me.BT_OK.TabIndex = 2
        Me.BT_OK.Text = "&OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(140, 71)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(80, 24)
        Me.BT_Cancel.TabIndex = 3
        Me.BT_Cancel.Text = "&Cancel"
        '
        'L_USBModus
        '
        Me.L_USBModus.Location = New System.Drawing.Point(5, 30)
        Me.L_USBModus.Name = "L_USBModus"
        Me.L_USBModus.Size = New System.Drawing.Size(90, 18)
        Me.L_USBModus.Text = "USB Modus"
        '
        'LB_USBModus
        '
        Me.LB_USBModus.Location = New System.Drawing.Point(110, 30)
        Me.LB_USBModus.Name = "LB_USBModus"
        Me.LB_USBModus.Size = New System.Drawing.Size(143, 18)
        Me.LB_USBModus.TabIndex = 5
        '
        'MenuItem1
        '
        Me.MenuItem1.Text = "menu"
        '
        'frmUSBModus
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.LB_USBModus)
        Me.Controls.Add(Me.L_USBModus)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmUSBModus"
        Me.Text = "frmUSBModus"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents L_USBModus As System.Windows.Forms.Label
    Friend WithEvents LB_USBModus As System.Windows.Forms.ListBox
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
End Class
