' Edits a Pocket Outlook appointment in a form, either a new one or the appointment returned by
' MyAppointment.clone for an existing one or for one exception of a series. Show puts the working
' appointment into app_edit and fills the controls through fill_lines. OK runs read_lines, which
' validates the fields and writes them back into app_edit; a nonzero error code goes to ShowMB
' instead. The recurrence pattern is edited in a separate EditRecurrence form, whose done event
' can replace app_edit. Every way out ends in the Done event, and the owner of the form handles
' the result.
Imports InTheHand.WindowsMobile.PocketOutlook

Public Class EditAppointment


    ''' <summary>
    ''' Default English texts. LocalizeStrings in MyNew can overwrite them from Calendar.xml.
    ''' Markers such as _X_, _Y_, _WEEKDAYS_ are replaced in GetReccurrenceText.
    ''' </summary>
    Private Class EditAppointment_Strings
        Public NoEndDate As String = "no enddate"
        Public every_X_day As String = "every _X_. day"
        Public every_X_week_on_WEEKDAYS_ As String = "every _X_. week on _WEEKDAYS_"
        Public every_X_month_on_the_DAYOFMONTH_ As String = "every _X_. month on the _DAYOFMONTH_"
        Public every_X_month_on_the_Y__WEEKDAYS_ As String = "every _X_. month on the _Y_. _WEEKDAYS_"
        Public every_year_on_the_DATE_ As String = "every year on the _DATE_"
        Public every_year_in_MONTH_on_the_Y__WEEKDAYS_ As String = "every year in _MONTH_ on the _Y_. _WEEKDAYS_"
        Public err_InvalidStartDate As String = "invalid startdate"
        Public err_InvalidStartTime As String = "invalid starttime"
        Public err_InvalidEndDate As String = "invalid enddate"
        Public err_InvalidEndTime As String = "invalid endtime"
        Public err_EndHasToBeLaterThanStart As String = "end has to be later than start"
        Public err_InvalidReminderTimespan As String = "invalid reminder-timespan"
        Public err_InvalidDuration As String = "duration has to be less than 31 days!"
        Public MB_ExceptionsWillBeLost As String = "All ecxeptions of this series will be lost. OK?"
        Public Instance_Last As String = "last"

        Public BusyStatus_Free As String = "free"
        Public BusyStatus_Tentative As String = "tentative"
        Public BusyStatus_Busy As String = "busy"
        Public BusyStatus_OutOfOffice As String = "out of office"
    End Class

    Dim str As EditAppointment_Strings

    ''' <summary>
    ''' Reference to the appointment the edit started from. It is handed back unchanged in every
    ''' Done event, and SaveAndExit reads OrigApp.app to detect pattern changes.
    ''' </summary>
    Dim OrigApp As mCalendar.MyApp
    Dim EditException As Boolean
    ''' <summary>
    ''' Working appointment that all edits are written into. read_lines fills it, and
    ''' frmEditRec_done may replace it.
    ''' </summary>
    Dim app_edit As Appointment
    Dim Mode_New As Boolean
    ''' <summary>
    ''' While True, changes to start date or time move the end to start plus 30 minutes
    ''' (AdaptEndTime). Any manual end edit sets it to False.
    ''' </summary>
    Dim ChangeEndTime As Boolean
    ''' <summary>
    ''' Error code of the last ShowMB call, so that MB_done knows which field to focus once the
    ''' message box closes.
    ''' </summary>
    Dim MB_type As Integer

    Private WithEvents FormReader As Pronto.FormReader
    Private WithEvents frmEditRec As EditRecurrence

    ''' <summary>
    ''' Set by AdaptEndTime while it writes the end fields itself, so the end TextChanged handlers
    ''' do not mistake that for a user edit.
    ''' </summary>
    Dim Flag_SuppressEvents As Boolean = False

    Public Sub New()

        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        MyNew()

    End Sub


    Private Sub MyNew()
        ' str must exist before LocalizeStrings fills it and before the busy-status list is built
        ' from it.
        str = New EditAppointment_Strings
        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Calendar.xml", Nothing)
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
            .LocalizeStrings(str, "Calendar.xml", "")
        End With

        ' The reminder box parses days/hours/minutes, the same format ts2DHMstr writes in
        ' fill_lines and DHMstr2ts reads in read_lines.
        TB_ReminderTime.ParserControlData.specificType = Pronto.SpeechParser.enSpecificType.DHM

        ' The item order here defines the indexes 0–3 that GetBusyStatusIndex and ReadBusyStatus
        ' map to BusyStatus values; all three must stay in sync.
        LB_BusyStatus.Items.Clear()
        LB_BusyStatus.Items.Add(str.BusyStatus_Free)
        LB_BusyStatus.Items.Add(str.BusyStatus_Tentative)
        LB_BusyStatus.Items.Add(str.BusyStatus_Busy)
        LB_BusyStatus.Items.Add(str.BusyStatus_OutOfOffice)

        frmEditRec = New EditRecurrence()
    End Sub

    Public Overloads Sub Show(ByVal app As Appointment, ByVal Cookie_OrigApp As mCalendar.MyApp, ByVal EditException As Boolean)

        ' Cleared before fill_lines so the start fields written there do not trigger AdaptEndTime
        ' and overwrite the loaded end.
        ChangeEndTime = False

        OrigApp = Cookie_OrigApp

        Me.EditException = EditException

        If app Is Nothing Then
            'Neuer Termin wird angelegt
            app_edit = mCalendar.new_appointment()
            Dim t As Date = Pronto.DateTime.GetLocalTime()
            Dim d As Date = mCalendar.ShownDateTime.Date
            ' Clamps the shown date to the 1900–2199 range that read_lines accepts. For example, a
            ' shown date in 2250 becomes 12/31/2199.
            If d < #01/01/1900# Then d = #01/01/1900#
            If d >= #01/01/2200# Then d = #12/31/2199#
            ' The shown day gets the current clock time. With the shown day 3 May and the time
            ' 14:07, start is 14:07 and end is 14:37.
            d = d.AddHours(t.Hour).AddMinutes(t.Minute)
            app_edit.Start = d
            app_edit.End = app_edit.Start.AddMinutes(30)
            app_edit.AllDayEvent = False
            app_edit.BusyStatus = BusyStatus.Busy
            Mode_New = True
        Else
            'Bestehender Termin soll editiert werden
            app_edit = MyAppointment.clone(app, EditException)
            Mode_New = False
        End If

        Dim RecurrenceText As String = ""
        ' When the source is recurring but the working copy is not, the text is built from the
        ' source's pattern, so the series' recurrence still appears.
        If app IsNot Nothing Then
            If app.IsRecurring AndAlso Not app_edit.IsRecurring Then
                RecurrenceText = GetReccurrenceText(app.RecurrencePattern)
            End If
        End If

        fill_lines(app_edit, RecurrenceText)

        TB_Subject.Focus()
        ActiveControl = TB_Subject

        ' Set only after fill_lines, because filling the end fields fires their TextChanged
        ' handlers, which would reset the flag to False. For a new appointment the end then
        ' follows the start.
        If Mode_New Then ChangeEndTime = True

        MyBase.Show()
    End Sub

    Private Sub fill_lines(ByVal app As Appointment, Optional ByVal RecurrenceText As String = "")

        TB_Subject.Text = app.Subject
        TB_Location.Text = app.Location
        CB_AllDay.Checked = app.AllDayEvent
        CB_Reminder.Checked = app.ReminderSet
        TB_ReminderTime.Enabled = CB_Reminder.Checked
        ' The reminder minutes become a TimeSpan so they can be shown as days/hours/minutes; 90
        ' minutes is shown as 1 hour 30 minutes in that format.
        TB_ReminderTime.Text = Pronto.DateTime.TimeSpanFn.ts2DHMstr(New TimeSpan(0, app.ReminderMinutesBeforeStart, 0), True, True)
        TB_StartTime.Enabled = Not CB_AllDay.Checked
        TB_EndTime.Enabled = Not CB_AllDay.Checked
        LB_BusyStatus.SelectedIndex = GetBusyStatusIndex(app)


        TB_Body.Text = Pronto.Applications.Outlook.GetBodyInkString(app)
        TB_Categories.Text = app.Categories
        CB_Private.Checked = (app.Sensitivity = Sensitivity.Private)

        ' A series being edited as a whole takes its dates and times from the recurrence pattern
        ' rather than from Start/End.
        If app.IsRecurring And Not (EditException) Then
            'Wiederkehrender Termin:
            MyAppointment.TestPatternStartDate(app, True)

            TB_StartDate.Text = Pronto.DateTime.Date2Str(app.RecurrencePattern.PatternStartDate.Date)
            TB_StartTime.Text = Pronto.DateTime.Time2HMStr(app.RecurrencePattern.PatternStartTime)
            ' For all-day events the shown end date is the pattern start date plus the duration,
            ' minus one day. A 2-day duration starting 10 May shows 11 May.
            If app.AllDayEvent Then
                Dim endDate As Date = app.RecurrencePattern.PatternStartDate.Date
                endDate = endDate.Add(app.Duration).AddDays(-1)
                TB_EndDate.Text = Pronto.DateTime.Date2Str(endDate)
            Else
                ' For timed events the end date is the start date plus the start time plus the
                ' duration. A 23:00 start with a 2-hour duration shows the next day.
                Dim endDate As Date = app.RecurrencePattern.PatternStartDate.Date
                endDate = endDate.Add(app.RecurrencePattern.PatternStartTime.TimeOfDay)
                endDate = endDate.Add(app.RecurrencePattern.Duration)
                TB_EndDate.Text = Pronto.DateTime.Date2Str(endDate)
            End If
            TB_EndTime.Text = Pronto.DateTime.Time2HMStr(app.RecurrencePattern.PatternEndTime)

            TB_Recurring.Enabled = True
            ' An empty RecurrenceText means that no text was passed in; the text is then built
            ' from the appointment's own pattern.
            If (RecurrenceText = "") Then
                TB_Recurring.Text = GetReccurrenceText(app.RecurrencePattern)
            Else
                TB_Recurring.Text = RecurrenceText
            End If
            BT_ChangeRecurrence.Enabled = True
            ' Focus moves to the other button before this one is disabled, so focus does not stay
            ' on a disabled control.
            If (BT_SetRecurrence.Focused) Then BT_ChangeRecurrence.Focus()
            BT_SetRecurrence.Enabled = False

        Else
            'Nicht wiederkehrender Termin oder Ausnahme-Termin:
            TB_StartDate.Text = Pronto.DateTime.Date2Str(app.Start.Date)
            TB_StartTime.Text = Pronto.DateTime.Time2HMStr(app.Start)
            TB_EndDate.Text = Pronto.DateTime.Date2Str(app.End.Date)
            TB_EndTime.Text = Pronto.DateTime.Time2HMStr(app.End)
            ' An exception shows its series' recurrence as text, but both recurrence buttons are
            ' disabled so the pattern cannot be changed from here.
            If EditException Then
                TB_Recurring.Enabled = True
                If (RecurrenceText = "") Then
                    TB_Recurring.Text = GetReccurrenceText(app.RecurrencePattern)
                Else
                    TB_Recurring.Text = RecurrenceText
                End If
                BT_SetRecurrence.Enabled = False
                BT_ChangeRecurrence.Enabled = False
            Else
                TB_Recurring.Enabled = False
                TB_Recurring.Text = ""
                BT_SetRecurrence.Enabled = True
                If (BT_ChangeRecurrence.Focused) Then BT_SetRecurrence.Focus()
                BT_ChangeRecurrence.Enabled = False
            End If
        End If

        ' Privacy and categories are locked when editing an exception and unlocked otherwise. The
        ' form is reused, so both branches are needed.
        If EditException Then
            CB_Private.Enabled = False
            TB_Categories.Enabled = False
            BT_SelectCategories.Enabled = False
        Else
            CB_Private.Enabled = True
            TB_Categories.Enabled = True
            BT_SelectCategories.Enabled = True
        End If
    End Sub

    Private Function GetBusyStatusIndex(ByVal app As Appointment) As Integer

        ' The values must match the LB_BusyStatus item order from MyNew. A status not listed here
        ' falls through without a Return, which gives the Integer default 0, i.e. "free".
        Select Case app.BusyStatus
            Case BusyStatus.Free
                Return 0
            Case BusyStatus.Tentative
                Return 1
            Case BusyStatus.Busy
                Return 2
            Case BusyStatus.OutOfOffice
                Return 3
        End Select
    End Function

    Private Function ReadBusyStatus() As BusyStatus
        ' With no selection (-1) or any other index, the result is Free.
        Select Case LB_BusyStatus.SelectedIndex
            Case 0
                Return BusyStatus.Free
            Case 1
                Return BusyStatus.Tentative
            Case 2
                Return BusyStatus.Busy
            Case 3
                Return BusyStatus.OutOfOffice
        End Select
        Return BusyStatus.Free
    End Function

    'TB_Recurring.Text = "every _x_ week on _weekdays_"
    Private Function GetReccurrenceText(ByVal p As Recurrence) As String

        ' The template is picked by the pattern type and its markers are filled in. A weekly
        ' pattern with interval 2 on Monday and Wednesday gives "every 2. week on Mon,Wed" with
        ' English day names. An unlisted type returns "".
        Dim text As String = ""

        Select Case p.RecurrenceType
            Case RecurrenceType.Daily
                text = str.every_X_day.Replace("_X_", p.Interval.ToString)
            Case RecurrenceType.Weekly
                text = str.every_X_week_on_WEEKDAYS_
                text = text.Replace("_X_", p.Interval.ToString)
                text = text.Replace("_WEEKDAYS_", GetDayOfWeekText(p.DaysOfWeekMask))
            Case RecurrenceType.Monthly
                text = str.every_X_month_on_the_DAYOFMONTH_
                text = text.Replace("_X_", p.Interval.ToString)
                text = text.Replace("_DAYOFMONTH_", p.DayOfMonth.ToString)
            Case RecurrenceType.MonthNth
                text = str.every_X_month_on_the_Y__WEEKDAYS_
                text = text.Replace("_X_", p.Interval.ToString)
                ' The Last instance is shown with the localized word; other instances use the
                ' number from MyAppointment.GetInstanceValue.
                If (p.Instance = WeekOfMonth.Last) Then
                    text = text.Replace("_Y_", str.Instance_Last)
                Else
                    text = text.Replace("_Y_", MyAppointment.GetInstanceValue(p.Instance).ToString)
                End If
                text = text.Replace("_WEEKDAYS_", GetDayOfWeekText(p.DaysOfWeekMask))
            Case RecurrenceType.Yearly
                text = str.every_year_on_the_DATE_
                ' The year 2004 is only a carrier for day and month. As a leap year it also lets
                ' 29 February be built.
                text = text.Replace("_DATE_", Pronto.DateTime.Date2DMStr(New DateTime(2004, p.MonthOfYear, p.DayOfMonth)))
            Case RecurrenceType.YearNth
                text = str.every_year_in_MONTH_on_the_Y__WEEKDAYS_
                ' The month is 1-based, while AbbreviatedMonthNames is indexed from 0, hence the
                ' -1.
                text = text.Replace("_MONTH_", Pronto.Strings.MyCultureInfo.DateTimeFormat.AbbreviatedMonthNames(p.MonthOfYear - 1))
                If p.Instance = WeekOfMonth.Last Then
                    text = text.Replace("_Y_", str.Instance_Last)
                Else
                    text = text.Replace("_Y_", MyAppointment.GetInstanceValue(p.Instance).ToString)
                End If
                text = text.Replace("_WEEKDAYS_", GetDayOfWeekText(p.DaysOfWeekMask))
        End Select

        Return text
    End Function

    Private Function GetDayOfWeekText(ByVal m As DaysOfWeek) As String

        Dim text As String = ""
        ' AbbreviatedDayNames starts with Sunday at index 0. The checks below list Monday first
        ' and Sunday last, so Sunday uses index 0 at the end.
        Dim WeekdayNames() As String = Pronto.Strings.MyCultureInfo.DateTimeFormat.AbbreviatedDayNames

        If ((m And DaysOfWeek.Monday) <> 0) Then
            text &= WeekdayNames(1) & ","
        End If
        If ((m And DaysOfWeek.Tuesday) <> 0) Then
            text &= WeekdayNames(2) & ","
        End If
        If ((m And DaysOfWeek.Wednesday) <> 0) Then
            text &= WeekdayNames(3) & ","
        End If
        If ((m And DaysOfWeek.Thursday) <> 0) Then
            text &= WeekdayNames(4) & ","
        End If
        If ((m And DaysOfWeek.Friday) <> 0) Then
            text &= WeekdayNames(5) & ","
        End If
        If ((m And DaysOfWeek.Saturday) <> 0) Then
            text &= WeekdayNames(6) & ","
        End If
        If ((m And DaysOfWeek.Sunday) <> 0) Then
            text &= WeekdayNames(0) & ","
        End If
        ' Each name is appended with a comma and the final comma is trimmed. An empty mask yields
        ' "".
        text = text.TrimEnd(","c)

        Return text
    End Function

    ''' <summary>
    ''' Reads fields of edit-form and writes them into the Appointment-object.
    ''' Returns 0 if all values are conform.
    ''' </summary>
    Private Function read_lines(ByRef app As Appointment) As Integer
        ' Error codes: 1 start date, 2 start time, 3 end date, 4 end time, 5 end before start, 6
        ' reminder, 7 duration. All checks run before anything is written, so a nonzero result
        ' leaves app unchanged.
        Dim startDate, endDate, startTime, endTime As Date
        Dim reminderTime As TimeSpan
        Dim success As Boolean

        startDate = Pronto.DateTime.Str2Date(TB_StartDate.Text, success)
        ' Only the years 1900–2199 are accepted. Show clamps new appointments to the same range.
        If success = False OrElse startDate.Year < 1900 Then Return 1
        If startDate.Year >= 2200 Then Return 1

        endDate = Pronto.DateTime.Str2Date(TB_EndDate.Text, success)
        If success = False OrElse endDate.Year < 1900 Then Return 3
        If endDate.Year >= 2200 Then Return 3

        ' The time parts are dropped first. All-day events keep midnight; timed events add the
        ' parsed times next.
        startDate = startDate.Date
        endDate = endDate.Date
        If CB_AllDay.Checked = False Then
            startTime = Pronto.DateTime.Str2Time(TB_StartTime.Text, success)
            If success = False Then Return 2
            startDate = startDate.Add(startTime.TimeOfDay)

            endTime = Pronto.DateTime.Str2Time(TB_EndTime.Text, success)
            If success = False Then Return 4
            endDate = endDate.Add(endTime.TimeOfDay)
        End If
        ' An end equal to the start passes; only an end earlier than the start fails.
        If endDate.CompareTo(startDate) < 0 Then Return 5
        ' Timed events may span at most 30 whole days, all-day events 29. All-day from 1 June to
        ' 30 June gives 29 and passes; to 1 July gives 30 and returns 7.
        If (endDate.Subtract(startDate).Days >= 31) Then Return 7
        If CB_AllDay.Checked Then
            If endDate.Subtract(startDate).Days >= 30 Then Return 7
        End If

        ' The reminder may not be negative, and its limit depends on the series: daily 1 day,
        ' weekly 7, monthly types 28. Yearly and non-recurring appointments allow 45. A weekly
        ' series with 8 days returns 6.
        If CB_Reminder.Checked Then
            reminderTime = Pronto.DateTime.TimeSpanFn.DHMstr2ts(TB_ReminderTime.Text)
            Dim reminderTimeMax As TimeSpan = New TimeSpan(45, 0, 0, 0)
            If (app.IsRecurring) Then
                Select Case app.RecurrencePattern.RecurrenceType
                    Case RecurrenceType.Daily
                        reminderTimeMax = New TimeSpan(1, 0, 0, 0)
                    Case RecurrenceType.Weekly
                        reminderTimeMax = New TimeSpan(7, 0, 0, 0)
                    Case RecurrenceType.Monthly
                        reminderTimeMax = New TimeSpan(28, 0, 0, 0)
                    Case RecurrenceType.MonthNth
                        reminderTimeMax = New TimeSpan(28, 0, 0, 0)
                End Select
            End If
            If reminderTime.CompareTo(New TimeSpan(0)) < 0 OrElse reminderTime.CompareTo(reminderTimeMax) > 0 Then Return 6
        Else
            'No further checks
        End If

        'Written to Outlook-Appointment:
        app.Subject = TB_Subject.Text
        app.Location = TB_Location.Text
        app.AllDayEvent = CB_AllDay.Checked()
        app.ReminderSet = CB_Reminder.Checked
        If app.ReminderSet Then
            ' When the reminder is off, the stored minutes are left unchanged, since reminderTime
            ' was not parsed.
            app.ReminderMinutesBeforeStart = reminderTime.TotalMinutes
        End If
        app.BusyStatus = ReadBusyStatus()
        ' The body is cut to 5000 characters. The textbox itself is shortened too, so the user
        ' sees what is saved.
        If TB_Body.Text.Length > 5000 Then TB_Body.Text = TB_Body.Text.Substring(0, 5000)
        app.BodyInk = Pronto.Applications.Outlook.GetBodyInk(TB_Body.Text)
        app.Categories = TB_Categories.Text
        If CB_Private.Checked = True Then
            app.Sensitivity = Sensitivity.Private
        Else
            app.Sensitivity = Sensitivity.Normal
        End If

        ' A series edited as a whole writes the start date, time and duration into its pattern. A
        ' plain appointment or an exception writes Start and End directly.
        If app.IsRecurring And Not (EditException) Then
            'Wiederkehrender Termin:
            app.RecurrencePattern.PatternStartDate = startDate.Date
            'No end-date has, with OL 2003, to be written here!

            If (app.AllDayEvent) Then
                ' All-day duration counts the end day fully. A start of 10 May and an end of 11
                ' May give (12 May − 10 May) = 2 days.
                Dim tmp_endDate As Date = endDate.AddDays(1)
                Dim endTimeSpan As TimeSpan = tmp_endDate.Subtract(startDate)
                app.Duration = endTimeSpan 'Dauer einer Instanz
                ' If Duration does not hold the assigned value after setting, End is set from
                ' Start plus that span minus one day instead.
                If app.Duration.CompareTo(endTimeSpan) <> 0 Then
                    app.End = app.Start.Add(endTimeSpan).AddDays(-1) 'Dauer des Termins insgesamt
                End If
            Else
                ' Timed series store the start time and the length of one instance. A 09:00–10:30
                ' entry gives a duration of 1.5 hours.
                app.RecurrencePattern.PatternStartTime = startDate 'Uhrzeit des Beginns einer Instanz 
                app.RecurrencePattern.Duration = endDate.Subtract(startDate) 'Dauer einer Instanz
            End If

        Else
            'Nicht wiederkehrender Termin:
            app.Start = startDate
            app.End = endDate
        End If

        ' All reminder notification kinds are switched off on every successful read, whatever they
        ' were before.
        app.ReminderLed = False
        app.ReminderRepeat = False
        app.ReminderSound = False
        app.ReminderVibrate = False
        app.ReminderDialog = False

        ' 0 means all fields passed and have been written.
        Return 0
    End Function

    ''' <summary>
    ''' Returns True when any recurrence field relevant to the pattern's type differs between app
    ''' and orig. Either one not being recurring gives False. The end date is compared only when the
    ''' series has one.
    ''' </summary>
    Private Function ChangedPattern(ByVal app As Appointment, ByVal orig As Appointment) As Boolean
        Dim pat_app As AppointmentRecurrence
        Dim pat_orig As AppointmentRecurrence

        If Not (app.IsRecurring) OrElse Not (orig.IsRecurring) Then Return False
        pat_app = app.RecurrencePattern
        pat_orig = orig.RecurrencePattern

        If app.AllDayEvent <> orig.AllDayEvent Then Return True

        If pat_app.RecurrenceType <> pat_orig.RecurrenceType Then Return True
        Select Case pat_app.RecurrenceType
            Case RecurrenceType.Daily
                If pat_app.Interval <> pat_orig.Interval Then Return True

            Case RecurrenceType.Weekly
                If pat_app.Interval <> pat_orig.Interval Then Return True
                If pat_app.DaysOfWeekMask <> pat_orig.DaysOfWeekMask Then Return True

            Case RecurrenceType.Monthly
                If pat_app.Interval <> pat_orig.Interval Then Return True
                If pat_app.DayOfMonth <> pat_orig.DayOfMonth Then Return True
            Case RecurrenceType.MonthNth
                If pat_app.Interval <> pat_orig.Interval Then Return True
                If pat_app.Instance <> pat_orig.Instance Then Return True
                If pat_app.DaysOfWeekMask <> pat_orig.DaysOfWeekMask Then Return True

            Case RecurrenceType.Yearly
                If pat_app.MonthOfYear <> pat_orig.MonthOfYear Then Return True
                If pat_app.DayOfMonth <> pat_orig.DayOfMonth Then Return True

            Case RecurrenceType.YearNth
                If pat_app.MonthOfYear <> pat_orig.MonthOfYear Then Return True
                If pat_app.Instance <> pat_orig.Instance Then Return True
                If pat_app.DaysOfWeekMask <> pat_orig.DaysOfWeekMask Then Return True
        End Select

        If pat_app.NoEndDate <> pat_orig.NoEndDate Then Return True

        If pat_app.PatternStartDate.Date <> pat_orig.PatternStartDate.Date Then Return True

        If pat_app.NoEndDate = False Then
            If pat_app.PatternEndDate.Date <> pat_orig.PatternEndDate.Date Then Return True
        End If

        ' All-day series compare the appointment duration; timed series compare the pattern's
        ' start time and duration, matching how read_lines stores them.
        If (app.AllDayEvent) Then
            If app.Duration <> orig.Duration Then Return True
        Else
            If pat_app.PatternStartTime.TimeOfDay <> pat_orig.PatternStartTime.TimeOfDay Then Return True
            If pat_app.Duration <> pat_orig.Duration Then Return True
        End If

        Return False
    End Function

    Private Sub show_rec(ByVal app As Appointment)
        ' The result arrives later in frmEditRec_done.
        frmEditRec.Show(app)
    End Sub

    Private Sub ShowMB(ByVal type As Integer)
        Dim txt As String = ""

        ' Stored because the message box is not modal here. MB_done runs later and uses the code
        ' to focus the faulty field.
        MB_type = type

        Select Case type
            Case 1
                txt = str.err_InvalidStartDate
            Case 2
                txt = str.err_InvalidStartTime
            Case 3
                txt = str.err_InvalidEndDate
            Case 4
                txt = str.err_InvalidEndTime
            Case 5
                txt = str.err_EndHasToBeLaterThanStart
            Case 6
                txt = str.err_InvalidReminderTimespan
            Case 7
                txt = str.err_InvalidDuration
        End Select

        ' A type not listed leaves txt empty; only codes 1–7 come from read_lines.
        Pronto.StandardDialogs.MsgBox.Show(txt, Pronto.StandardDialogs.MsgBox.enButtons.only_ok, Pronto.StandardDialogs.MsgBox.enDefaultBt.ok, AddressOf MB_done)
    End Sub

    Private Sub SaveAndExit()
        Dim retval As Integer

        ' Validation writes straight into app_edit. On an error, nothing has been written and the
        ' form stays open with the message.
        retval = read_lines(app_edit)

        Select Case retval
            Case 0
                'ok
                If app_edit.IsRecurring AndAlso Not EditException AndAlso app_edit.AllDayEvent Then
                    app_edit = MyAppointment.clone(app_edit, EditException)
                End If

                TB_Subject.Focus()
                If Mode_New Then
                    RaiseEvent Done(enCalEditResult.save_new, app_edit, OrigApp, EditException, False)
                Else
                    ' Only a changed pattern on an existing series with exceptions asks for
                    ' confirmation first. Confirming raises Done from MB2_done with ChangedPattern
                    ' True; otherwise Done is raised here with the computed flag.
                    If OrigApp.app.IsRecurring AndAlso Not EditException AndAlso OrigApp.app.RecurrencePattern.Exceptions.Count > 0 AndAlso ChangedPattern(app_edit, OrigApp.app) Then
                        Pronto.StandardDialogs.MsgBox.Show(str.MB_ExceptionsWillBeLost, Pronto.StandardDialogs.MsgBox.enButtons.ok_cancel, Pronto.StandardDialogs.MsgBox.enDefaultBt.ok, AddressOf MB2_done)
                    Else
                        RaiseEvent Done(enCalEditResult.changed_existing, app_edit, OrigApp, EditException, ChangedPattern(app_edit, OrigApp.app))
                    End If
                End If

            Case 1, 2, 3, 4, 5, 6, 7
                'nok
                ShowMB(retval)
        End Select

    End Sub


    Private Sub Cancel()
        ' Cancel reports no appointment, only the original reference and the mode.
        RaiseEvent Done(enCalEditResult.cancel, Nothing, OrigApp, EditException, False)
    End Sub

    Private Sub BT_EditRecurrence_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_SetRecurrence.Click, BT_ChangeRecurrence.Click
        Dim app As Appointment
        Dim retval As Integer
        Dim DefaultValueSet As Boolean = False

        ' Works on the appointment from MyAppointment.clone, so cancelling in the recurrence form
        ' leaves app_edit as it was. A non-recurring one is first converted so read_lines writes
        ' the dates into a pattern.
        app = MyAppointment.clone(app_edit, EditException)
        If app.IsRecurring = False Then
            MyAppointment.ConvertToRecurring(app)
            DefaultValueSet = True
        End If

        ' The current field values are validated and written into the copy before the recurrence
        ' form sees it. Invalid input shows the same messages as OK.
        retval = read_lines(app)
        Select Case retval
            Case 0
                'ok
                If DefaultValueSet Then
                    ' Defaults are applied after read_lines, so they use the pattern start date
                    ' just taken from the form.
                    MyAppointment.SetDefaultRecValues(app, app.RecurrencePattern.PatternStartDate, False)
                End If
                show_rec(app)
                Exit Select
            Case 1, 2, 3, 4, 5, 6, 7
                'nok
                ShowMB(retval)
        End Select
    End Sub

    Private Sub BT_SelectCategories_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_SelectCategories.Click
        ' The current categories are passed in; the result arrives in frmCategoryList_done.
        Calendar.frmCategoryList.Show(TB_Categories.Text, AddressOf frmCategoryList_done)
    End Sub

    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        ' May not close anything: on invalid input SaveAndExit shows a message instead of raising
        ' Done.
        SaveAndExit()
    End Sub

    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        Cancel()
    End Sub

    Private Sub CB_reminder_CheckStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CB_Reminder.CheckStateChanged
        ' The reminder time can only be edited while a reminder is set.
        TB_ReminderTime.Enabled = CB_Reminder.Checked
    End Sub

    Private Sub CB_AllDay_CheckStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CB_AllDay.CheckStateChanged
        ' All-day events have no times, so both time boxes are locked; read_lines also ignores
        ' them then.
        TB_StartTime.Enabled = Not (CB_AllDay.Checked)
        TB_EndTime.Enabled = Not (CB_AllDay.Checked)
    End Sub

    Private Sub TB_EndDate_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TB_EndDate.TextChanged
        ' A manual end edit stops the end from following the start; AdaptEndTime's own writes are
        ' skipped via the flag.
        If Flag_SuppressEvents Then Return
        ChangeEndTime = False
    End Sub

    Private Sub TB_EndTime_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TB_EndTime.TextChanged
        If Flag_SuppressEvents Then Return
        ChangeEndTime = False
    End Sub

    Private Sub TB_StartTime_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TB_StartTime.TextChanged
        AdaptEndTime()
    End Sub

    Private Sub TB_StartDate_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TB_StartDate.TextChanged
        AdaptEndTime()
    End Sub

    ''' <summary>
    ''' While ChangeEndTime is True, the end is set to start plus 30 minutes. A start of 23:45 gives
    ''' an end of 00:15 on the next day. Unparsable start text just leaves the end as it is.
    ''' </summary>
    Private Sub AdaptEndTime()
        If ChangeEndTime Then
            Dim success As Boolean = False

            Dim d As Date = Pronto.DateTime.Str2Date(TB_StartDate.Text, success)
            If Not success Then Return

            Dim t As Date = Pronto.DateTime.Str2Time(TB_StartTime.Text, success)
            If Not success Then Return
            Dim dt As Date = d.Date.Add(t.TimeOfDay)
            dt = dt.AddMinutes(30)
            ' Set around the two writes so the end TextChanged handlers keep ChangeEndTime True.
            Flag_SuppressEvents = True
            TB_EndDate.Text = Pronto.DateTime.Date2Str(dt)
            TB_EndTime.Text = Pronto.DateTime.Time2HMStr(dt)
            Flag_SuppressEvents = False
        End If
    End Sub


    Private Sub frmEditRec_done(ByVal result As System.Windows.Forms.DialogResult, ByVal a As Appointment) Handles frmEditRec.done
        ' OK adopts the returned appointment and refills the form from its pattern. Cancel keeps
        ' everything. None removes the recurrence from app_edit when it has one.
        Select Case result
            Case System.Windows.Forms.DialogResult.OK
                app_edit = a

                ' No recurrence text is passed, so fill_lines builds it from the new pattern.
                fill_lines(app_edit)
                TB_Recurring.Focus()

            Case System.Windows.Forms.DialogResult.Cancel

            Case System.Windows.Forms.DialogResult.None
                If app_edit.IsRecurring Then
                    MyAppointment.ConvertToNotRecurring(app_edit)
                    TB_Recurring.Text = ""
                    TB_Recurring.Enabled = False
                    BT_ChangeRecurrence.Enabled = False
                    BT_SetRecurrence.Enabled = True
                    BT_SetRecurrence.Focus()
                End If

        End Select
        Me.BringToFront()
    End Sub

    Private Sub frmCategoryList_done(ByVal result As DialogResult, ByVal Categories As String)
        Select Case result
            Case Windows.Forms.DialogResult.OK
                TB_Categories.Text = Categories
            Case Else
                ' Any result other than OK keeps the old categories and speaks the cancel text.
                Pronto.Audio.SpeakerSystem.speak(Calendar.strings.Canceled, Nothing, False)
        End Select
        TB_Categories.Focus()
    End Sub

    Private Sub MB_done(ByVal result As System.Windows.Forms.DialogResult)
        ' Codes 3, 5 and 7 are all about the end, so they focus the end date.
        Select Case MB_type
            Case 1
                TB_StartDate.Focus()
            Case 2
                TB_StartTime.Focus()
            Case 3, 5, 7
                TB_EndDate.Focus()
            Case 4
                TB_EndTime.Focus()
            Case 6
                TB_ReminderTime.Focus()
        End Select
        Me.BringToFront()
    End Sub

    Private Sub MB2_done(ByVal result As System.Windows.Forms.DialogResult)
        Select Case result
            ' Confirming the loss of exceptions saves with ChangedPattern True; any other answer
            ' returns to the form without saving.
            Case MsgBoxResult.Ok
                RaiseEvent Done(enCalEditResult.changed_existing, app_edit, OrigApp, EditException, True)
            Case Else
                Me.BringToFront()
        End Select
    End Sub

    ''' <summary>
    ''' Raised on save and on cancel. NewApp is Nothing on cancel, and ChangedPattern tells whether
    ''' the series pattern differs from OrigApp.app.
    ''' </summary>
    Public Event Done(ByVal result As enCalEditResult, ByVal NewApp As Appointment, ByVal OrigApp As mCalendar.MyApp, ByVal EditException As Boolean, ByVal ChangedPattern As Boolean)
End Class
