<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRASManager
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.L_RASConnectionNames = New System.Windows.Forms.Label
        Me.LB_RASConnectionNames = New System.Windows.Forms.ListBox
        Me.BT_AddRASCOnnection = New System.Windows.Forms.Button
        Me.BT_DeleteRASCOnnection = New System.Windows.Forms.Button
        Me.BT_OK = New System.Windows.Forms.Button
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.BT_PropertyRASConnection = New System.Windows.Forms.Button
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
        'L_RASConnectionNames
        '
        Me.L_RASConnectionNames.Location = New System.Drawing.Point(16, 32)
        Me.L_RASConnectionNames.Name = "L_RASConnectionNames"
        Me.L_RASConnectionNames.Size = New System.Drawing.Size(262, 20)
        Me.L_RASConnectionNames.Text = "RAS connection names"
        '
        'LB_RASConnectionNames
        '
        Me.LB_RASConnectionNames.Location = New System.Drawing.Point(16, 55)
        Me.LB_RASConnectionNames.Name = "LB_RASConnectionNames"
        Me.LB_RASConnectionNames.Size = New System.Drawing.Size(133, 82)
        Me.LB_RASConnectionNames.TabIndex = 1
        '
        'BT_AddRASCOnnection
        '
        Me.BT_AddRASCOnnection.Location = New System.Drawing.Point(164, 55)
        Me.BT_AddRASCOnnection.Name = "BT_AddRASCOnnection"
        Me.BT_AddRASCOnnection.Size = New System.Drawing.Size(90, 20)
        Me.BT_AddRASCOnnection.TabIndex = 2
        Me.BT_AddRASCOnnection.Text = "Add..."
        '
        'BT_DeleteRASCOnnection
        '
        Me.BT_DeleteRASCOnnection.Location = New System.Drawing.Point(164, 88)
        Me.BT_DeleteRASCOnnection.Name = "BT_DeleteRASCOnnection"
        Me.BT_DeleteRASCOnnection.Size = New System.Drawing.Size(90, 20)
        Me.BT_DeleteRASCOnnection.TabIndex = 3
        Me.BT_DeleteRASCOnnection.Text = "delete..."
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(16, 154)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(90, 20)
        Me.BT_OK.TabIndex = 4
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(131, 154)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(90, 20)
        Me.BT_Cancel.TabIndex = 5
        Me.BT_Cancel.Text = "Cancel"
        '
        'BT_PropertyRASConnection
        '
        Me.BT_PropertyRASConnection.Location = New System.Drawing.Point(164, 117)
        Me.BT_PropertyRASConnection.Name = "BT_PropertyRASConnection"
        Me.BT_PropertyRASConnection.Size = New System.Drawing.Size(90, 20)
        Me.BT_PropertyRASConnection.TabIndex = 7
        Me.BT_PropertyRASConnection.Text = "show property..."
        '
        'frmRASManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_PropertyRASConnection)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.BT_DeleteRASCOnnection)
        Me.Controls.Add(Me.BT_AddRASCOnnection)
        Me.Controls.Add(Me.LB_RASConnectionNames)
        Me.Controls.Add(Me.L_RASConnectionNames)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmRASManager"
        Me.Text = "frmRASManager"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents L_RASConnectionNames As System.Windows.Forms.Label
    Friend WithEvents LB_RASConnectionNames As System.Windows.Forms.ListBox
    Friend WithEvents BT_AddRASCOnnection As System.Windows.Forms.Button
    Friend WithEvents BT_DeleteRASCOnnection As System.Windows.Forms.Button
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents BT_PropertyRASConnection As System.Windows.Forms.Button
End Class
