<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Edit_NWDef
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

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.BT_OK = New System.Windows.Forms.Button
        Me.TB_SSID = New Pronto.Controls.TextBox
        Me.L_SSID = New System.Windows.Forms.Label
        Me.LB_Encryption = New System.Windows.Forms.ListBox
        Me.L_Encryption = New System.Windows.Forms.Label
        Me.L_Key = New System.Windows.Forms.Label
        Me.TB_Key = New Pronto.Controls.TextBox
        Me.BT_cancel = New System.Windows.Forms.Button
        Me.BT_FindVisibleNW = New System.Windows.Forms.Button
        Me.L_EAPType = New System.Windows.Forms.Label
        Me.L_Auth = New System.Windows.Forms.Label
        Me.L_WEP = New System.Windows.Forms.Label
        Me.CB_8021x = New System.Windows.Forms.CheckBox
        Me.LB_Auth = New System.Windows.Forms.ListBox
        Me.LB_WEPStat = New System.Windows.Forms.ListBox
        Me.LB_EAPType = New System.Windows.Forms.ListBox
        Me.CB_InfrastructureMode = New System.Windows.Forms.CheckBox
        Me.CB_AutomaticEncryptionModeSearch = New System.Windows.Forms.CheckBox
        Me.SuspendLayout()
        '
        'BT_OK
        '
        Me.BT_OK.Location = New System.Drawing.Point(73, 163)
        Me.BT_OK.Name = "BT_OK"
        Me.BT_OK.Size = New System.Drawing.Size(72, 18)
        Me.BT_OK.TabIndex = 1
        Me.BT_OK.Text = "OK"
        '
        'TB_SSID
        '
        Me.TB_SSID.Location = New System.Drawing.Point(105, 21)
        Me.TB_SSID.Name = "TB_SSID"
        Me.TB_SSID.Size = New System.Drawing.Size(180, 23)
        Me.TB_SSID.TabIndex = 2
        '
        'L_SSID
        '
        Me.L_SSID.Location = New System.Drawing.Point(4, 21)
        Me.L_SSID.Name = "L_SSID"
        Me.L_SSID.Size = New System.Drawing.Size(100, 20)
        Me.L_SSID.Text = "SSID"
        '
        'LB_Encryption
        '
        Me.LB_Encryption.Location = New System.Drawing.Point(105, 63)
        Me.LB_Encryption.Name = "LB_Encryption"
        Me.LB_Encryption.Size = New System.Drawing.Size(180, 18)
        Me.LB_Encryption.TabIndex = 4
        '
        'L_Encryption
        '
        Me.L_Encryption.Location = New System.Drawing.Point(4, 63)
        Me.L_Encryption.Name = "L_Encryption"
        Me.L_Encryption.Size = New System.Drawing.Size(100, 18)
        Me.L_Encryption.Text = "Encryption"
        '
        'L_Key
        '
        Me.L_Key.Location = New System.Drawing.Point(4, 139)
        Me.L_Key.Name = "L_Key"
        Me.L_Key.Size = New System.Drawing.Size(100, 20)
        Me.L_Key.Text = "Key"
        '
        'TB_Key
        '
        Me.TB_Key.Location = New System.Drawing.Point(105, 139)
        Me.TB_Key.Name = "TB_Key"
        Me.TB_Key.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TB_Key.Size = New System.Drawing.Size(180, 23)
        Me.TB_Key.TabIndex = 7
        '
        'BT_cancel
        '
        Me.BT_cancel.Location = New System.Drawing.Point(172, 163)
        Me.BT_cancel.Name = "BT_cancel"
        Me.BT_cancel.Size = New System.Drawing.Size(72, 18)
        Me.BT_cancel.TabIndex = 9
        Me.BT_cancel.Text = "cancel"
        '
        'BT_FindVisibleNW
        '
        Me.BT_FindVisibleNW.Location = New System.Drawing.Point(4, 0)
        Me.BT_FindVisibleNW.Name = "BT_FindVisibleNW"
        Me.BT_FindVisibleNW.Size = New System.Drawing.Size(280, 20)
        Me.BT_FindVisibleNW.TabIndex = 13
        Me.BT_FindVisibleNW.Text = "find visible networks"
        '
        'L_EAPType
        '
        Me.L_EAPType.Location = New System.Drawing.Point(4, 120)
        Me.L_EAPType.Name = "L_EAPType"
        Me.L_EAPType.Size = New System.Drawing.Size(20, 18)
        Me.L_EAPType.Text = "EAP-Type"
        '
        'L_Auth
        '
        Me.L_Auth.Location = New System.Drawing.Point(4, 82)
        Me.L_Auth.Name = "L_Auth"
        Me.L_Auth.Size = New System.Drawing.Size(100, 18)
        Me.L_Auth.Text = "Authentication"
        '
        'L_WEP
        '
        Me.L_WEP.Location = New System.Drawing.Point(4, 101)
        Me.L_WEP.Name = "L_WEP"
        Me.L_WEP.Size = New System.Drawing.Size(100, 18)
        Me.L_WEP.Text = "WEP status:"
        '
        'CB_8021x
        '
        Me.CB_8021x.Location = New System.Drawing.Point(76, 120)
        Me.CB_8021x.Name = "CB_8021x"
        Me.CB_8021x.Size = New System.Drawing.Size(75, 18)
        Me.CB_8021x.TabIndex = 50
        Me.CB_8021x.Text = "use 8021x"
        '
        'LB_Auth
        '
        Me.LB_Auth.Location = New System.Drawing.Point(105, 82)
        Me.LB_Auth.Name = "LB_Auth"
        Me.LB_Auth.Size = New System.Drawing.Size(150, 18)
        Me.LB_Auth.TabIndex = 51
        '
        'LB_WEPStat
        '
        Me.LB_WEPStat.Location = New System.Drawing.Point(105, 101)
        Me.LB_WEPStat.Name = "LB_WEPStat"
        Me.LB_WEPStat.Size = New System.Drawing.Size(150, 18)
        Me.LB_WEPStat.TabIndex = 52
        '
        'LB_EAPType
        '
        Me.LB_EAPType.Location = New System.Drawing.Point(25, 120)
        Me.LB_EAPType.Name = "LB_EAPType"
        Me.LB_EAPType.Size = New System.Drawing.Size(50, 18)
        Me.LB_EAPType.TabIndex = 53
        '
        'CB_InfrastructureMode
        '
        Me.CB_InfrastructureMode.Location = New System.Drawing.Point(153, 120)
        Me.CB_InfrastructureMode.Name = "CB_InfrastructureMode"
        Me.CB_InfrastructureMode.Size = New System.Drawing.Size(100, 18)
        Me.CB_InfrastructureMode.TabIndex = 60
        Me.CB_InfrastructureMode.Text = "Infrastructure Mode"
        '
        'CB_AutomaticEncryptionModeSearch
        '
        Me.CB_AutomaticEncryptionModeSearch.Location = New System.Drawing.Point(4, 44)
        Me.CB_AutomaticEncryptionModeSearch.Name = "CB_AutomaticEncryptionModeSearch"
        Me.CB_AutomaticEncryptionModeSearch.Size = New System.Drawing.Size(260, 18)
        Me.CB_AutomaticEncryptionModeSearch.TabIndex = 67
        Me.CB_AutomaticEncryptionModeSearch.Text = "automatic encryption mode search"
        '
        'Edit_NWDef
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.CB_AutomaticEncryptionModeSearch)
        Me.Controls.Add(Me.CB_InfrastructureMode)
        Me.Controls.Add(Me.LB_EAPType)
        Me.Controls.Add(Me.LB_WEPStat)
        Me.Controls.Add(Me.LB_Auth)
        Me.Controls.Add(Me.CB_8021x)
        Me.Controls.Add(Me.L_EAPType)
        Me.Controls.Add(Me.L_Auth)
        Me.Controls.Add(Me.L_WEP)
        Me.Controls.Add(Me.BT_FindVisibleNW)
        Me.Controls.Add(Me.BT_cancel)
        Me.Controls.Add(Me.L_Key)
        Me.Controls.Add(Me.TB_Key)
        Me.Controls.Add(Me.L_Encryption)
        Me.Controls.Add(Me.LB_Encryption)
        Me.Controls.Add(Me.L_SSID)
        Me.Controls.Add(Me.TB_SSID)
        Me.Controls.Add(Me.BT_OK)
        Me.Name = "Edit_NWDef"
        Me.Text = "Network-Definition"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BT_OK As System.Windows.Forms.Button
    Friend WithEvents TB_SSID As Pronto.Controls.TextBox
    Friend WithEvents L_SSID As System.Windows.Forms.Label
    Friend WithEvents LB_Encryption As System.Windows.Forms.ListBox
    Friend WithEvents L_Encryption As System.Windows.Forms.Label
    Friend WithEvents L_Key As System.Windows.Forms.Label
    Friend WithEvents TB_Key As Pronto.Controls.TextBox
    Friend WithEvents BT_cancel As System.Windows.Forms.Button
    Friend WithEvents BT_FindVisibleNW As System.Windows.Forms.Button
    Friend WithEvents L_EAPType As System.Windows.Forms.Label
    Friend WithEvents L_Auth As System.Windows.Forms.Label
    Friend WithEvents L_WEP As System.Windows.Forms.Label
    Friend WithEvents CB_8021x As System.Windows.Forms.CheckBox
    Friend WithEvents LB_Auth As System.Windows.Forms.ListBox
    Friend WithEvents LB_WEPStat As System.Windows.Forms.ListBox
    Friend WithEvents LB_EAPType As System.Windows.Forms.ListBox
    Friend WithEvents CB_InfrastructureMode As System.Windows.Forms.CheckBox
    Friend WithEvents CB_AutomaticEncryptionModeSearch As System.Windows.Forms.CheckBox

End Class
