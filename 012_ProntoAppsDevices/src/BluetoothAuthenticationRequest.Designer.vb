Partial Class BluetoothAuthenticationRequest
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Richiesto da Progettazione Windows Form
    Friend WithEvents PinLabel As System.Windows.Forms.Label
    Friend WithEvents PINTextBox As Pronto.Controls.TextBox
    Friend WithEvents AcceptButton As System.Windows.Forms.Button
    Friend WithEvents RefuseButton As System.Windows.Forms.Button
    Friend WithEvents RequestDeviceTextBox As Pronto.Controls.TextBox
    Friend WithEvents RequestDeviceLabel As System.Windows.Forms.Label
    Friend WithEvents TimerHide As System.Windows.Forms.Timer
    Friend WithEvents LabelInfo As System.Windows.Forms.Label

    'Richiesto da Progettazione Windows Form
    'E' necessario per la modalità Progettazione Windows Form.
    'Può essere modificato utilizzando Progettazione Windows Form. 
    'Non modificarlo nell'Editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.PinLabel = New System.Windows.Forms.Label
        Me.PINTextBox = New Pronto.Controls.TextBox
        Me.AcceptButton = New System.Windows.Forms.Button
        Me.RefuseButton = New System.Windows.Forms.Button
        Me.RequestDeviceTextBox = New Pronto.Controls.TextBox
        Me.RequestDeviceLabel = New System.Windows.Forms.Label
        Me.TimerHide = New System.Windows.Forms.Timer
        Me.LabelInfo = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'PinLabel
        '
        Me.PinLabel.Location = New System.Drawing.Point(8, 80)
        Me.PinLabel.Name = "PinLabel"
        Me.PinLabel.Size = New System.Drawing.Size(100, 24)
        Me.PinLabel.Text = "PIN"
        '
        'PINTextBox
        '
        Me.PINTextBox.Location = New System.Drawing.Point(110, 80)
        Me.PINTextBox.Name = "PINTextBox"
        Me.PINTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PINTextBox.Size = New System.Drawing.Size(112, 23)
        Me.PINTextBox.TabIndex = 5
        Me.PINTextBox.Text = "1234"
        '
        'AcceptButton
        '
        Me.AcceptButton.Location = New System.Drawing.Point(16, 120)
        Me.AcceptButton.Name = "AcceptButton"
        Me.AcceptButton.Size = New System.Drawing.Size(112, 24)
        Me.AcceptButton.TabIndex = 4
        Me.AcceptButton.Text = "&Accept"
        '
        'RefuseButton
        '
        Me.RefuseButton.Location = New System.Drawing.Point(160, 120)
        Me.RefuseButton.Name = "RefuseButton"
        Me.RefuseButton.Size = New System.Drawing.Size(112, 24)
        Me.RefuseButton.TabIndex = 3
        Me.RefuseButton.Text = "&Refuse"
        '
        'RequestDeviceTextBox
        '
        Me.RequestDeviceTextBox.Location = New System.Drawing.Point(110, 48)
        Me.RequestDeviceTextBox.Name = "RequestDeviceTextBox"
        Me.RequestDeviceTextBox.ReadOnly = True
        Me.RequestDeviceTextBox.Size = New System.Drawing.Size(152, 23)
        Me.RequestDeviceTextBox.TabIndex = 2
        '
        'RequestDeviceLabel
        '
        Me.RequestDeviceLabel.Location = New System.Drawing.Point(8, 48)
        Me.RequestDeviceLabel.Name = "RequestDeviceLabel"
        Me.RequestDeviceLabel.Size = New System.Drawing.Size(100, 24)
        Me.RequestDeviceLabel.Text = "Device"
        '
        'LabelInfo
        '
        Me.LabelInfo.Location = New System.Drawing.Point(8, 8)
        Me.LabelInfo.Name = "LabelInfo"
        Me.LabelInfo.Size = New System.Drawing.Size(304, 24)
        Me.LabelInfo.Text = "Bluetooth request"
        '
        'BluetoothAuthenticationRequest
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.LabelInfo)
        Me.Controls.Add(Me.RequestDeviceLabel)
        Me.Controls.Add(Me.RequestDeviceTextBox)
        Me.Controls.Add(Me.RefuseButton)
        Me.Controls.Add(Me.AcceptButton)
        Me.Controls.Add(Me.PINTextBox)
        Me.Controls.Add(Me.PinLabel)
        Me.Name = "BluetoothAuthenticationRequest"
        Me.Text = "BluetoothAutenticationRequest"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
