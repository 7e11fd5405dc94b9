Namespace VoiceRecorder
Partial Class Voice
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents MenuItem1 As System.Windows.Forms.MenuItem
    Friend WithEvents MI_File As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Extras As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Record As System.Windows.Forms.MenuItem
    Friend WithEvents MI_Delete As System.Windows.Forms.MenuItem
    Friend WithEvents HideTimer As System.Windows.Forms.Timer
    Friend WithEvents PreventFromShutdown_Timer As System.Windows.Forms.Timer
    Friend WithEvents L_Files As System.Windows.Forms.Label
    Friend WithEvents LB_Files As System.Windows.Forms.ListBox
    Friend WithEvents miRecQual As System.Windows.Forms.MenuItem
    Friend WithEvents miQualNormal As System.Windows.Forms.MenuItem
    Friend WithEvents miQualGood As System.Windows.Forms.MenuItem
    Friend WithEvents miQualVeryGood As System.Windows.Forms.MenuItem
    Friend WithEvents miEncoding As System.Windows.Forms.MenuItem
    Friend WithEvents miEncWav As System.Windows.Forms.MenuItem
    Friend WithEvents miEncMp3 As System.Windows.Forms.MenuItem
    Friend WithEvents miRecCardID As System.Windows.Forms.MenuItem
    Friend WithEvents miRecAlarm As System.Windows.Forms.MenuItem
    Friend WithEvents mi_Time As System.Windows.Forms.MenuItem
    Friend WithEvents MI_PlayShownFile As System.Windows.Forms.MenuItem
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.MenuItem1 = New System.Windows.Forms.MenuItem
        Me.MI_File = New System.Windows.Forms.MenuItem
        Me.MI_Delete = New System.Windows.Forms.MenuItem
        Me.MI_Extras = New System.Windows.Forms.MenuItem
        Me.MI_PlayShownFile = New System.Windows.Forms.MenuItem
        Me.MI_Record = New System.Windows.Forms.MenuItem
        Me.miRecCardID = New System.Windows.Forms.MenuItem
        Me.miRecAlarm = New System.Windows.Forms.MenuItem
        Me.miRecQual = New System.Windows.Forms.MenuItem
        Me.miQualNormal = New System.Windows.Forms.MenuItem
        Me.miQualGood = New System.Windows.Forms.MenuItem
        Me.miQualVeryGood = New System.Windows.Forms.MenuItem
        Me.miEncoding = New System.Windows.Forms.MenuItem
        Me.miEncWav = New System.Windows.Forms.MenuItem
        Me.miEncMp3 = New System.Windows.Forms.MenuItem
        Me.HideTimer = New System.Windows.Forms.Timer()
        Me.PreventFromShutdown_Timer = New System.Windows.Forms.Timer()
        Me.L_Files = New System.Windows.Forms.Label
        Me.LB_Files = New System.Windows.Forms.ListBox
        Me.mi_Time = New System.Windows.Forms.MenuItem
        Me.SuspendLayout()
        '
        'MainMenu1
        '
        Me.MainMenu1.MenuItems.Add(Me.MenuItem1)
        '
        'MenuItem1
        '
        Me.MenuItem1.MenuItems.Add(Me.MI_File)
        Me.MenuItem1.MenuItems.Add(Me.MI_Extras)
        Me.MenuItem1.Text = "Menu"
        '
        'MI_File
        '
        Me.MI_File.MenuItems.Add(Me.MI_Delete)
        Me.MI_File.Text = "&File f+B9B8"

        Me.MI_Delete.Text = "&Delete d+B9B8"
        '
        'MI_Extras
        '
        Me.MI_Extras.MenuItems.Add(Me.MI_PlayShownFile)
        Me.MI_Extras.MenuItems.Add(Me.MI_Record)
        Me.MI_Extras.MenuItems.Add(Me.miRecCardID)
        Me.MI_Extras.MenuItems.Add(Me.miRecAlarm)
        Me.MI_Extras.MenuItems.Add(Me.miRecQual)
        Me.MI_Extras.MenuItems.Add(Me.mi_Time)
        Me.MI_Extras.MenuItems.Add(Me.miEncoding)
        Me.MI_Extras.Text = "E&xtras r+B9B8"
        '
        'MI_PlayShownFile
        '
        Me.MI_PlayShownFile.Text = "&play B9{sc}B9,W5"
        '
        'MI_Record
        '
        Me.MI_Record.Text = "&record "
        '
        'miRecCardID
        '
        Me.miRecCardID.Text = "Record CardID.wav"
        '
        'miRecAlarm
        '
        Me.miRecAlarm.Text = "Record Alarm"
        '
        'miRecQual
        '
        Me.miRecQual.MenuItems.Add(Me.miQualNormal)
        Me.miRecQual.MenuItems.Add(Me.miQualGood)
        Me.miRecQual.MenuItems.Add(Me.miQualVeryGood)
        Me.miRecQual.Text = "Record Quality"
        '
        'miQualNormal
        '
        Me.miQualNormal.Text = "Normal"
        '
        'miQualGood
        '
        Me.miQualGood.Text = "Good"
        '
        'miQualVeryGood
        '
        Me.miQualVeryGood.Text = "Very Good"
        '
        'miEncoding
        '
        Me.miEncoding.Enabled = False
        Me.miEncoding.MenuItems.Add(Me.miEncWav)
        Me.miEncoding.MenuItems.Add(Me.miEncMp3)
        Me.miEncoding.Text = "Encoding"
        '
        'miEncWav
        '
        Me.miEncWav.Text = "WAV"
        '
        'miEncMp3
        '
        Me.miEncMp3.Text = "MP3"
        '
        'HideTimer
        '
        Me.HideTimer.Interval = 2000
        '
        'PreventFromShutdown_Timer
        '
        Me.PreventFromShutdown_Timer.Interval = 60000
        '
        'L_Files
        '
        Me.L_Files.Location = New System.Drawing.Point(8, 29)
        Me.L_Files.Name = "L_Files"
        Me.L_Files.Size = New System.Drawing.Size(100, 20)
        Me.L_Files.Text = "Files:"
        '
        'LB_Files
        '
        Me.LB_Files.Location = New System.Drawing.Point(8, 48)
        Me.LB_Files.Name = "LB_Files"
        Me.LB_Files.Size = New System.Drawing.Size(296, 130)
        Me.LB_Files.TabIndex = 0
        '
        'mi_Time
        '
        Me.mi_Time.Text = "Record Time"
        '
        'Voice
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.ClientSize = New System.Drawing.Size(322, 245)
        Me.Controls.Add(Me.LB_Files)
        Me.Controls.Add(Me.L_Files)
        Me.Menu = Me.MainMenu1
        Me.Name = "Voice"
        Me.Text = "Voice"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
End Namespace
