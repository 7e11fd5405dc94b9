Partial Public Class frmLineCalculatorSettings
    Inherits System.Windows.Forms.Form

    Friend WithEvents PostDecimalPositionsLabel As System.Windows.Forms.Label
    Friend WithEvents PostDecimalPositionsNumericUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents SpeakResultOnlyCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents CommaInPlaceOfPointCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.PostDecimalPositionsLabel = New System.Windows.Forms.Label()
        Me.PostDecimalPositionsNumericUpDown = New System.Windows.Forms.NumericUpDown()
        Me.SpeakResultOnlyCheckBox = New System.Windows.Forms.CheckBox()
        Me.CommaInPlaceOfPointCheckBox = New System.Windows.Forms.CheckBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'PostDecimalPositionsLabel
        '
        Me.PostDecimalPositionsLabel.Location = New System.Drawing.Point(8, 24)
        Me.PostDecimalPositionsLabel.Name = "PostDecimalPositionsLabel"
        Me.PostDecimalPositionsLabel.Size = New System.Drawing.Size(160, 24)
        Me.PostDecimalPositionsLabel.TabIndex = 0
        Me.PostDecimalPositionsLabel.Text = "&decimal places"
        '
        'PostDecimalPositionsNumericUpDown
        '
        Me.PostDecimalPositionsNumericUpDown.Location = New System.Drawing.Point(176, 24)
        Me.PostDecimalPositionsNumericUpDown.Maximum = New Decimal(28)
        Me.PostDecimalPositionsNumericUpDown.Name = "PostDecimalPositionsNumericUpDown"
        Me.PostDecimalPositionsNumericUpDown.Size = New System.Drawing.Size(64, 24)
        Me.PostDecimalPositionsNumericUpDown.TabIndex = 1
        '
        'SpeakResultOnlyCheckBox
        '
        Me.SpeakResultOnlyCheckBox.Location = New System.Drawing.Point(8, 56)
        Me.SpeakResultOnlyCheckBox.Name = "SpeakResultOnlyCheckBox"
        Me.SpeakResultOnlyCheckBox.Size = New System.Drawing.Size(272, 24)
        Me.SpeakResultOnlyCheckBox.TabIndex = 2
        Me.SpeakResultOnlyCheckBox.Text = "speak &result only"
        '
        'CommaInPlaceOfPointCheckBox
        '
        Me.CommaInPlaceOfPointCheckBox.Location = New System.Drawing.Point(8, 88)
        Me.CommaInPlaceOfPointCheckBox.Name = "CommaInPlaceOfPointCheckBox"
        Me.CommaInPlaceOfPointCheckBox.Size = New System.Drawing.Size(272, 24)
        Me.CommaInPlaceOfPointCheckBox.TabIndex = 3
        Me.CommaInPlaceOfPointCheckBox.Text = "output &comma in place of point"
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(8, 120)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(74, 24)
        Me.OKButton.TabIndex = 4
        Me.OKButton.Text = "ok"
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(96, 120)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(74, 24)
        Me.CancelButton.TabIndex = 5
        Me.CancelButton.Text = "Cancel"
        '
        'frmLineCalculatorSettings
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(638, 455)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.CommaInPlaceOfPointCheckBox)
        Me.Controls.Add(Me.SpeakResultOnlyCheckBox)
        Me.Controls.Add(Me.PostDecimalPositionsNumericUpDown)
        Me.Controls.Add(Me.PostDecimalPositionsLabel)
        Me.Name = "frmLineCalculatorSettings"
        Me.Text = "line calculator options"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.ResumeLayout(False)

    End Sub

End Class
