' Formats reminder text for appointments and provides a form for editing reminder settings.
' clsRemindItem turns a subject and start time into a line saying the appointment is now, upcoming
' or past, using templates from the shared AlarmReminder_Strings instance. Items sort by start
' time. ReminderSettings copies an AlarmReminderSettings object into its checkboxes on Show. On OK
' it writes the checkbox values back into that same object and saves them to Calendar.xml; OK and
' Cancel each raise done with the matching result, and the form does not close itself.
#Region " Imports "
Imports Pronto
#End Region

Public Class AlarmReminder_Strings
  Public str_APPOINTMENT_now As String = "_APPOINTMENT_ now"
  Public str_APPOINTMENT_expired_since_TIMESPAN_ As String = "_APPOINTMENT_ expired since _TIMESPAN_"
  Public str_APPOINTMENT_in_TIMESPAN_ As String = "_APPOINTMENT_ in _TIMESPAN_"
End Class

Public Class clsRemindItem
  Implements IComparable
    ''' <summary>
    ''' ToString reads its templates from this shared instance, so it must be assigned before any
    ''' item is formatted.
    ''' </summary>
    Public Shared str As AlarmReminder_Strings
  Public ReadOnly ID As InTheHand.WindowsMobile.PocketOutlook.ItemId
  Public ReadOnly starttime As Date
  Public ReadOnly subject As String
  ''' <summary>
  ''' The constructor never sets this, so it keeps Date's default value until a caller assigns it.
  ''' </summary>
  Public NextAlarmTime As Date
  Public Sub New(ByVal AppID As InTheHand.WindowsMobile.PocketOutlook.ItemId, ByVal starttime As Date, ByVal subject As String)
    Me.ID = AppID
    Me.starttime = starttime
    Me.subject = subject
  End Sub

  Public Overrides Function ToString() As String
    Dim result As String = ""
    Dim now As Date = Pronto.DateTime.GetLocalTime()
    ' A positive span means the start is still ahead; for example, a start of 10:30 at 10:20 gives
    ' +10 minutes and takes the "in" branch.
    Dim ts As TimeSpan = starttime.Subtract(now)
    Pronto.DateTime.TimeSpanFn.RoundToMinutes(ts)
    ' remove seconds and ms for unambiguous results
    Select Case ts.CompareTo(TimeSpan.Zero)
      Case 0
        result = str.str_APPOINTMENT_now
        result = result.Replace("_APPOINTMENT_", subject)
      Case Is < 0
        result = str.str_APPOINTMENT_expired_since_TIMESPAN_
        result = result.Replace("_APPOINTMENT_", subject)
        ' Negated so a past appointment shows a positive span; for example, -15 minutes is shown
        ' as 15 minutes.
        result = result.Replace("_TIMESPAN_", Pronto.DateTime.TimeSpanFn.ts2DHMstr(ts.Negate(), True, True))
      Case Is > 0
        result = str.str_APPOINTMENT_in_TIMESPAN_
        result = result.Replace("_APPOINTMENT_", subject)
        result = result.Replace("_TIMESPAN_", Pronto.DateTime.TimeSpanFn.ts2DHMstr(ts, True, True))
    End Select
    Return result
  End Function

  ''' <summary>
  ''' Any object that is not a clsRemindItem compares as smaller, so this item sorts after it.
  ''' </summary>
  Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
    If TypeOf obj Is clsRemindItem Then
      Dim that As clsRemindItem = DirectCast(obj, clsRemindItem)
      Return Me.starttime.CompareTo(that.starttime)
    Else
      Return 1
    End If
  End Function
End Class

Public Class AlarmReminderSettings
  Public RemindMe As Boolean = True
  Public RemindWithSound As Boolean = True
  Public AutoReminderTime As Integer = 10
  Public TB_RemindAgainTime_DefaultText As String = "00:05"
End Class

Partial Public Class ReminderSettings

  Public Sub New()
    MyBase.New()
    ' This call is required by Windows Form Designer.
    InitializeComponent()
    ' Add any initialization after the InitializeComponent call
    MyNew()
  End Sub

  Private WithEvents FormReader As FormReader
  Private sett As AlarmReminderSettings

  Public Event done(ByVal result As DialogResult)
  Private Sub MyNew()
    FormReader = New FormReader(Me, False)
    With FormReader
      .LocalizeControls("Calendar.xml", Nothing)
      .SetDefaultButton(BT_OK)
      .SetCancelButton(BT_Cancel)
    End With
  End Sub

  Public Overloads Sub Show(ByVal settings As AlarmReminderSettings)
    ' The reference is kept so that SaveAndExit updates the caller's own settings object.
    Me.sett = settings
    Me.CB_Remind.Checked = settings.RemindMe
    Me.CB_RemindWithSound.Checked = settings.RemindWithSound
    ' The sound option can only be changed while reminding is on; CbRemind_CheckStateChanged
    ' applies the same rule when the box is toggled.
    Me.CB_RemindWithSound.Enabled = Me.CB_Remind.Checked
    Me.Focus()
    Me.CB_Remind.Focus()
    Me.ActiveControl = Me.CB_Remind
    MyBase.Show()
  End Sub

  Private Sub BtCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
    Me.Cancel()
  End Sub

  Private Sub BtOK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_OK.Click
    Me.SaveAndExit()
  End Sub

  Private Sub CbRemind_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Remind.CheckStateChanged
    Me.CB_RemindWithSound.Enabled = Me.CB_Remind.Checked
  End Sub

  Private Sub SaveAndExit()
    sett.RemindMe = CB_Remind.Checked
    sett.RemindWithSound = CB_RemindWithSound.Checked
    ' The settings are saved to the same file the form is localized from.
    Pronto.FormReader.WriteUserData(sett, "Calendar.xml", "")
    ' The form stays open; the done handler decides what happens next.
    RaiseEvent done(Windows.Forms.DialogResult.OK)
  End Sub
  Private Sub Cancel()
    ' The settings object is left untouched, so unsaved checkbox changes are discarded.
    RaiseEvent done(Windows.Forms.DialogResult.Cancel)
  End Sub
End Class
