<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmConnectionOptions
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents txtPassword As Pronto.Controls.TextBox
    Friend WithEvents lblPass As System.Windows.Forms.Label
    Friend WithEvents lblAuthPort As System.Windows.Forms.Label
    Friend WithEvents txtPort As Pronto.Controls.TextBox
    Friend WithEvents lblIP As System.Windows.Forms.Label
    Friend WithEvents txtIP As Pronto.Controls.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents lblSerialPortSpeed As System.Windows.Forms.Label
    Friend WithEvents lstSerialPortSpeed As System.Windows.Forms.ListBox
    Friend WithEvents lstConnectionType As System.Windows.Forms.ListBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblConnType = New System.Windows.Forms.Label
        Me.txtPassword = New Pronto.Controls.TextBox
        Me.lblPass = New System.Windows.Forms.Label
        Me.lblAuthPort = New System.Windows.Forms.Label
        Me.txtPort = New Pronto.Controls.TextBox
        Me.lblIP = New System.Windows.Forms.Label
        Me.txtIP = New Pronto.Controls.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.lblSerialPortSpeed = New System.Windows.Forms.Label
        Me.lstSerialPortSpeed = New System.Windows.Forms.ListBox
        Me.lstConnectionType = New System.Windows.Forms.ListBox
        Me.btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblConnType
        '
        Me.lblConnType.Location = New System.Drawing.Point(16, 8)
        Me.lblConnType.Name = "lblConnType"
        Me.lblConnType.Size = New System.Drawing.Size(108, 20)
        Me.lblConnType.Text = "Connection type:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(201, 58)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(76, 23)
        Me.txtPassword.TabIndex = 4
        '
        'lblPass
        '
        Me.lblPass.Location = New System.Drawing.Point(138, 58)
        Me.lblPass.Name = "lblPass"
        Me.lblPass.Size = New System.Drawing.Size(64, 16)
        Me.lblPass.Text = "&Password:"
        '
        'lblAuthPort
        '
        Me.lblAuthPort.Location = New System.Drawing.Point(4, 58)
        Me.lblAuthPort.Name = "lblAuthPort"
        Me.lblAuthPort.Size = New System.Drawing.Size(77, 16)
        Me.lblAuthPort.Text = "TCPIP Port:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(81, 58)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(46, 23)
        Me.txtPort.TabIndex = 7
        Me.txtPort.Text = "45310"
        '
        'lblIP
        '
        Me.lblIP.Location = New System.Drawing.Point(12, 30)
        Me.lblIP.Name = "lblIP"
        Me.lblIP.Size = New System.Drawing.Size(69, 23)
        Me.lblIP.Text = "IP or URL:"
        '
        'txtIP
        '
        Me.txtIP.Location = New System.Drawing.Point(81, 30)
        Me.txtIP.Name = "txtIP"
        Me.txtIP.Size = New System.Drawing.Size(168, 23)
        Me.txtIP.TabIndex = 9
        Me.txtIP.Text = "192.168.55.100"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(132, 130)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(56, 21)
        Me.btnOK.TabIndex = 3
        Me.btnOK.Text = "OK"
        '
        'lblSerialPortSpeed
        '
        Me.lblSerialPortSpeed.Location = New System.Drawing.Point(0, 86)
        Me.lblSerialPortSpeed.Name = "lblSerialPortSpeed"
        Me.lblSerialPortSpeed.Size = New System.Drawing.Size(115, 20)
        Me.lblSerialPortSpeed.Text = "Serial port speed:"
        '
        'lstSerialPortSpeed
        '
        Me.lstSerialPortSpeed.Items.Add("9600")
        Me.lstSerialPortSpeed.Items.Add("19200")
        Me.lstSerialPortSpeed.Items.Add("38400")
        Me.lstSerialPortSpeed.Items.Add("57600")
        Me.lstSerialPortSpeed.Items.Add("115200")
        Me.lstSerialPortSpeed.Location = New System.Drawing.Point(111, 86)
        Me.lstSerialPortSpeed.Name = "lstSerialPortSpeed"
        Me.lstSerialPortSpeed.Size = New System.Drawing.Size(112, 34)
        Me.lstSerialPortSpeed.TabIndex = 1
        '
        'lstConnectionType
        '
        Me.lstConnectionType.Location = New System.Drawing.Point(136, 8)
        Me.lstConnectionType.Name = "lstConnectionType"
        Me.lstConnectionType.Size = New System.Drawing.Size(140, 18)
        Me.lstConnectionType.TabIndex = 0
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(194, 130)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(71, 21)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        '
        'frmConnectionOptions
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(284, 158)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.lstConnectionType)
        Me.Controls.Add(Me.lstSerialPortSpeed)
        Me.Controls.Add(Me.lblSerialPortSpeed)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblPass)
        Me.Controls.Add(Me.lblAuthPort)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.lblIP)
        Me.Controls.Add(Me.txtIP)
        Me.Controls.Add(Me.lblConnType)
        Me.Name = "frmConnectionOptions"
        Me.Text = "frmConnectionOptions"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblConnType As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button
End Class
