Partial Class frmConnectionConfig
  Inherits System.Windows.Forms.Form

  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

    MyBase.Dispose(disposing)

  End Sub

  Friend WithEvents PortLabel As System.Windows.Forms.Label
  Friend WithEvents PortListBox As System.Windows.Forms.ListBox
  Friend WithEvents ModelLabel As System.Windows.Forms.Label
  Friend WithEvents ModelListBox As System.Windows.Forms.ListBox
  Friend WithEvents BaudrateLabel As System.Windows.Forms.Label
  Friend WithEvents BaudrateListBox As System.Windows.Forms.ListBox
  Friend WithEvents DatabitsLabel As System.Windows.Forms.Label
  Friend WithEvents DatabitsTextBox As Pronto.Controls.TextBox
  Friend WithEvents L_RegisteredBluetoothDevice As System.Windows.Forms.Label
  Friend WithEvents LB_RegisteredBluetoothDevice As System.Windows.Forms.ListBox
  Friend WithEvents ChannelTextBox As Pronto.Controls.TextBox
  Friend WithEvents ChannelLabel As System.Windows.Forms.Label
  Friend WithEvents LB_ChannelChoice As System.Windows.Forms.ListBox
  Friend WithEvents L_ChannelChoice As System.Windows.Forms.Label
  Friend WithEvents ParityLabel As System.Windows.Forms.Label
  Friend WithEvents ParityListBox As System.Windows.Forms.ListBox
  Friend WithEvents StopbitsLabel As System.Windows.Forms.Label
  Friend WithEvents StopbitsListBox As System.Windows.Forms.ListBox
  Friend WithEvents ProfileNrLabel As System.Windows.Forms.Label
  Friend WithEvents ProfileNrListBox As System.Windows.Forms.ListBox
  Friend WithEvents ProfileNameLabel As System.Windows.Forms.Label
  Friend WithEvents ProfileNameTextBox As Pronto.Controls.TextBox
  Friend WithEvents SMSModeLabel As System.Windows.Forms.Label
  Friend WithEvents SMSModeListBox As System.Windows.Forms.ListBox
  Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
  Friend WithEvents ButtonOK As System.Windows.Forms.Button
  Friend WithEvents MenuItem As System.Windows.Forms.MenuItem
  Friend WithEvents MI_ResetToDefaultValues As System.Windows.Forms.MenuItem
  Friend WithEvents ButtonCancel As System.Windows.Forms.Button

#Region " Windows Form Designer generated code "

  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.  
  'Do not modify it using the code editor.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.ProfileNrLabel = New System.Windows.Forms.Label
    Me.ProfileNrListBox = New System.Windows.Forms.ListBox
    Me.PortLabel = New System.Windows.Forms.Label
    Me.PortListBox = New System.Windows.Forms.ListBox
    Me.ModelLabel = New System.Windows.Forms.Label
    Me.ModelListBox = New System.Windows.Forms.ListBox
    Me.BaudrateLabel = New System.Windows.Forms.Label
    Me.BaudrateListBox = New System.Windows.Forms.ListBox
    Me.DatabitsLabel = New System.Windows.Forms.Label
    Me.DatabitsTextBox = New Pronto.Controls.TextBox
    Me.ParityLabel = New System.Windows.Forms.Label
    Me.ParityListBox = New System.Windows.Forms.ListBox
    Me.StopbitsLabel = New System.Windows.Forms.Label
    Me.StopbitsListBox = New System.Windows.Forms.ListBox
    Me.ProfileNameLabel = New System.Windows.Forms.Label
    Me.ProfileNameTextBox = New Pronto.Controls.TextBox
    Me.SMSModeLabel = New System.Windows.Forms.Label
    Me.SMSModeListBox = New System.Windows.Forms.ListBox
    Me.MainMenu1 = New System.Windows.Forms.MainMenu
    Me.MenuItem = New System.Windows.Forms.MenuItem
    Me.MI_ResetToDefaultValues = New System.Windows.Forms.MenuItem
    Me.ButtonOK = New System.Windows.Forms.Button
    Me.ButtonCancel = New System.Windows.Forms.Button
    Me.L_RegisteredBluetoothDevice = New System.Windows.Forms.Label
    Me.LB_RegisteredBluetoothDevice = New System.Windows.Forms.ListBox
    Me.ChannelTextBox = New Pronto.Controls.TextBox
    Me.ChannelLabel = New System.Windows.Forms.Label
    Me.LB_ChannelChoice = New System.Windows.Forms.ListBox
    Me.L_ChannelChoice = New System.Windows.Forms.Label
    Me.SuspendLayout()
    '
    'ProfileNrLabel
    '
    Me.ProfileNrLabel.Location = New System.Drawing.Point(0, 24)
    Me.ProfileNrLabel.Name = "ProfileNrLabel"
    Me.ProfileNrLabel.Size = New System.Drawing.Size(85, 16)
    Me.ProfileNrLabel.Text = "Partner profil&e"
    '
    'ProfileNrListBox
    '
    Me.ProfileNrListBox.Location = New System.Drawing.Point(85, 24)
    Me.ProfileNrListBox.Name = "ProfileNrListBox"
    Me.ProfileNrListBox.Size = New System.Drawing.Size(40, 18)
    Me.ProfileNrListBox.TabIndex = 5
    '
    'PortLabel
    '
    Me.PortLabel.Location = New System.Drawing.Point(0, 84)
    Me.PortLabel.Name = "PortLabel"
    Me.PortLabel.Size = New System.Drawing.Size(88, 16)
    Me.PortLabel.Text = "Por&t"
    '
    'PortListBox
    '
    Me.PortListBox.Location = New System.Drawing.Point(120, 84)
    Me.PortListBox.Name = "PortListBox"
    Me.PortListBox.Size = New System.Drawing.Size(128, 18)
    Me.PortListBox.TabIndex = 13
    '
    'ModelLabel
    '
    Me.ModelLabel.Location = New System.Drawing.Point(0, 45)
    Me.ModelLabel.Name = "ModelLabel"
    Me.ModelLabel.Size = New System.Drawing.Size(88, 16)
    Me.ModelLabel.Text = "Phone mode&l"
    '
    'ModelListBox
    '
    Me.ModelListBox.Location = New System.Drawing.Point(120, 45)
    Me.ModelListBox.Name = "ModelListBox"
    Me.ModelListBox.Size = New System.Drawing.Size(128, 18)
    Me.ModelListBox.TabIndex = 9
    '
    'BaudrateLabel
    '
    Me.BaudrateLabel.Location = New System.Drawing.Point(0, 107)
    Me.BaudrateLabel.Name = "BaudrateLabel"
    Me.BaudrateLabel.Size = New System.Drawing.Size(70, 16)
    Me.BaudrateLabel.Text = "&Baud rate"
    '
    'BaudrateListBox
    '
    Me.BaudrateListBox.Location = New System.Drawing.Point(70, 107)
    Me.BaudrateListBox.Name = "BaudrateListBox"
    Me.BaudrateListBox.Size = New System.Drawing.Size(80, 18)
    Me.BaudrateListBox.TabIndex = 22
    '
    'DatabitsLabel
    '
    Me.DatabitsLabel.Location = New System.Drawing.Point(155, 107)
    Me.DatabitsLabel.Name = "DatabitsLabel"
    Me.DatabitsLabel.Size = New System.Drawing.Size(70, 16)
    Me.DatabitsLabel.Text = "&Data bits"
    '
    'DatabitsTextBox
    '
    Me.DatabitsTextBox.Location = New System.Drawing.Point(230, 107)
    Me.DatabitsTextBox.MaxLength = 2
    Me.DatabitsTextBox.Name = "DatabitsTextBox"
    Me.DatabitsTextBox.Size = New System.Drawing.Size(32, 23)
    Me.DatabitsTextBox.TabIndex = 24
    Me.DatabitsTextBox.Text = "8"
    '
    'ParityLabel
    '
    Me.ParityLabel.Location = New System.Drawing.Point(0, 127)
    Me.ParityLabel.Name = "ParityLabel"
    Me.ParityLabel.Size = New System.Drawing.Size(40, 16)
    Me.ParityLabel.Text = "Par&ity"
    '
    'ParityListBox
    '
    Me.ParityListBox.Location = New System.Drawing.Point(50, 127)
    Me.ParityListBox.Name = "ParityListBox"
    Me.ParityListBox.Size = New System.Drawing.Size(100, 18)
    Me.ParityListBox.TabIndex = 26
    '
    'StopbitsLabel
    '
    Me.StopbitsLabel.Location = New System.Drawing.Point(155, 127)
    Me.StopbitsLabel.Name = "StopbitsLabel"
    Me.StopbitsLabel.Size = New System.Drawing.Size(60, 16)
    Me.StopbitsLabel.Text = "&Stop bits"
    '
    'StopbitsListBox
    '
    Me.StopbitsListBox.Location = New System.Drawing.Point(215, 127)
    Me.StopbitsListBox.Name = "StopbitsListBox"
    Me.StopbitsListBox.Size = New System.Drawing.Size(60, 18)
    Me.StopbitsListBox.TabIndex = 28
    '
    'ProfileNameLabel
    '
    Me.ProfileNameLabel.Location = New System.Drawing.Point(127, 24)
    Me.ProfileNameLabel.Name = "ProfileNameLabel"
    Me.ProfileNameLabel.Size = New System.Drawing.Size(63, 16)
    Me.ProfileNameLabel.Text = "&Name"
    '
    'ProfileNameTextBox
    '
    Me.ProfileNameTextBox.Location = New System.Drawing.Point(195, 24)
    Me.ProfileNameTextBox.Name = "ProfileNameTextBox"
    Me.ProfileNameTextBox.Size = New System.Drawing.Size(130, 23)
    Me.ProfileNameTextBox.TabIndex = 7
    '
    'SMSModeLabel
    '
    Me.SMSModeLabel.Location = New System.Drawing.Point(0, 64)
    Me.SMSModeLabel.Name = "SMSModeLabel"
    Me.SMSModeLabel.Size = New System.Drawing.Size(80, 16)
    Me.SMSModeLabel.Text = "S M S &Mode"
    '
    'SMSModeListBox
    '
    Me.SMSModeListBox.Location = New System.Drawing.Point(120, 64)
    Me.SMSModeListBox.Name = "SMSModeListBox"
    Me.SMSModeListBox.Size = New System.Drawing.Size(112, 18)
    Me.SMSModeListBox.TabIndex = 11
    '
    'MainMenu1
    '
    Me.MainMenu1.MenuItems.Add(Me.MenuItem)
    '
    'MenuItem
    '
    Me.MenuItem.MenuItems.Add(Me.MI_ResetToDefaultValues)
    Me.MenuItem.Text = "&menu"
    '
    'MI_ResetToDefaultValues
    '
    Me.MI_ResetToDefaultValues.Text = "reset to &default values"
    '
    'ButtonOK
    '
    Me.ButtonOK.Location = New System.Drawing.Point(0, 144)
    Me.ButtonOK.Name = "ButtonOK"
    Me.ButtonOK.Size = New System.Drawing.Size(90, 24)
    Me.ButtonOK.TabIndex = 1
    Me.ButtonOK.Text = "OK"
    '
    'ButtonCancel
    '
    Me.ButtonCancel.Location = New System.Drawing.Point(184, 144)
    Me.ButtonCancel.Name = "ButtonCancel"
    Me.ButtonCancel.Size = New System.Drawing.Size(90, 24)
    Me.ButtonCancel.TabIndex = 0
    Me.ButtonCancel.Text = "Cancel"
    '
    'L_RegisteredBluetoothDevice
    '
    Me.L_RegisteredBluetoothDevice.Location = New System.Drawing.Point(0, 122)
    Me.L_RegisteredBluetoothDevice.Name = "L_RegisteredBluetoothDevice"
    Me.L_RegisteredBluetoothDevice.Size = New System.Drawing.Size(150, 18)
    Me.L_RegisteredBluetoothDevice.Text = "registered Bluetooth device"
    '
    'LB_RegisteredBluetoothDevice
    '
    Me.LB_RegisteredBluetoothDevice.Location = New System.Drawing.Point(129, 122)
    Me.LB_RegisteredBluetoothDevice.Name = "LB_RegisteredBluetoothDevice"
    Me.LB_RegisteredBluetoothDevice.Size = New System.Drawing.Size(146, 18)
    Me.LB_RegisteredBluetoothDevice.TabIndex = 30
    '
    'ChannelTextBox
    '
    Me.ChannelTextBox.Location = New System.Drawing.Point(240, 102)
    Me.ChannelTextBox.MaxLength = 2
    Me.ChannelTextBox.Name = "ChannelTextBox"
    Me.ChannelTextBox.Size = New System.Drawing.Size(24, 23)
    Me.ChannelTextBox.TabIndex = 41
    Me.ChannelTextBox.Text = "1"
    '
    'ChannelLabel
    '
    Me.ChannelLabel.Location = New System.Drawing.Point(160, 102)
    Me.ChannelLabel.Name = "ChannelLabel"
    Me.ChannelLabel.Size = New System.Drawing.Size(64, 16)
    Me.ChannelLabel.Text = "C&hannel"
    '
    'LB_ChannelChoice
    '
    Me.LB_ChannelChoice.Location = New System.Drawing.Point(82, 102)
    Me.LB_ChannelChoice.Name = "LB_ChannelChoice"
    Me.LB_ChannelChoice.Size = New System.Drawing.Size(64, 18)
    Me.LB_ChannelChoice.TabIndex = 43
    '
    'L_ChannelChoice
    '
    Me.L_ChannelChoice.Location = New System.Drawing.Point(0, 102)
    Me.L_ChannelChoice.Name = "L_ChannelChoice"
    Me.L_ChannelChoice.Size = New System.Drawing.Size(80, 16)
    Me.L_ChannelChoice.Text = "Channel cho&ice"
    '
    'frmConnectionConfig
    '
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
    Me.ClientSize = New System.Drawing.Size(638, 455)
    Me.Controls.Add(Me.L_ChannelChoice)
    Me.Controls.Add(Me.LB_ChannelChoice)
    Me.Controls.Add(Me.ChannelLabel)
    Me.Controls.Add(Me.ChannelTextBox)
    Me.Controls.Add(Me.LB_RegisteredBluetoothDevice)
    Me.Controls.Add(Me.L_RegisteredBluetoothDevice)
    Me.Controls.Add(Me.ButtonCancel)
    Me.Controls.Add(Me.ButtonOK)
    Me.Controls.Add(Me.ProfileNrLabel)
    Me.Controls.Add(Me.ProfileNrListBox)
    Me.Controls.Add(Me.ProfileNameLabel)
    Me.Controls.Add(Me.ProfileNameTextBox)
    Me.Controls.Add(Me.ModelLabel)
    Me.Controls.Add(Me.ModelListBox)
    Me.Controls.Add(Me.SMSModeLabel)
    Me.Controls.Add(Me.SMSModeListBox)
    Me.Controls.Add(Me.PortLabel)
    Me.Controls.Add(Me.PortListBox)
    Me.Controls.Add(Me.BaudrateLabel)
    Me.Controls.Add(Me.BaudrateListBox)
    Me.Controls.Add(Me.DatabitsLabel)
    Me.Controls.Add(Me.DatabitsTextBox)
    Me.Controls.Add(Me.ParityLabel)
    Me.Controls.Add(Me.ParityListBox)
    Me.Controls.Add(Me.StopbitsLabel)
    Me.Controls.Add(Me.StopbitsListBox)
    Me.Menu = Me.MainMenu1
    Me.Name = "frmConnectionConfig"
    Me.Text = "frmConnectionConfig"
    Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
    Me.ResumeLayout(False)

  End Sub

#End Region

End Class
