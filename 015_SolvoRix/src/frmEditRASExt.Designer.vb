<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmEditRASExt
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
        Me.L_ATCommandsBeforeDialing = New System.Windows.Forms.Label
        Me.TB_ATCommandsBeforeDialing = New Pronto.Controls.TextBox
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
        'L_ATCommandsBeforeDialing
        '
        Me.L_ATCommandsBeforeDialing.Location = New System.Drawing.Point(1, 30)
        Me.L_ATCommandsBeforeDialing.Name = "L_ATCommandsBeforeDialing"
        Me.L_ATCommandsBeforeDialing.Size = New System.Drawing.Size(120, 18)
        Me.L_ATCommandsBeforeDialing.Text = "AT commands before dialing"
        '
        'TB_ATCommandsBeforeDialing
        '
        Me.TB_ATCommandsBeforeDialing.Location = New System.Drawing.Point(123, 30)
        Me.TB_ATCommandsBeforeDialing.Name = "TB_ATCommandsBeforeDialing"
        Me.TB_ATCommandsBeforeDialing.Size = New System.Drawing.Size(150, 23)
        Me.TB_ATCommandsBeforeDialing.TabIndex = 1
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(5, 70)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(100, 20)
        Me.BT_OK.TabIndex = 2
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(160, 70)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(100, 20)
        Me.BT_Cancel.TabIndex = 3
        Me.BT_Cancel.Text = "Cancel"
        '
        'frmEditRASExt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.TB_ATCommandsBeforeDialing)
        Me.Controls.Add(Me.L_ATCommandsBeforeDialing)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmEditRASExt"
        Me.Text = "frmEditRASExt"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents L_ATCommandsBeforeDialing As System.Windows.Forms.Label
    Friend WithEvents TB_ATCommandsBeforeDialing As Pronto.Controls.TextBox
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
End Class
