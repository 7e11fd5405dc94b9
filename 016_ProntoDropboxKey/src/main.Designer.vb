<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class main
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(main))
        Me.WB_1 = New System.Windows.Forms.WebBrowser()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.MI_File = New System.Windows.Forms.ToolStripMenuItem()
        Me.MI_Exit = New System.Windows.Forms.ToolStripMenuItem()
        Me.MI_Settings = New System.Windows.Forms.ToolStripMenuItem()
        Me.MI_UseBrowserWindow = New System.Windows.Forms.ToolStripMenuItem()
        Me.DLG_Browse = New System.Windows.Forms.SaveFileDialog()
        Me.TB_Help = New System.Windows.Forms.TextBox()
        Me.TB_Name = New System.Windows.Forms.TextBox()
        Me.L_Name = New System.Windows.Forms.Label()
        Me.L_Path = New System.Windows.Forms.Label()
        Me.TB_Path = New System.Windows.Forms.TextBox()
        Me.BT_Browse = New System.Windows.Forms.Button()
        Me.BT_StartWebbrowser = New System.Windows.Forms.Button()
        Me.TB_PassWord = New System.Windows.Forms.TextBox()
        Me.L_PW = New System.Windows.Forms.Label()
        Me.L_Email = New System.Windows.Forms.Label()
        Me.TB_Email = New System.Windows.Forms.TextBox()
        Me.BT_CreateKeyfile = New System.Windows.Forms.Button()
        Me.TB_Info = New System.Windows.Forms.TextBox()
        Me.BT_Exit = New System.Windows.Forms.Button()
        Me.L_Info = New System.Windows.Forms.Label()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'WB_1
        '
        Me.WB_1.Location = New System.Drawing.Point(21, 417)
        Me.WB_1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WB_1.Name = "WB_1"
        Me.WB_1.ScriptErrorsSuppressed = True
        Me.WB_1.Size = New System.Drawing.Size(1049, 541)
        Me.WB_1.TabIndex = 10
        Me.WB_1.Url = New System.Uri("", System.UriKind.Relative)
        Me.WB_1.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 10000
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MI_File, Me.MI_Settings})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1093, 24)
        Me.MenuStrip1.TabIndex = 14
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'MI_File
        '
        Me.MI_File.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MI_Exit})
        Me.MI_File.Name = "MI_File"
        Me.MI_File.Size = New System.Drawing.Size(44, 20)
        Me.MI_File.Text = "Datei"
        '
        'MI_Exit
        '
        Me.MI_Exit.Name = "MI_Exit"
        Me.MI_Exit.Size = New System.Drawing.Size(127, 22)
        Me.MI_Exit.Text = "Beenden"
        '
        'MI_Settings
        '
        Me.MI_Settings.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MI_UseBrowserWindow})
        Me.MI_Settings.Name = "MI_Settings"
        Me.MI_Settings.Size = New System.Drawing.Size(82, 20)
        Me.MI_Settings.Text = "Einstellungen"
        '
        'MI_UseBrowserWindow
        '
        Me.MI_UseBrowserWindow.CheckOnClick = True
        Me.MI_UseBrowserWindow.Name = "MI_UseBrowserWindow"
        Me.MI_UseBrowserWindow.Size = New System.Drawing.Size(216, 22)
        Me.MI_UseBrowserWindow.Text = "Browserfenster verwenden"
        '
        'TB_Help
        '
        Me.TB_Help.Location = New System.Drawing.Point(21, 44)
        Me.TB_Help.Multiline = True
        Me.TB_Help.Name = "TB_Help"
        Me.TB_Help.ReadOnly = True
        Me.TB_Help.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.TB_Help.Size = New System.Drawing.Size(1049, 217)
        Me.TB_Help.TabIndex = 1
        Me.TB_Help.Text = resources.GetString("TB_Help.Text")
        '
        'TB_Name
        '
        Me.TB_Name.Location = New System.Drawing.Point(305, 268)
        Me.TB_Name.Name = "TB_Name"
        Me.TB_Name.Size = New System.Drawing.Size(266, 20)
        Me.TB_Name.TabIndex = 2
        Me.TB_Name.Text = "DropBox 1"
        '
        'L_Name
        '
        Me.L_Name.AutoSize = True
        Me.L_Name.Location = New System.Drawing.Point(21, 268)
        Me.L_Name.Name = "L_Name"
        Me.L_Name.Size = New System.Drawing.Size(246, 13)
        Me.L_Name.TabIndex = 16
        Me.L_Name.Text = "Auf Pronto! soll folgender Name angezeigt werden:"
        '
        'L_Path
        '
        Me.L_Path.AutoSize = True
        Me.L_Path.Location = New System.Drawing.Point(24, 304)
        Me.L_Path.Name = "L_Path"
        Me.L_Path.Size = New System.Drawing.Size(167, 13)
        Me.L_Path.TabIndex = 17
        Me.L_Path.Text = "Speicherort für die Schlüsseldatei:"
        '
        'TB_Path
        '
        Me.TB_Path.Location = New System.Drawing.Point(305, 304)
        Me.TB_Path.Name = "TB_Path"
        Me.TB_Path.Size = New System.Drawing.Size(531, 20)
        Me.TB_Path.TabIndex = 3
        Me.TB_Path.Text = "C:\"
        '
        'BT_Browse
        '
        Me.BT_Browse.Location = New System.Drawing.Point(842, 304)
        Me.BT_Browse.Name = "BT_Browse"
        Me.BT_Browse.Size = New System.Drawing.Size(127, 23)
        Me.BT_Browse.TabIndex = 4
        Me.BT_Browse.Text = "Durchsuchen..."
        Me.BT_Browse.UseVisualStyleBackColor = True
        '
        'BT_StartWebbrowser
        '
        Me.BT_StartWebbrowser.Location = New System.Drawing.Point(21, 333)
        Me.BT_StartWebbrowser.Name = "BT_StartWebbrowser"
        Me.BT_StartWebbrowser.Size = New System.Drawing.Size(170, 23)
        Me.BT_StartWebbrowser.TabIndex = 9
        Me.BT_StartWebbrowser.Text = "Webbrowserfenster starten"
        Me.BT_StartWebbrowser.UseVisualStyleBackColor = True
        '
        'TB_PassWord
        '
        Me.TB_PassWord.Location = New System.Drawing.Point(305, 359)
        Me.TB_PassWord.Name = "TB_PassWord"
        Me.TB_PassWord.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TB_PassWord.Size = New System.Drawing.Size(266, 20)
        Me.TB_PassWord.TabIndex = 7
        '
        'L_PW
        '
        Me.L_PW.AutoSize = True
        Me.L_PW.Location = New System.Drawing.Point(27, 359)
        Me.L_PW.Name = "L_PW"
        Me.L_PW.Size = New System.Drawing.Size(152, 13)
        Me.L_PW.TabIndex = 22
        Me.L_PW.Text = "Passwort des Dropbox-Kontos:"
        '
        'L_Email
        '
        Me.L_Email.AutoSize = True
        Me.L_Email.Location = New System.Drawing.Point(24, 328)
        Me.L_Email.Name = "L_Email"
        Me.L_Email.Size = New System.Drawing.Size(134, 13)
        Me.L_Email.TabIndex = 21
        Me.L_Email.Text = "Email des Dropbox-Kontos:"
        '
        'TB_Email
        '
        Me.TB_Email.Location = New System.Drawing.Point(305, 328)
        Me.TB_Email.Name = "TB_Email"
        Me.TB_Email.Size = New System.Drawing.Size(266, 20)
        Me.TB_Email.TabIndex = 6
        '
        'BT_CreateKeyfile
        '
        Me.BT_CreateKeyfile.Location = New System.Drawing.Point(21, 385)
        Me.BT_CreateKeyfile.Name = "BT_CreateKeyfile"
        Me.BT_CreateKeyfile.Size = New System.Drawing.Size(170, 23)
        Me.BT_CreateKeyfile.TabIndex = 8
        Me.BT_CreateKeyfile.Text = "Schlüsseldatei erzeugen"
        Me.BT_CreateKeyfile.UseVisualStyleBackColor = True
        '
        'TB_Info
        '
        Me.TB_Info.Location = New System.Drawing.Point(308, 388)
        Me.TB_Info.Name = "TB_Info"
        Me.TB_Info.ReadOnly = True
        Me.TB_Info.Size = New System.Drawing.Size(528, 20)
        Me.TB_Info.TabIndex = 11
        Me.TB_Info.Visible = False
        '
        'BT_Exit
        '
        Me.BT_Exit.Location = New System.Drawing.Point(944, 388)
        Me.BT_Exit.Name = "BT_Exit"
        Me.BT_Exit.Size = New System.Drawing.Size(127, 23)
        Me.BT_Exit.TabIndex = 12
        Me.BT_Exit.Text = "Beenden"
        Me.BT_Exit.UseVisualStyleBackColor = True
        '
        'L_Info
        '
        Me.L_Info.AutoSize = True
        Me.L_Info.Location = New System.Drawing.Point(269, 388)
        Me.L_Info.Name = "L_Info"
        Me.L_Info.Size = New System.Drawing.Size(28, 13)
        Me.L_Info.TabIndex = 23
        Me.L_Info.Text = "Info:"
        '
        'main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1093, 1004)
        Me.Controls.Add(Me.L_Info)
        Me.Controls.Add(Me.BT_Exit)
        Me.Controls.Add(Me.TB_Info)
        Me.Controls.Add(Me.BT_CreateKeyfile)
        Me.Controls.Add(Me.TB_PassWord)
        Me.Controls.Add(Me.L_PW)
        Me.Controls.Add(Me.L_Email)
        Me.Controls.Add(Me.TB_Email)
        Me.Controls.Add(Me.BT_StartWebbrowser)
        Me.Controls.Add(Me.BT_Browse)
        Me.Controls.Add(Me.TB_Path)
        Me.Controls.Add(Me.L_Path)
        Me.Controls.Add(Me.L_Name)
        Me.Controls.Add(Me.TB_Name)
        Me.Controls.Add(Me.TB_Help)
        Me.Controls.Add(Me.WB_1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "main"
        Me.Text = "Pronto Dropbox Key 1.4"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents WB_1 As System.Windows.Forms.WebBrowser
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents MI_File As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MI_Exit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DLG_Browse As System.Windows.Forms.SaveFileDialog
    Friend WithEvents TB_Help As System.Windows.Forms.TextBox
    Friend WithEvents TB_Name As System.Windows.Forms.TextBox
    Friend WithEvents L_Name As System.Windows.Forms.Label
    Friend WithEvents L_Path As System.Windows.Forms.Label
    Friend WithEvents TB_Path As System.Windows.Forms.TextBox
    Friend WithEvents BT_Browse As System.Windows.Forms.Button
    Friend WithEvents BT_StartWebbrowser As System.Windows.Forms.Button
    Friend WithEvents TB_PassWord As System.Windows.Forms.TextBox
    Friend WithEvents L_PW As System.Windows.Forms.Label
    Friend WithEvents L_Email As System.Windows.Forms.Label
    Friend WithEvents TB_Email As System.Windows.Forms.TextBox
    Friend WithEvents BT_CreateKeyfile As System.Windows.Forms.Button
    Friend WithEvents TB_Info As System.Windows.Forms.TextBox
    Friend WithEvents BT_Exit As System.Windows.Forms.Button
    Friend WithEvents L_Info As System.Windows.Forms.Label
    Friend WithEvents MI_Settings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MI_UseBrowserWindow As System.Windows.Forms.ToolStripMenuItem

End Class
