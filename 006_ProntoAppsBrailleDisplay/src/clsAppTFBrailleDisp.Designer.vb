Partial Public Class clsAppTFBrailleDisp
    Inherits System.Windows.Forms.Form

    'Die Form überschreibt den Löschvorgang der Basisklasse, um Komponenten zu bereinigen.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Wird vom Windows Form-Designer benötigt
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents ListBox1 As System.Windows.Forms.ListBox
    Friend WithEvents MI_StartActiveSync As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Stop As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Connection As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ConnBT As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ConnSER As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ConnActiveSync As System.Windows.Forms.MenuItem
    Friend WithEvents MI_StartSerial As System.Windows.Forms.MenuItem
    Friend WithEvents MI_StartBluetooth As System.Windows.Forms.MenuItem
    Friend WithEvents MI_ConnHID As System.Windows.Forms.MenuItem
    Friend WithEvents MI_StartHID As System.Windows.Forms.MenuItem
    Friend WithEvents TimerTest As System.Windows.Forms.Timer
    Friend WithEvents TimerAutoPowerOff As System.Windows.Forms.Timer

    'HINWEIS: Die folgende Prozedur ist für den Windows Form-Designer erforderlich
    'Kann mit dem Windows Form-Designer modifiziert werden.
    'Die Verwendung des Code-Editors zur Bearbeitung ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MI_StartBluetooth = New System.Windows.Forms.MenuItem
        Me.MI_StartSerial = New System.Windows.Forms.MenuItem
        Me.MI_StartActiveSync = New System.Windows.Forms.MenuItem
        Me.MI_StartHID = New System.Windows.Forms.MenuItem
        Me.MI_Stop = New System.Windows.Forms.MenuItem
        Me.MI_Connection = New System.Windows.Forms.MenuItem
        Me.MI_ConnBT = New System.Windows.Forms.MenuItem
        Me.MI_ConnSER = New System.Windows.Forms.MenuItem
        Me.MI_ConnActiveSync = New System.Windows.Forms.MenuItem
        Me.MI_ConnHID = New System.Windows.Forms.MenuItem
        Me.ListBox1 = New System.Windows.Forms.ListBox
        Me.TimerAutoPowerOff = New System.Windows.Forms.Timer
        Me.TimerTest = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MenuItem1)
        '
        'MenuItem1
        '
        Me.MenuItem1.MenuItems.Add(Me.MI_StartBluetooth)
        Me.MenuItem1.MenuItems.Add(Me.MI_StartSerial)
        Me.MenuItem1.MenuItems.Add(Me.MI_StartActiveSync)
        Me.MenuItem1.MenuItems.Add(Me.MI_StartHID)
        Me.MenuItem1.MenuItems.Add(Me.MI_Stop)
        Me.MenuItem1.MenuItems.Add(Me.MI_Connection)
        Me.MenuItem1.Text = "Menu"
        '
        'MI_StartBluetooth
        '
        Me.MI_StartBluetooth.Enabled = False
        Me.MI_StartBluetooth.Text = "Start Bluetooth"
        '
        'MI_StartSerial
        '
        Me.MI_StartSerial.Enabled = False
        Me.MI_StartSerial.Text = "Start serial"
        '
        'MI_StartActiveSync
        '
        Me.MI_StartActiveSync.Enabled = False
        Me.MI_StartActiveSync.Text = "Start active sync"
        '
        'MI_StartHID
        '
        Me.MI_StartHID.Enabled = False
        Me.MI_StartHID.Text = "Start HID"
        '
        'MI_Stop
        '
        Me.MI_Stop.Checked = True
        Me.MI_Stop.Text = "Stop"
        '
        'MI_Connection
        '
        Me.MI_Connection.MenuItems.Add(Me.MI_ConnBT)
        Me.MI_Connection.MenuItems.Add(Me.MI_ConnSER)
        Me.MI_Connection.MenuItems.Add(Me.MI_ConnActiveSync)
        Me.MI_Connection.MenuItems.Add(Me.MI_ConnHID)
        Me.MI_Connection.Text = "Connection"
        '
        'MI_ConnBT
        '
        Me.MI_ConnBT.Text = "Bluetooth"
        '
        'MI_ConnSER
        '
        Me.MI_ConnSER.Text = "Serial"
        '
        'MI_ConnActiveSync
        '
        Me.MI_ConnActiveSync.Text = "Activesync"
        '
        'MI_ConnHID
        '
        Me.MI_ConnHID.Text = "HID"
        '
        'ListBox1
        '
        Me.ListBox1.Enabled = False
        Me.ListBox1.Location = New System.Drawing.Point(0, 24)
        Me.ListBox1.Name = "ListBox1"
        Me.ListBox1.Size = New System.Drawing.Size(312, 178)
        Me.ListBox1.TabIndex = 0
        '
        'TimerAutoPowerOff
        '
        Me.TimerAutoPowerOff.Interval = 20000
        '
        'TimerTest
        '
        Me.TimerTest.Interval = 2000
        '
        'clsAppTFBrailleDisp
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.ListBox1)
        Me.Menu = Me.MainMenu1
        Me.Name = "clsAppTFBrailleDisp"
        Me.Text = "Braille display"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
