Partial Public Class ReminderSettings
  Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
  ' Form overrides dispose to clean up the component list.
  Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
    MyBase.Dispose(disposing)
  End Sub
  ' NOTE: The following procedure is required by the Windows Form Designer
  ' It can be modified using the Windows Form Designer.  
  ' Do not modify it using the code editor.
  Friend WithEvents BT_Cancel As System.Windows.Forms.Button
  Friend WithEvents CB_RemindWithSound As System.Windows.Forms.CheckBox
  Friend WithEvents CB_Remind As System.Windows.Forms.CheckBox
  Friend WithEvents BT_OK As System.Windows.Forms.Button
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.BT_Cancel = New System.Windows.Forms.Button()
    Me.CB_RemindWithSound = New System.Windows.Forms.CheckBox()
    Me.CB_Remind = New System.Windows.Forms.CheckBox()
    Me.BT_OK = New System.Windows.Forms.Button()
    '
    'BT_Cancel
    '
    Me.BT_Cancel.Location = New System.Drawing.Point(176, 112)
    Me.BT_Cancel.Text = "cancel"
    '
    'CB_RemindWithSound
    '
    Me.CB_RemindWithSound.Location = New System.Drawing.Point(56, 48)
    Me.CB_RemindWithSound.Size = New System.Drawing.Size(160, 20)
    Me.CB_RemindWithSound.Text = "remind with sound"
    '
    'CB_Remind
    '
    Me.CB_Remind.Location = New System.Drawing.Point(56, 16)
    Me.CB_Remind.Size = New System.Drawing.Size(160, 20)
    Me.CB_Remind.Text = "remind"
    '
    'BT_OK
    '
    Me.BT_OK.Location = New System.Drawing.Point(56, 112)
    Me.BT_OK.Text = "OK"
    '
    'ReminderSettings
    '
    Me.ClientSize = New System.Drawing.Size(314, 183)
    Me.Controls.Add(Me.BT_OK)
    Me.Controls.Add(Me.CB_Remind)
    Me.Controls.Add(Me.CB_RemindWithSound)
    Me.Controls.Add(Me.BT_Cancel)
    Me.Text = "Reminder Settings"

  End Sub
#End Region
End Class
