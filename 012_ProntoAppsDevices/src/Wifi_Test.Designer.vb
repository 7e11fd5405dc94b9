<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Wifi_Test
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not components Is Nothing Then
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
        Me.TB_CurrentSSCR0ValueHex = New System.Windows.Forms.TextBox()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.BT_SETSSCR0 = New System.Windows.Forms.Button()
        Me.L_NewSSCR0Value = New System.Windows.Forms.Label()
        Me.TB_NewSSCR0Value = New System.Windows.Forms.TextBox()
        Me.BT_GetCurrentSSCR0Value = New System.Windows.Forms.Button()
        Me.L_CurrentSSCR0Value = New System.Windows.Forms.Label()
        Me.BT_OK = New System.Windows.Forms.Button()
        Me.L_NewSSCR1Value = New System.Windows.Forms.Label()
        Me.TB_NewSSCR1Value = New System.Windows.Forms.TextBox()
        Me.BT_SETSSCR1 = New System.Windows.Forms.Button()
        Me.L_CurrentSSCR1Value = New System.Windows.Forms.Label()
        Me.TB_CurrentSSCR1Value = New System.Windows.Forms.TextBox()
        Me.BT_GetCurrentSSCR1Value = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'TB_CurrentSSCR0ValueHex
        '
        Me.TB_CurrentSSCR0ValueHex.Location = New System.Drawing.Point(75, 60)
        Me.TB_CurrentSSCR0ValueHex.Name = "TB_CurrentSSCR0ValueHex"
        Me.TB_CurrentSSCR0ValueHex.ReadOnly = True
        Me.TB_CurrentSSCR0ValueHex.Size = New System.Drawing.Size(40, 23)
        Me.TB_CurrentSSCR0ValueHex.TabIndex = 7
        '
        'BT_SETSSCR0
        '
        Me.BT_SETSSCR0.Location = New System.Drawing.Point(120, 30)
        Me.BT_SETSSCR0.Name = "BT_SETSSCR0"
        Me.BT_SETSSCR0.Size = New System.Drawing.Size(71, 18)
        Me.BT_SETSSCR0.TabIndex = 2
        Me.BT_SETSSCR0.Text = "Set SSCR0"
        '
        'L_NewSSCR0Value
        '
        Me.L_NewSSCR0Value.Location = New System.Drawing.Point(3, 30)
        Me.L_NewSSCR0Value.Name = "L_NewSSCR0Value"
        Me.L_NewSSCR0Value.Size = New System.Drawing.Size(70, 18)
        Me.L_NewSSCR0Value.Text = "New SSCR0 Value Hex"
        '
        'TB_NewSSCR0Value
        '
        Me.TB_NewSSCR0Value.Location = New System.Drawing.Point(75, 30)
        Me.TB_NewSSCR0Value.Name = "TB_NewSSCR0Value"
        Me.TB_NewSSCR0Value.Size = New System.Drawing.Size(40, 23)
        Me.TB_NewSSCR0Value.TabIndex = 4
        '
        'BT_GetCurrentSSCR0Value
        '
        Me.BT_GetCurrentSSCR0Value.Location = New System.Drawing.Point(120, 60)
        Me.BT_GetCurrentSSCR0Value.Name = "BT_GetCurrentSSCR0Value"
        Me.BT_GetCurrentSSCR0Value.Size = New System.Drawing.Size(152, 18)
        Me.BT_GetCurrentSSCR0Value.TabIndex = 5
        Me.BT_GetCurrentSSCR0Value.Text = "Get Current SSCR0 Value"
        '
        'L_CurrentSSCR0Value
        '
        Me.L_CurrentSSCR0Value.Location = New System.Drawing.Point(3, 60)
        Me.L_CurrentSSCR0Value.Name = "L_CurrentSSCR0Value"
        Me.L_CurrentSSCR0Value.Size = New System.Drawing.Size(70, 18)
        Me.L_CurrentSSCR0Value.Text = "Current SSCR0 Value Hex"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(17, 152)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(84, 25)
        Me.BT_OK.TabIndex = 8
        Me.BT_OK.Text = "&OK"
        '
        'L_NewSSCR1Value
        '
        Me.L_NewSSCR1Value.Location = New System.Drawing.Point(3, 90)
        Me.L_NewSSCR1Value.Name = "L_NewSSCR1Value"
        Me.L_NewSSCR1Value.Size = New System.Drawing.Size(70, 18)
        Me.L_NewSSCR1Value.Text = "New SSCR1 Value Hex"
        '
        'TB_NewSSCR1Value
        '
        Me.TB_NewSSCR1Value.Location = New System.Drawing.Point(75, 90)
        Me.TB_NewSSCR1Value.Name = "TB_NewSSCR1Value"
        Me.TB_NewSSCR1Value.Size = New System.Drawing.Size(40, 23)
        Me.TB_NewSSCR1Value.TabIndex = 12
        '
        'BT_SETSSCR1
        '
        Me.BT_SETSSCR1.Location = New System.Drawing.Point(120, 90)
        Me.BT_SETSSCR1.Name = "BT_SETSSCR1"
        Me.BT_SETSSCR1.Size = New System.Drawing.Size(75, 18)
        Me.BT_SETSSCR1.TabIndex = 13
        Me.BT_SETSSCR1.Text = "SET SSCR1"
        '
        'L_CurrentSSCR1Value
        '
        Me.L_CurrentSSCR1Value.Location = New System.Drawing.Point(3, 120)
        Me.L_CurrentSSCR1Value.Name = "L_CurrentSSCR1Value"
        Me.L_CurrentSSCR1Value.Size = New System.Drawing.Size(70, 18)
        Me.L_CurrentSSCR1Value.Text = "Current SSCR1 Value Hex"
        '
        'TB_CurrentSSCR1Value
        '
        Me.TB_CurrentSSCR1Value.Location = New System.Drawing.Point(75, 120)
        Me.TB_CurrentSSCR1Value.Name = "TB_CurrentSSCR1Value"
        Me.TB_CurrentSSCR1Value.ReadOnly = True
        Me.TB_CurrentSSCR1Value.Size = New System.Drawing.Size(40, 23)
        Me.TB_CurrentSSCR1Value.TabIndex = 15
        '
        'BT_GetCurrentSSCR1Value
        '
        Me.BT_GetCurrentSSCR1Value.Location = New System.Drawing.Point(120, 120)
        Me.BT_GetCurrentSSCR1Value.Name = "BT_GetCurrentSSCR1Value"
        Me.BT_GetCurrentSSCR1Value.Size = New System.Drawing.Size(152, 18)
        Me.BT_GetCurrentSSCR1Value.TabIndex = 16
        Me.BT_GetCurrentSSCR1Value.Text = "Get Current SSCR1 Value"
        '
        'Wifi_Test
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_GetCurrentSSCR1Value)
        Me.Controls.Add(Me.TB_CurrentSSCR1Value)
        Me.Controls.Add(Me.L_CurrentSSCR1Value)
        Me.Controls.Add(Me.BT_SETSSCR1)
        Me.Controls.Add(Me.TB_NewSSCR1Value)
        Me.Controls.Add(Me.L_NewSSCR1Value)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.TB_CurrentSSCR0ValueHex)
        Me.Controls.Add(Me.L_CurrentSSCR0Value)
        Me.Controls.Add(Me.BT_GetCurrentSSCR0Value)
        Me.Controls.Add(Me.TB_NewSSCR0Value)
        Me.Controls.Add(Me.L_NewSSCR0Value)
        Me.Controls.Add(Me.BT_SETSSCR0)
        Me.Menu = Me.mainMenu1
        Me.Name = "Wifi_Test"
        Me.Text = "Wifi_Test"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BT_SETSSCR0 As System.Windows.Forms.Button
    Friend WithEvents L_NewSSCR0Value As System.Windows.Forms.Label
    Friend WithEvents TB_NewSSCR0Value As System.Windows.Forms.TextBox
    Friend WithEvents BT_GetCurrentSSCR0Value As System.Windows.Forms.Button
    Friend WithEvents L_CurrentSSCR0Value As System.Windows.Forms.Label
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents L_NewSSCR1Value As System.Windows.Forms.Label
    Friend WithEvents TB_NewSSCR1Value As System.Windows.Forms.TextBox
    Friend WithEvents BT_SETSSCR1 As System.Windows.Forms.Button
    Friend WithEvents L_CurrentSSCR1Value As System.Windows.Forms.Label
    Friend WithEvents TB_CurrentSSCR1Value As System.Windows.Forms.TextBox
    Friend WithEvents BT_GetCurrentSSCR1Value As System.Windows.Forms.Button
    Friend WithEvents TB_CurrentSSCR0ValueHex As System.Windows.Forms.TextBox
End Class
