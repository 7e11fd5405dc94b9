<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Wifi_Details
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.L_Signal = New System.Windows.Forms.Label
        Me.TB_Signal = New Pronto.Controls.TextBox
        Me.L_DHCP = New System.Windows.Forms.Label
        Me.TB_Subnet = New Pronto.Controls.TextBox
        Me.L_Subnet = New System.Windows.Forms.Label
        Me.TB_IP = New Pronto.Controls.TextBox
        Me.L_IP = New System.Windows.Forms.Label
        Me.TB_MacSrv = New Pronto.Controls.TextBox
        Me.L_MacSrv = New System.Windows.Forms.Label
        Me.BT_OK = New System.Windows.Forms.Button
        Me.TB_MacPronto = New Pronto.Controls.TextBox
        Me.L_MacPronto = New System.Windows.Forms.Label
        Me.BT_FindVisibleNW = New System.Windows.Forms.Button
        Me.LB_DHCP = New System.Windows.Forms.ListBox
        Me.L_Gateway = New System.Windows.Forms.Label
        Me.LB_Gateway = New System.Windows.Forms.ListBox
        Me.L_WinsServers = New System.Windows.Forms.Label
        Me.LB_WinsServers = New System.Windows.Forms.ListBox
        Me.L_Channel = New System.Windows.Forms.Label
        Me.TB_Channel = New Pronto.Controls.TextBox
        Me.L_Speed = New System.Windows.Forms.Label
        Me.TB_Speed = New Pronto.Controls.TextBox
        Me.L_RadioFrequency = New System.Windows.Forms.Label
        Me.TB_RadioFrequency = New Pronto.Controls.TextBox
        Me.L_BytesReceived = New System.Windows.Forms.Label
        Me.TB_BytesReceived = New Pronto.Controls.TextBox
        Me.L_BytesSent = New System.Windows.Forms.Label
        Me.TB_BytesSent = New Pronto.Controls.TextBox
        Me.L_IncomingPacketsWithErrors = New System.Windows.Forms.Label
        Me.TB_IncomingPacketsWithErrors = New Pronto.Controls.TextBox
        Me.L_OutputQueueLength = New System.Windows.Forms.Label
        Me.TB_OutputQueueLength = New Pronto.Controls.TextBox
        Me.L_DHCPLeaseExpires = New System.Windows.Forms.Label
        Me.TB_DHCPLeaseExpires = New Pronto.Controls.TextBox
        Me.L_DHCPLeaseObtained = New System.Windows.Forms.Label
        Me.TB_DHCPLeaseObtained = New Pronto.Controls.TextBox
        Me.SuspendLayout()
        '
        'L_Signal
        '
        Me.L_Signal.Location = New System.Drawing.Point(3, -1)
        Me.L_Signal.Name = "L_Signal"
        Me.L_Signal.Size = New System.Drawing.Size(100, 20)
        Me.L_Signal.Text = "signal"
        '
        'TB_Signal
        '
        Me.TB_Signal.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.TB_Signal.Location = New System.Drawing.Point(121, -1)
        Me.TB_Signal.Name = "TB_Signal"
        Me.TB_Signal.ReadOnly = True
        Me.TB_Signal.Size = New System.Drawing.Size(166, 21)
        Me.TB_Signal.TabIndex = 1
        '
        'L_DHCP
        '
        Me.L_DHCP.Location = New System.Drawing.Point(45, 41)
        Me.L_DHCP.Name = "L_DHCP"
        Me.L_DHCP.Size = New System.Drawing.Size(20, 20)
        Me.L_DHCP.Text = "DHCP srv"
        '
        'TB_Subnet
        '
        Me.TB_Subnet.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.TB_Subnet.Location = New System.Drawing.Point(24, 41)
        Me.TB_Subnet.Name = "TB_Subnet"
        Me.TB_Subnet.ReadOnly = True
        Me.TB_Subnet.Size = New System.Drawing.Size(20, 21)
        Me.TB_Subnet.TabIndex = 6
        '
        'L_Subnet
        '
        Me.L_Subnet.Location = New System.Drawing.Point(3, 41)
        Me.L_Subnet.Name = "L_Subnet"
        Me.L_Subnet.Size = New System.Drawing.Size(20, 20)
        Me.L_Subnet.Text = "subnet"
        '
        'TB_IP
        '
        Me.TB_IP.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.TB_IP.Location = New System.Drawing.Point(121, 20)
        Me.TB_IP.Name = "TB_IP"
        Me.TB_IP.ReadOnly = True
        Me.TB_IP.Size = New System.Drawing.Size(166, 21)
        Me.TB_IP.TabIndex = 9
        '
        'L_IP
        '
        Me.L_IP.Location = New System.Drawing.Point(3, 20)
        Me.L_IP.Name = "L_IP"
        Me.L_IP.Size = New System.Drawing.Size(100, 20)
        Me.L_IP.Text = "IP Pronto!"
        '
        'TB_MacSrv
        '
        Me.TB_MacSrv.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.TB_MacSrv.Location = New System.Drawing.Point(121, 89)
        Me.TB_MacSrv.Name = "TB_MacSrv"
        Me.TB_MacSrv.ReadOnly = True
        Me.TB_MacSrv.Size = New System.Drawing.Size(166, 21)
        Me.TB_MacSrv.TabIndex = 12
        '
        'L_MacSrv
        '
        Me.L_MacSrv.Location = New System.Drawing.Point(3, 89)
        Me.L_MacSrv.Name = "L_MacSrv"
        Me.L_MacSrv.Size = New System.Drawing.Size(100, 20)
        Me.L_MacSrv.Text = "MAC server"
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(111, 152)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 20)
        Me.BT_OK.TabIndex = 14
        Me.BT_OK.Text = "OK"
        '
        'TB_MacPronto
        '
        Me.TB_MacPronto.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.TB_MacPronto.Location = New System.Drawing.Point(121, 110)
        Me.TB_MacPronto.Name = "TB_MacPronto"
        Me.TB_MacPronto.ReadOnly = True
        Me.TB_MacPronto.Size = New System.Drawing.Size(166, 21)
        Me.TB_MacPronto.TabIndex = 21
        '
        'L_MacPronto
        '
        Me.L_MacPronto.Location = New System.Drawing.Point(3, 110)
        Me.L_MacPronto.Name = "L_MacPronto"
        Me.L_MacPronto.Size = New System.Drawing.Size(100, 20)
        Me.L_MacPronto.Text = "MAC Pronto!"
        '
        'BT_FindVisibleNW
        '
        Me.BT_FindVisibleNW.Location = New System.Drawing.Point(3, 131)
        Me.BT_FindVisibleNW.Name = "BT_FindVisibleNW"
        Me.BT_FindVisibleNW.Size = New System.Drawing.Size(284, 20)
        Me.BT_FindVisibleNW.TabIndex = 28
        Me.BT_FindVisibleNW.Text = "find visible networks"
        '
        'LB_DHCP
        '
        Me.LB_DHCP.Location = New System.Drawing.Point(66, 41)
        Me.LB_DHCP.Name = "LB_DHCP"
        Me.LB_DHCP.Size = New System.Drawing.Size(20, 18)
        Me.LB_DHCP.TabIndex = 35
        '
        'L_Gateway
        '
        Me.L_Gateway.Location = New System.Drawing.Point(87, 41)
        Me.L_Gateway.Name = "L_Gateway"
        Me.L_Gateway.Size = New System.Drawing.Size(20, 20)
        Me.L_Gateway.Text = "Gateway"
        '
        'LB_Gateway
        '
        Me.LB_Gateway.Location = New System.Drawing.Point(108, 41)
        Me.LB_Gateway.Name = "LB_Gateway"
        Me.LB_Gateway.Size = New System.Drawing.Size(20, 18)
        Me.LB_Gateway.TabIndex = 37
        '
        'L_WinsServers
        '
        Me.L_WinsServers.Location = New System.Drawing.Point(129, 41)
        Me.L_WinsServers.Name = "L_WinsServers"
        Me.L_WinsServers.Size = New System.Drawing.Size(20, 22)
        Me.L_WinsServers.Text = "WinsServers"
        '
        'LB_WinsServers
        '
        Me.LB_WinsServers.Location = New System.Drawing.Point(150, 41)
        Me.LB_WinsServers.Name = "LB_WinsServers"
        Me.LB_WinsServers.Size = New System.Drawing.Size(20, 18)
        Me.LB_WinsServers.TabIndex = 39
        '
        'L_Channel
        '
        Me.L_Channel.Location = New System.Drawing.Point(171, 41)
        Me.L_Channel.Name = "L_Channel"
        Me.L_Channel.Size = New System.Drawing.Size(20, 20)
        Me.L_Channel.Text = "Channel"
        '
        'TB_Channel
        '
        Me.TB_Channel.Location = New System.Drawing.Point(192, 41)
        Me.TB_Channel.Name = "TB_Channel"
        Me.TB_Channel.ReadOnly = True
        Me.TB_Channel.Size = New System.Drawing.Size(20, 23)
        Me.TB_Channel.TabIndex = 48
        '
        'L_Speed
        '
        Me.L_Speed.Location = New System.Drawing.Point(213, 41)
        Me.L_Speed.Name = "L_Speed"
        Me.L_Speed.Size = New System.Drawing.Size(20, 20)
        Me.L_Speed.Text = "Speed"
        '
        'TB_Speed
        '
        Me.TB_Speed.Location = New System.Drawing.Point(234, 41)
        Me.TB_Speed.Name = "TB_Speed"
        Me.TB_Speed.ReadOnly = True
        Me.TB_Speed.Size = New System.Drawing.Size(20, 23)
        Me.TB_Speed.TabIndex = 50
        '
        'L_RadioFrequency
        '
        Me.L_RadioFrequency.Location = New System.Drawing.Point(255, 41)
        Me.L_RadioFrequency.Name = "L_RadioFrequency"
        Me.L_RadioFrequency.Size = New System.Drawing.Size(20, 20)
        Me.L_RadioFrequency.Text = "Radio Frequency"
        '
        'TB_RadioFrequency
        '
        Me.TB_RadioFrequency.Location = New System.Drawing.Point(276, 41)
        Me.TB_RadioFrequency.Name = "TB_RadioFrequency"
        Me.TB_RadioFrequency.ReadOnly = True
        Me.TB_RadioFrequency.Size = New System.Drawing.Size(20, 23)
        Me.TB_RadioFrequency.TabIndex = 52
        '
        'L_BytesReceived
        '
        Me.L_BytesReceived.Location = New System.Drawing.Point(3, 65)
        Me.L_BytesReceived.Name = "L_BytesReceived"
        Me.L_BytesReceived.Size = New System.Drawing.Size(20, 20)
        Me.L_BytesReceived.Text = "Bytes Received"
        '
        'TB_BytesReceived
        '
        Me.TB_BytesReceived.Location = New System.Drawing.Point(24, 65)
        Me.TB_BytesReceived.Name = "TB_BytesReceived"
        Me.TB_BytesReceived.ReadOnly = True
        Me.TB_BytesReceived.Size = New System.Drawing.Size(20, 23)
        Me.TB_BytesReceived.TabIndex = 54
        '
        'L_BytesSent
        '
        Me.L_BytesSent.Location = New System.Drawing.Point(45, 65)
        Me.L_BytesSent.Name = "L_BytesSent"
        Me.L_BytesSent.Size = New System.Drawing.Size(20, 20)
        Me.L_BytesSent.Text = "Bytes sent"
        '
        'TB_BytesSent
        '
        Me.TB_BytesSent.Location = New System.Drawing.Point(66, 65)
        Me.TB_BytesSent.Name = "TB_BytesSent"
        Me.TB_BytesSent.ReadOnly = True
        Me.TB_BytesSent.Size = New System.Drawing.Size(20, 23)
        Me.TB_BytesSent.TabIndex = 56
        '
        'L_IncomingPacketsWithErrors
        '
        Me.L_IncomingPacketsWithErrors.Location = New System.Drawing.Point(87, 65)
        Me.L_IncomingPacketsWithErrors.Name = "L_IncomingPacketsWithErrors"
        Me.L_IncomingPacketsWithErrors.Size = New System.Drawing.Size(20, 20)
        Me.L_IncomingPacketsWithErrors.Text = "Incoming Packets With Errors"
        '
        'TB_IncomingPacketsWithErrors
        '
        Me.TB_IncomingPacketsWithErrors.Location = New System.Drawing.Point(108, 65)
        Me.TB_IncomingPacketsWithErrors.Name = "TB_IncomingPacketsWithErrors"
        Me.TB_IncomingPacketsWithErrors.ReadOnly = True
        Me.TB_IncomingPacketsWithErrors.Size = New System.Drawing.Size(20, 23)
        Me.TB_IncomingPacketsWithErrors.TabIndex = 58
        '
        'L_OutputQueueLength
        '
        Me.L_OutputQueueLength.Location = New System.Drawing.Point(129, 65)
        Me.L_OutputQueueLength.Name = "L_OutputQueueLength"
        Me.L_OutputQueueLength.Size = New System.Drawing.Size(20, 20)
        Me.L_OutputQueueLength.Text = "Output Queue Length"
        '
        'TB_OutputQueueLength
        '
        Me.TB_OutputQueueLength.Location = New System.Drawing.Point(150, 65)
        Me.TB_OutputQueueLength.Name = "TB_OutputQueueLength"
        Me.TB_OutputQueueLength.ReadOnly = True
        Me.TB_OutputQueueLength.Size = New System.Drawing.Size(20, 23)
        Me.TB_OutputQueueLength.TabIndex = 60
        '
        'L_DHCPLeaseExpires
        '
        Me.L_DHCPLeaseExpires.Location = New System.Drawing.Point(171, 65)
        Me.L_DHCPLeaseExpires.Name = "L_DHCPLeaseExpires"
        Me.L_DHCPLeaseExpires.Size = New System.Drawing.Size(20, 20)
        Me.L_DHCPLeaseExpires.Text = "DHCP lease expires"
        '
        'TB_DHCPLeaseExpires
        '
        Me.TB_DHCPLeaseExpires.Location = New System.Drawing.Point(192, 65)
        Me.TB_DHCPLeaseExpires.Name = "TB_DHCPLeaseExpires"
        Me.TB_DHCPLeaseExpires.ReadOnly = True
        Me.TB_DHCPLeaseExpires.Size = New System.Drawing.Size(20, 23)
        Me.TB_DHCPLeaseExpires.TabIndex = 77
        '
        'L_DHCPLeaseObtained
        '
        Me.L_DHCPLeaseObtained.Location = New System.Drawing.Point(213, 65)
        Me.L_DHCPLeaseObtained.Name = "L_DHCPLeaseObtained"
        Me.L_DHCPLeaseObtained.Size = New System.Drawing.Size(20, 20)
        Me.L_DHCPLeaseObtained.Text = "DHCP lease obtained"
        '
        'TB_DHCPLeaseObtained
        '
        Me.TB_DHCPLeaseObtained.Location = New System.Drawing.Point(233, 65)
        Me.TB_DHCPLeaseObtained.Name = "TB_DHCPLeaseObtained"
        Me.TB_DHCPLeaseObtained.ReadOnly = True
        Me.TB_DHCPLeaseObtained.Size = New System.Drawing.Size(20, 23)
        Me.TB_DHCPLeaseObtained.TabIndex = 79
        '
        'Wifi_Details
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.TB_DHCPLeaseObtained)
        Me.Controls.Add(Me.L_DHCPLeaseObtained)
        Me.Controls.Add(Me.TB_DHCPLeaseExpires)
        Me.Controls.Add(Me.L_DHCPLeaseExpires)
        Me.Controls.Add(Me.TB_OutputQueueLength)
        Me.Controls.Add(Me.L_OutputQueueLength)
        Me.Controls.Add(Me.TB_IncomingPacketsWithErrors)
        Me.Controls.Add(Me.L_IncomingPacketsWithErrors)
        Me.Controls.Add(Me.TB_BytesSent)
        Me.Controls.Add(Me.L_BytesSent)
        Me.Controls.Add(Me.TB_BytesReceived)
        Me.Controls.Add(Me.L_BytesReceived)
        Me.Controls.Add(Me.TB_RadioFrequency)
        Me.Controls.Add(Me.L_RadioFrequency)
        Me.Controls.Add(Me.TB_Speed)
        Me.Controls.Add(Me.L_Speed)
        Me.Controls.Add(Me.TB_Channel)
        Me.Controls.Add(Me.L_Channel)
        Me.Controls.Add(Me.LB_WinsServers)
        Me.Controls.Add(Me.L_WinsServers)
        Me.Controls.Add(Me.LB_Gateway)
        Me.Controls.Add(Me.L_Gateway)
        Me.Controls.Add(Me.LB_DHCP)
        Me.Controls.Add(Me.BT_FindVisibleNW)
        Me.Controls.Add(Me.TB_MacPronto)
        Me.Controls.Add(Me.L_MacPronto)
        Me.Controls.Add(Me.BT_OK)
        Me.Controls.Add(Me.TB_MacSrv)
        Me.Controls.Add(Me.L_MacSrv)
        Me.Controls.Add(Me.TB_IP)
        Me.Controls.Add(Me.L_IP)
        Me.Controls.Add(Me.TB_Subnet)
        Me.Controls.Add(Me.L_Subnet)
        Me.Controls.Add(Me.L_DHCP)
        Me.Controls.Add(Me.TB_Signal)
        Me.Controls.Add(Me.L_Signal)
        Me.Name = "Wifi_Details"
        Me.Text = "Wifi-Details"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents L_Signal As System.Windows.Forms.Label
    Friend WithEvents TB_Signal As Pronto.Controls.TextBox
    Friend WithEvents L_DHCP As System.Windows.Forms.Label
    Friend WithEvents TB_Subnet As Pronto.Controls.TextBox
    Friend WithEvents L_Subnet As System.Windows.Forms.Label
    Friend WithEvents TB_IP As Pronto.Controls.TextBox
    Friend WithEvents L_IP As System.Windows.Forms.Label
    Friend WithEvents TB_MacSrv As Pronto.Controls.TextBox
    Friend WithEvents L_MacSrv As System.Windows.Forms.Label
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents TB_MacPronto As Pronto.Controls.TextBox
    Friend WithEvents L_MacPronto As System.Windows.Forms.Label
    Friend WithEvents BT_FindVisibleNW As System.Windows.Forms.Button
    Friend WithEvents LB_DHCP As System.Windows.Forms.ListBox
    Friend WithEvents L_Gateway As System.Windows.Forms.Label
    Friend WithEvents LB_Gateway As System.Windows.Forms.ListBox
    Friend WithEvents L_WinsServers As System.Windows.Forms.Label
    Friend WithEvents LB_WinsServers As System.Windows.Forms.ListBox
    Friend WithEvents L_Channel As System.Windows.Forms.Label
    Friend WithEvents TB_Channel As Pronto.Controls.TextBox
    Friend WithEvents L_Speed As System.Windows.Forms.Label
    Friend WithEvents TB_Speed As Pronto.Controls.TextBox
    Friend WithEvents L_RadioFrequency As System.Windows.Forms.Label
    Friend WithEvents TB_RadioFrequency As Pronto.Controls.TextBox
    Friend WithEvents L_BytesReceived As System.Windows.Forms.Label
    Friend WithEvents TB_BytesReceived As Pronto.Controls.TextBox
    Friend WithEvents L_BytesSent As System.Windows.Forms.Label
    Friend WithEvents TB_BytesSent As Pronto.Controls.TextBox
    Friend WithEvents L_IncomingPacketsWithErrors As System.Windows.Forms.Label
    Friend WithEvents TB_IncomingPacketsWithErrors As Pronto.Controls.TextBox
    Friend WithEvents L_OutputQueueLength As System.Windows.Forms.Label
    Friend WithEvents TB_OutputQueueLength As Pronto.Controls.TextBox
    Friend WithEvents L_DHCPLeaseExpires As System.Windows.Forms.Label
    Friend WithEvents TB_DHCPLeaseExpires As Pronto.Controls.TextBox
    Friend WithEvents L_DHCPLeaseObtained As System.Windows.Forms.Label
    Friend WithEvents TB_DHCPLeaseObtained As Pronto.Controls.TextBox
End Class
