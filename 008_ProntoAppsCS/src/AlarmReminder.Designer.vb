Imports Pronto
Partial Class AlarmReminder
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Private WithEvents Tmr_UpdListbox As System.Windows.Forms.Timer
    Friend WithEvents Tmr_Timeout As System.Windows.Forms.Timer
    Friend WithEvents BT_OpenThis As System.Windows.Forms.Button
    Friend WithEvents LB_Reminders As System.Windows.Forms.ListBox
    Friend WithEvents BT_CloseThis As System.Windows.Forms.Button
    Friend WithEvents BT_CloseAll As System.Windows.Forms.Button
    Friend WithEvents L_RemindAgainTime As System.Windows.Forms.Label
    Friend WithEvents TB_RemindAgainTime As Pronto.Controls.TextBox
    Friend WithEvents BT_RemindAllAgain As System.Windows.Forms.Button
    Friend WithEvents BT_RemindThisAgain As System.Windows.Forms.Button
    Friend WithEvents BT_Cancel As System.Windows.Forms.Button
    Friend WithEvents L_Reminders As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.BT_OpenThis = New System.Windows.Forms.Button
        Me.LB_Reminders = New System.Windows.Forms.ListBox
        Me.BT_CloseThis = New System.Windows.Forms.Button
        Me.BT_CloseAll = New System.Windows.Forms.Button
        Me.L_RemindAgainTime = New System.Windows.Forms.Label
        Me.TB_RemindAgainTime = New Pronto.Controls.TextBox
        Me.BT_RemindAllAgain = New System.Windows.Forms.Button
        Me.BT_RemindThisAgain = New System.Windows.Forms.Button
        Me.Tmr_UpdListbox = New System.Windows.Forms.Timer
        Me.BT_Cancel = New System.Windows.Forms.Button
        Me.Tmr_Timeout = New System.Windows.Forms.Timer
        Me.L_Reminders = New System.Windows.Forms.Label
        '
        'BT_OpenThis
        '
        Me.BT_OpenThis.Location = New System.Drawing.Point(8, 152)
        Me.BT_OpenThis.Size = New System.Drawing.Size(120, 18)
        Me.BT_OpenThis.Text = "open this appointment"
        '
        'LB_Reminders
        '
        Me.LB_Reminders.Location = New System.Drawing.Point(8, 25)
        Me.LB_Reminders.Size = New System.Drawing.Size(248, 54)
        '
        'BT_CloseThis
        '
        Me.BT_CloseThis.Location = New System.Drawing.Point(8, 80)
        Me.BT_CloseThis.Size = New System.Drawing.Size(120, 18)
        Me.BT_CloseThis.Text = "close this reminder"
        '
        'BT_CloseAll
        '
        Me.BT_CloseAll.Location = New System.Drawing.Point(136, 80)
        Me.BT_CloseAll.Size = New System.Drawing.Size(120, 18)
        Me.BT_CloseAll.Text = "close all reminders"
        '
        'L_RemindAgainTime
        '
        Me.L_RemindAgainTime.Location = New System.Drawing.Point(8, 104)
        Me.L_RemindAgainTime.Size = New System.Drawing.Size(168, 20)
        Me.L_RemindAgainTime.Text = "remind again in (dd:hh:mm):"
        '
        'TB_RemindAgainTime
        '
        Me.TB_RemindAgainTime.Location = New System.Drawing.Point(184, 104)
        Me.TB_RemindAgainTime.Size = New System.Drawing.Size(72, 20)
        Me.TB_RemindAgainTime.Text = "00:05"
        '
        'BT_RemindAllAgain
        '
        Me.BT_RemindAllAgain.Location = New System.Drawing.Point(136, 128)
        Me.BT_RemindAllAgain.Size = New System.Drawing.Size(120, 18)
        Me.BT_RemindAllAgain.Text = "remind all again"
        '
        'BT_RemindThisAgain
        '
        Me.BT_RemindThisAgain.Location = New System.Drawing.Point(8, 128)
        Me.BT_RemindThisAgain.Size = New System.Drawing.Size(120, 18)
        Me.BT_RemindThisAgain.Text = "remind this again"
        '
        'Tmr_UpdListbox
        '
        Me.Tmr_UpdListbox.Interval = 5000
        '
        'BT_Cancel
        '
        Me.BT_Cancel.Location = New System.Drawing.Point(136, 152)
        Me.BT_Cancel.Size = New System.Drawing.Size(120, 18)
        Me.BT_Cancel.Text = "cancel"
        '
        'Tmr_Timeout
        '
        Me.Tmr_Timeout.Interval = 5000
        '
        'L_Reminders
        '
        Me.L_Reminders.Location = New System.Drawing.Point(10, 5)
        Me.L_Reminders.Size = New System.Drawing.Size(182, 16)
        Me.L_Reminders.Text = "reminded appointments:"
        '
        'AlarmReminder
        '
        Me.ClientSize = New System.Drawing.Size(274, 177)
        Me.Controls.Add(Me.L_Reminders)
        Me.Controls.Add(Me.BT_Cancel)
        Me.Controls.Add(Me.BT_RemindAllAgain)
        Me.Controls.Add(Me.BT_RemindThisAgain)
        Me.Controls.Add(Me.TB_RemindAgainTime)
        Me.Controls.Add(Me.L_RemindAgainTime)
        Me.Controls.Add(Me.BT_CloseAll)
        Me.Controls.Add(Me.BT_CloseThis)
        Me.Controls.Add(Me.LB_Reminders)
        Me.Controls.Add(Me.BT_OpenThis)
        Me.Text = "Reminder"

    End Sub
End Class
