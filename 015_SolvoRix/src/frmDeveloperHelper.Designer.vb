<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDeveloperHelper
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
		Me.MI_Menu = New System.Windows.Forms.MenuItem
		Me.MI_CLose = New System.Windows.Forms.MenuItem
		Me.MI_StartATMacro = New System.Windows.Forms.MenuItem
		Me.MI_CancelATCommandMacro = New System.Windows.Forms.MenuItem
		Me.LB_Incoming = New System.Windows.Forms.ListBox
		Me.BT_Line = New System.Windows.Forms.Button
		Me.TB_IncomingLine = New Pronto.Controls.TextBox
		Me.L_ATCommand = New System.Windows.Forms.Label
		Me.TB_ATCommand = New Pronto.Controls.TextBox
		Me.BT_SendATCommand = New System.Windows.Forms.Button
		Me.CB_Start = New System.Windows.Forms.CheckBox
		Me.LB_Outgoing = New System.Windows.Forms.ListBox
		Me.L_Outgoing = New System.Windows.Forms.Label
		Me.L_Incoming = New System.Windows.Forms.Label
		Me.CB_StopConnectionPolling = New System.Windows.Forms.CheckBox
		Me.CB_LogFile = New System.Windows.Forms.CheckBox
		Me.L_IncomingLineSnapshot = New System.Windows.Forms.Label
		Me.Timer_MacroAtCommands = New System.Windows.Forms.Timer
		Me.SuspendLayout()
		'
		'mainMenu1
		'
		Me.mainMenu1.MenuItems.Add(Me.MI_Menu)
		'
		'MI_Menu
		'
		Me.MI_Menu.MenuItems.Add(Me.MI_CLose)
		Me.MI_Menu.MenuItems.Add(Me.MI_StartATMacro)
		Me.MI_Menu.MenuItems.Add(Me.MI_CancelATCommandMacro)
		Me.MI_Menu.Text = "menu"
		'
		'MI_CLose
		'
		Me.MI_CLose.Text = "close"
		'
		'MI_StartATMacro
		'
		Me.MI_StartATMacro.Text = "Start AT command macro"
		'
		'MI_CancelATCommandMacro
		'
		Me.MI_CancelATCommandMacro.Text = "Cancel AT command macro"
		'
		'LB_Incoming
		'
		Me.LB_Incoming.Location = New System.Drawing.Point(67, 45)
		Me.LB_Incoming.Name = "LB_Incoming"
		Me.LB_Incoming.Size = New System.Drawing.Size(200, 18)
		Me.LB_Incoming.TabIndex = 0
		'
		'BT_Line
		'
		Me.BT_Line.Location = New System.Drawing.Point(4, 130)
		Me.BT_Line.Name = "BT_Line"
		Me.BT_Line.Size = New System.Drawing.Size(58, 22)
		Me.BT_Line.TabIndex = 1
		Me.BT_Line.Text = "get incoming Line"
		'
		'TB_IncomingLine
		'
		Me.TB_IncomingLine.Location = New System.Drawing.Point(100, 130)
		Me.TB_IncomingLine.Name = "TB_IncomingLine"
		Me.TB_IncomingLine.Size = New System.Drawing.Size(193, 23)
		Me.TB_IncomingLine.TabIndex = 2
		'
		'L_ATCommand
		'
		Me.L_ATCommand.Location = New System.Drawing.Point(3, 85)
		Me.L_ATCommand.Name = "L_ATCommand"
		Me.L_ATCommand.Size = New System.Drawing.Size(90, 22)
		Me.L_ATCommand.Text = "AT command"
		'
		'TB_ATCommand
		'
		Me.TB_ATCommand.Location = New System.Drawing.Point(109, 85)
		Me.TB_ATCommand.Name = "TB_ATCommand"
		Me.TB_ATCommand.Size = New System.Drawing.Size(170, 23)
		Me.TB_ATCommand.TabIndex = 4
		'
		'BT_SendATCommand
		'
		Me.BT_SendATCommand.Location = New System.Drawing.Point(13, 110)
		Me.BT_SendATCommand.Name = "BT_SendATCommand"
		Me.BT_SendATCommand.Size = New System.Drawing.Size(120, 18)
		Me.BT_SendATCommand.TabIndex = 5
		Me.BT_SendATCommand.Text = "send ATCommand"
		'
		'CB_Start
		'
		Me.CB_Start.Location = New System.Drawing.Point(3, 30)
		Me.CB_Start.Name = "CB_Start"
		Me.CB_Start.Size = New System.Drawing.Size(114, 14)
		Me.CB_Start.TabIndex = 6
		Me.CB_Start.Text = "Start"
		'
		'LB_Outgoing
		'
		Me.LB_Outgoing.Location = New System.Drawing.Point(67, 65)
		Me.LB_Outgoing.Name = "LB_Outgoing"
		Me.LB_Outgoing.Size = New System.Drawing.Size(200, 18)
		Me.LB_Outgoing.TabIndex = 7
		'
		'L_Outgoing
		'
		Me.L_Outgoing.Location = New System.Drawing.Point(0, 65)
		Me.L_Outgoing.Name = "L_Outgoing"
		Me.L_Outgoing.Size = New System.Drawing.Size(62, 18)
		Me.L_Outgoing.Text = "outgoing"
		'
		'L_Incoming
		'
		Me.L_Incoming.Location = New System.Drawing.Point(0, 45)
		Me.L_Incoming.Name = "L_Incoming"
		Me.L_Incoming.Size = New System.Drawing.Size(62, 18)
		Me.L_Incoming.Text = "incoming"
		'
		'CB_StopConnectionPolling
		'
		Me.CB_StopConnectionPolling.Location = New System.Drawing.Point(13, 155)
		Me.CB_StopConnectionPolling.Name = "CB_StopConnectionPolling"
		Me.CB_StopConnectionPolling.Size = New System.Drawing.Size(254, 14)
		Me.CB_StopConnectionPolling.TabIndex = 9
		Me.CB_StopConnectionPolling.Text = "stop connection polling"
		'
		'CB_LogFile
		'
		Me.CB_LogFile.Checked = True
		Me.CB_LogFile.CheckState = System.Windows.Forms.CheckState.Checked
		Me.CB_LogFile.Location = New System.Drawing.Point(70, 30)
		Me.CB_LogFile.Name = "CB_LogFile"
		Me.CB_LogFile.Size = New System.Drawing.Size(150, 14)
		Me.CB_LogFile.TabIndex = 13
		Me.CB_LogFile.Text = "Write to StorageCard File Pronto_Phone_Log_ATCommands.txt"
		'
		'L_IncomingLineSnapshot
		'
		Me.L_IncomingLineSnapshot.Location = New System.Drawing.Point(63, 130)
		Me.L_IncomingLineSnapshot.Name = "L_IncomingLineSnapshot"
		Me.L_IncomingLineSnapshot.Size = New System.Drawing.Size(25, 20)
		Me.L_IncomingLineSnapshot.Text = "Incoming line snapshot"
		'
		'Timer_MacroAtCommands
		'
		Me.Timer_MacroAtCommands.Interval = 2000
		'
		'frmDeveloperHelper
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.AutoScroll = True
		Me.ClientSize = New System.Drawing.Size(638, 455)
		Me.Controls.Add(Me.L_IncomingLineSnapshot)
		Me.Controls.Add(Me.CB_LogFile)
		Me.Controls.Add(Me.CB_StopConnectionPolling)
		Me.Controls.Add(Me.L_Incoming)
		Me.Controls.Add(Me.L_Outgoing)
		Me.Controls.Add(Me.LB_Outgoing)
		Me.Controls.Add(Me.CB_Start)
		Me.Controls.Add(Me.BT_SendATCommand)
		Me.Controls.Add(Me.TB_ATCommand)
		Me.Controls.Add(Me.L_ATCommand)
		Me.Controls.Add(Me.TB_IncomingLine)
		Me.Controls.Add(Me.BT_Line)
		Me.Controls.Add(Me.LB_Incoming)
		Me.Menu = Me.mainMenu1
		Me.Name = "frmDeveloperHelper"
		Me.Text = "frmDeveloperHelper"
		Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
		Me.ResumeLayout(False)

	End Sub

	Friend WithEvents MI_Menu As System.Windows.Forms.MenuItem
	Friend WithEvents LB_Incoming As System.Windows.Forms.ListBox
	Friend WithEvents BT_Line As System.Windows.Forms.Button
	Friend WithEvents TB_IncomingLine As Pronto.Controls.TextBox
	Friend WithEvents L_ATCommand As System.Windows.Forms.Label
	Friend WithEvents TB_ATCommand As Pronto.Controls.TextBox
	Friend WithEvents BT_SendATCommand As System.Windows.Forms.Button
	Friend WithEvents CB_Start As System.Windows.Forms.CheckBox
	Friend WithEvents LB_Outgoing As System.Windows.Forms.ListBox
	Friend WithEvents L_Outgoing As System.Windows.Forms.Label
	Friend WithEvents L_Incoming As System.Windows.Forms.Label
	Friend WithEvents MI_CLose As System.Windows.Forms.MenuItem
	Friend WithEvents CB_StopConnectionPolling As System.Windows.Forms.CheckBox
	Friend WithEvents CB_LogFile As System.Windows.Forms.CheckBox
	Friend WithEvents L_IncomingLineSnapshot As System.Windows.Forms.Label
	Friend WithEvents MI_StartATMacro As System.Windows.Forms.MenuItem
	Friend WithEvents Timer_MacroAtCommands As System.Windows.Forms.Timer
	Friend WithEvents MI_CancelATCommandMacro As System.Windows.Forms.MenuItem

End Class
