<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmGPRS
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
        Me.mainMenu1 = New System.Windows.Forms.MainMenu()
        Me.MI_MAIN = New System.Windows.Forms.MenuItem
        Me.MI_Start = New System.Windows.Forms.MenuItem
        Me.MI_Stop = New System.Windows.Forms.MenuItem
        Me.MI_NewRASEntry = New System.Windows.Forms.MenuItem
        Me.MI_Status = New System.Windows.Forms.MenuItem
        Me.MI_PhoneList = New System.Windows.Forms.MenuItem
        Me.MI_RASConnection = New System.Windows.Forms.MenuItem
        Me.L_Status = New System.Windows.Forms.Label()
        Me.TB_Status = New Pronto.Controls.TextBox()
        Me.L_phone = New System.Windows.Forms.Label()
        Me.LB_phone = New System.Windows.Forms.ListBox()
        Me.L_RASConnection = New System.Windows.Forms.Label()
        Me.LB_RASConnection = New System.Windows.Forms.ListBox()
        Me.BT_RASConnectionManager = New System.Windows.Forms.Button()
        Me.BT_Start = New System.Windows.Forms.Button()
        Me.BT_Stop = New System.Windows.Forms.Button()
        Me.L_Info = New System.Windows.Forms.Label()
        Me.TB_Info = New Pronto.Controls.TextBox()
        Me.TimerStatus = New System.Windows.Forms.Timer()
        Me.TimerAutoPowerOff = New System.Windows.Forms.Timer()
        Me.BT_OK = New System.Windows.Forms.Button()
        Me.BT_Cancel = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'mainMenu1
        '
        Me.mainMenu1.MenuItems.Add(Me.MI_MAIN)
        '
        'MI_MAIN
        '
        Me.MI_MAIN.MenuItems.Add(Me.MI_Start)
        Me.MI_MAIN.MenuItems.Add(Me.MI_Stop)
        Me.MI_MAIN.MenuItems.Add(Me.MI_NewRASEntry)
        Me.MI_MAIN.MenuItems.Add(Me.MI_Status)
        Me.MI_MAIN.MenuItems.Add(Me.MI_PhoneList)
        Me.MI_MAIN.MenuItems.Add(Me.MI_RASConnection)
        Me.MI_MAIN.Text = "&menu "
        '
        'MI_Start
        '
        Me.MI_Start.Text = "start s+B9"
        '
        'MI_Stop
        '
        Me.MI_Stop.Text = "s&top t+B9"
        '
        'MI_NewRASEntry
        '
        Me.MI_NewRASEntry.Text = "&new RAS connection entry n+B9"
        '
        'MI_Status
        '
        Me.MI_Status.Text = "stat&us u+B9"
        '
        'MI_PhoneList
        '
        Me.MI_PhoneList.Text = "bluetooth &phone list p+B9"
        '
        'MI_RASConnection
        '
        Me.MI_RASConnection.Text = "RAS connect&ion i+B9 "
        '
        'L_Status
        '
        Me.L_Status.Location = New System.Drawing.Point(3, 30)
        Me.L_Status.Name = "L_Status"
        Me.L_Status.Size = New System.Drawing.Size(95, 18)
        Me.L_Status.Text = "Status"
        '
        'TB_Status
        '
        Me.TB_Status.Location = New System.Drawing.Point(100, 30)
        Me.TB_Status.Name = "TB_Status"
        Me.TB_Status.ReadOnly = True
        Me.TB_Status.Size = New System.Drawing.Size(200, 23)
        Me.TB_Status.TabIndex = 1
        '
        'L_phone
        '
        Me.L_phone.Location = New System.Drawing.Point(3, 55)
        Me.L_phone.Name = "L_phone"
        Me.L_phone.Size = New System.Drawing.Size(95, 18)
        Me.L_phone.Text = "regsitered Bluetooth phone"
        '
        'LB_phone
        '
        Me.LB_phone.Location = New System.Drawing.Point(100, 55)
        Me.LB_phone.Name = "LB_phone"
        Me.LB_phone.Size = New System.Drawing.Size(200, 18)
        Me.LB_phone.TabIndex = 3
        '
        'L_RASConnection
        '
        Me.L_RASConnection.Location = New System.Drawing.Point(1, 75)
        Me.L_RASConnection.Name = "L_RASConnection"
        Me.L_RASConnection.Size = New System.Drawing.Size(110, 24)
        Me.L_RASConnection.Text = "RAS connection"
        '
        'LB_RASConnection
        '
        Me.LB_RASConnection.Location = New System.Drawing.Point(115, 75)
        Me.LB_RASConnection.Name = "LB_RASConnection"
        Me.LB_RASConnection.Size = New System.Drawing.Size(70, 18)
        Me.LB_RASConnection.TabIndex = 6
        '
        'BT_RASConnectionManager
        '
        Me.BT_RASConnectionManager.Location = New System.Drawing.Point(190, 75)
        Me.BT_RASConnectionManager.Name = "BT_RASConnectionManager"
        Me.BT_RASConnectionManager.Size = New System.Drawing.Size(90, 20)
        Me.BT_RASConnectionManager.TabIndex = 7
        Me.BT_RASConnectionManager.Text = "RAS connection manager"
        '
        'BT_Start
        '
        Me.BT_Start.Location = New System.Drawing.Point(10, 95)
        Me.BT_Start.Name = "BT_Start"
        Me.BT_Start.Size = New System.Drawing.Size(120, 20)
        Me.BT_Start.TabIndex = 8
        Me.BT_Start.Text = "start"
        '
        'BT_Stop
        '
        Me.BT_Stop.Location = New System.Drawing.Point(140, 95)
        Me.BT_Stop.Name = "BT_Stop"
        Me.BT_Stop.Size = New System.Drawing.Size(120, 20)
        Me.BT_Stop.TabIndex = 9
        Me.BT_Stop.Text = "stop"
        '
        'L_Info
        '
        Me.L_Info.Location = New System.Drawing.Point(1, 115)
        Me.L_Info.Name = "L_Info"
        Me.L_Info.Size = New System.Drawing.Size(50, 20)
        Me.L_Info.Text = "info"
        '
        'TB_Info
        '
        Me.TB_Info.Location = New System.Drawing.Point(68, 115)
        Me.TB_Info.Name = "TB_Info"
        Me.TB_Info.ReadOnly = True
        Me.TB_Info.Size = New System.Drawing.Size(230, 23)
        Me.TB_Info.TabIndex = 11
        '
        'TimerStatus
        '
        Me.TimerStatus.Interval = 1000
        '
        'TimerAutoPowerOff
        '
        Me.TimerAutoPowerOff.Interval = 20000
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(10, 140)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(80, 20)
        Me.BT_OK.TabIndex = 16
        Me.BT_OK.Text = "OK"
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(100, 140)
        Me.BT_Cancel.Name = "BT_Cancel"
        Me.BT_Cancel.Size = New System.Drawing.Size(80, 20)
        Me.BT_Cancel.TabIndex = 17
        Me.BT_Cancel.Text = "Cancel"
        '
        'frmGPRS
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.TB_Info)
        Me.Controls.Add(Me.L_Info)
        Me.Controls.Add(Me.BT_Stop)
        Me.Controls.Add(Me.BT_Start)
        Me.Controls.Add(Me.BT_RASConnectionManager)
        Me.Controls.Add(Me.LB_RASConnection)
        Me.Controls.Add(Me.L_RASConnection)
        Me.Controls.Add(Me.LB_phone)
        Me.Controls.Add(Me.L_phone)
        Me.Controls.Add(Me.TB_Status)
        Me.Controls.Add(Me.L_Status)
        Me.Menu = Me.mainMenu1
        Me.Name = "frmGPRS"
        Me.Text = "frmGPRS"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents MI_MAIN As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Stop As System.Windows.Forms.MenuItem
    Friend WithEvents MI_NewRASEntry As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Status As System.Windows.Forms.MenuItem
    Friend WithEvents MI_PhoneList As System.Windows.Forms.MenuItem
    Friend WithEvents MI_RASConnection As System.Windows.Forms.MenuItem
    Friend WithEvents L_Status As System.Windows.Forms.Label
    Friend WithEvents TB_Status As Pronto.Controls.TextBox
    Friend WithEvents L_phone As System.Windows.Forms.Label
    Friend WithEvents LB_phone As System.Windows.Forms.ListBox
    Friend WithEvents L_RASConnection As System.Windows.Forms.Label
    Friend WithEvents LB_RASConnection As System.Windows.Forms.ListBox
    Friend WithEvents BT_RASConnectionManager As System.Windows.Forms.Button
    Friend WithEvents BT_Start As System.Windows.Forms.Button
    Friend WithEvents BT_Stop As System.Windows.Forms.Button
    Friend WithEvents L_Info As System.Windows.Forms.Label
    Friend WithEvents TB_Info As Pronto.Controls.TextBox
    Friend WithEvents MI_Start As System.Windows.Forms.MenuItem
    Friend WithEvents TimerStatus As System.Windows.Forms.Timer
    Friend WithEvents TimerAutoPowerOff As System.Windows.Forms.Timer
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button

End Class
