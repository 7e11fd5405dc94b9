Imports InTheHand.WindowsMobile.PocketOutlook
Imports Pronto.Applications

Module MyAppointment

    ''' <summary>Gets the first occurrence DateTime of the given Appointment.</summary>
    ''' <param name="app">The Appointment to test.</param>
    ''' <returns>The Datetime which represents the start date and time of the first occurence.</returns>
    Public Function GetFirstOccurrenceDateTime(ByVal app As InTheHand.WindowsMobile.PocketOutlook.Appointment) As Date
        If (app.IsRecurring) Then
            With app.RecurrencePattern
                Dim totalOccurrences As Integer
                Dim hasEndDateTime As Boolean = Not ( .NoEndDate )
                Dim end_date As Date
                If (hasEndDateTime) Then
                        end_date = .PatternEndDate
                        totalOccurrences = .Occurrences
                End If
                ' Setting Occurrences to 1 moves PatternEndDate to the date of the first
                ' occurrence, which is read on the next lines. The end date is saved beforehand
                ' because this assignment overwrites it.
                .Occurrences = 1
                Dim date_ As Date
                date_ = .PatternEndDate
                Dim hasTime As Boolean = Not app.AllDayEvent
                If (hasTime = False) Then
                    date_ = date_.Date
                Else
                    ' Only the date part comes from PatternEndDate. The time is taken from
                    ' PatternStartTime, so a pattern starting at 09:30 yields the first occurrence
                    ' date at 09:30.
                    date_ = date_.Date.Add(app.RecurrencePattern.PatternStartTime.TimeOfDay)
                End If
                'restore:
                If (hasEndDateTime) Then
                    .PatternEndDate = end_date
                Else
                    .NoEndDate = True
                End If
                Return date_
            End With
        Else
            Return nrStart(app)
        End If
    End Function

    ' Wenn ein All Day Event engelegt wird, wird nach dem Syncronisieren in
    ' Outlook die Reminder Option auf Dialog und die Zeit davor am richtigen Wert stehen,
    ' es wird aber kein Dialog erscheinen, da das Feld hier nicht richtig geschrieben wird.
    ' Alle anderen Reminder Optionen werden schlichtweg auf OFF stehen.
    ' Die Storage Felder werden allerdings auf 0 stehen.
    ' Wenn wir also ein All Day Event föffnen, wird es heissen, dass Reminders enabled sind.
    ' Einfachste Lösung: Always OFF!
    Public Sub check_ReminderOptions(ByVal app As InTheHand.WindowsMobile.PocketOutlook.Appointment)
        Dim changes As Boolean = False
        If app Is Nothing Then Exit Sub
        ' Every reminder flag is cleared if any one of them is set. ReminderSet and
        ' ReminderMinutesBeforeStart are left unchanged.
        If app.ReminderLed Or app.ReminderDialog Or app.ReminderRepeat _
        Or app.ReminderSound Or app.ReminderVibrate Then
            changes = True
            app.ReminderLed = False
            app.ReminderDialog = False
            app.ReminderRepeat = False
            app.ReminderSound = False
            app.ReminderVibrate = False
        End If

        ' All Day Events do NOT have Attendees
        If app.AllDayEvent AndAlso app.MeetingStatus <> 0 Then
            ' Always removing index 0 empties the collection regardless of its size. The loop ends
            ' once Count reaches 0.
            While app.Recipients.Count > 0
                changes = True
                app.Recipients.Remove(0)
            End While
        End If

        ' Update is only called when a flag or recipient was actually changed. A failing Update is
        ' ignored, so the edits may stay unsaved without any error reaching the caller.
        If changes Then
            Try
                app.Update()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''Uses the normal start and end date.
    Public Function test(ByVal app As InTheHand.WindowsMobile.PocketOutlook.Appointment) As Boolean
        'Exception für EndDateTime < StartDateTime
        If app Is Nothing Then Return False
        ' Recurring appointments always pass. Only non-recurring ones are checked for an end
        ' before their start.
        If app.IsRecurring Then
        Else
            'Prüfung des nr start u end time.
            If nrEnd(app).CompareTo(nrStart(app)) < 0 Then
                Return False
            End If
        End If
        Return True
    End Function
    'There are appointments with StartDate < EndDate but 
    'PatternStartDate > PatternEndDate
    ' This gives strange events and Outlook doesn't handle them (by error).
    'This function tests the dates of an appointment if IsRecurring = True
    ' If CorrectDate = True, we correct it 
    'Returns: True if StartDates are equal, False if StartDates are different - without correction.
    Public Function TestPatternStartDate(ByVal app As InTheHand.WindowsMobile.PocketOutlook.Appointment, ByVal CorrectDate As Boolean) As Boolean
        If app.IsRecurring = False Then Return True 'these dates don't have to be equal  
        With app.RecurrencePattern
            Dim totalOccurrences As Integer
            Dim hasEndDateTime As Boolean = Not (.NoEndDate)
            Dim end_date As Date
            If (hasEndDateTime) Then
                end_date = .PatternEndDate
                totalOccurrences = .Occurrences
            End If
            .Occurrences = 1
            Dim result As Boolean
            ' Occurrences was set to 1 just above, so PatternEndDate is the first occurrence date
            ' here. Only calendar dates are compared, not times.
            If .PatternEndDate.Date.CompareTo(.PatternStartDate.Date) = 0 Then
                result = True 'the dates are ok
            Else
                If CorrectDate Then 'setting PSD = PED always solves the problem
                    ' This assignment happens before the restore below, so the corrected start
                    ' date survives while the original end is put back.
                    .PatternStartDate = .PatternEndDate
                    result = True
                Else
                    result = False
                End If
            End If
            'Restore:
            If (hasEndDateTime) Then
                .PatternEndDate = end_date
            Else
                .NoEndDate = True
            End If
            Return result
        End With
    End Function

    ''Create a new Appointment object and clone.
    Public Function clone(ByVal app_orig As InTheHand.WindowsMobile.PocketOutlook.Appointment, _
                            ByVal IsException As Boolean) _
                      As InTheHand.WindowsMobile.PocketOutlook.Appointment
        ' The new appointment is filled by CopyData but not saved here. Saving is left to the
        ' caller.
        Dim app As InTheHand.WindowsMobile.PocketOutlook.Appointment = mCalendar.new_appointment()
        CopyData(app_orig, app, IsException)
        Return app
    End Function

    'Copy all data but not the recurrence pattern information.
    'The reminder information is copied but not the flags (as ReminderSound)
    '' IsException should be false if app_dest will not be an exception.
    ' CopyData takes care about the all day events
    ''There is a BUG in the object model of PIM: if BodyInk is longer than some number of chars
    '' the setter method fails. ==> This function uses a backup
    Public Sub CopyData(ByVal app_source As InTheHand.WindowsMobile.PocketOutlook.Appointment, _
                        ByRef app_dest As InTheHand.WindowsMobile.PocketOutlook.Appointment, _
                        ByVal IsException As Boolean)
        With app_source
            app_dest.Subject = .Subject
            app_dest.Location = .Location
            app_dest.Body = .Body
            app_dest.BusyStatus = .BusyStatus
            app_dest.Categories = .Categories
            app_dest.Sensitivity = .Sensitivity
            Try
                Dim BodyInk() As Byte = .BodyInk.Clone
                ' An empty ink array is not written, so the destination keeps whatever ink it
                ' already had.
                If BodyInk.Length > 0 Then
                    app_dest.BodyInk = BodyInk
                End If
            Catch BodyInkErr As Exception
                'Backup:
                Try
                    Dim ink_str As String = Outlook.GetBodyInkString(app_source)
                    ' The fallback keeps at most 5000 characters of the ink string. Longer ink is
                    ' cut off. If the fallback also fails, the destination gets no ink.
                    If ink_str.Length > 5000 Then ink_str = ink_str.Substring(0, 5000)
                    app_dest.BodyInk = Outlook.GetBodyInk(ink_str)
                Catch ex As Exception
                End Try
            End Try
            app_dest.ReminderSet = .ReminderSet
            app_dest.ReminderMinutesBeforeStart = .ReminderMinutesBeforeStart
            ' The reminder flags are always cleared on the copy, matching check_ReminderOptions.
            ' Only ReminderSet and the lead time are carried over.
            app_dest.ReminderDialog = False
            app_dest.ReminderLed = False
            app_dest.ReminderVibrate = False
            app_dest.ReminderRepeat = False
            app_dest.ReminderSound = False
            ' AllDayEvent is assigned before Start and End, so those are set on an appointment
            ' that already has its final all-day state.
            app_dest.AllDayEvent = .AllDayEvent
            If Not IsException AndAlso .IsRecurring Then
                ' The recurrence is copied before Start and End are set, and Start is taken from
                ' the pattern start date. For example, a pattern starting 5 March at 09:30 gives
                ' Start = 5 March 09:30.
                CopyRecData(app_source, app_dest)
                app_dest.Start = rStart(app_source, app_source.RecurrencePattern.PatternStartDate.Date)
                If Not .AllDayEvent Then
                    app_dest.End = rEnd(app_source, app_source.RecurrencePattern.PatternStartDate.Date)
                Else
                    app_dest.Duration = app_source.Duration
                End If
            Else
                app_dest.Start = .Start  'To have the plausibility check
                app_dest.End = .End
            End If

        End With
    End Sub
    'Data about the recurrence is copied from app_source to app_dest
    Public Sub CopyRecData(ByRef app_source As InTheHand.WindowsMobile.PocketOutlook.Appointment, _
                        ByRef app_dest As InTheHand.WindowsMobile.PocketOutlook.Appointment)
        ' RecurrenceType is written first because the helper below decides which type-dependent
        ' fields may be set based on the source type.
        app_dest.RecurrencePattern.RecurrenceType = app_source.RecurrencePattern.RecurrenceType

        clone_TypeDependentInfos(app_source, app_dest)

        ' Start and Time Props are not type dependent
        If app_source.AllDayEvent Then
            app_dest.RecurrencePattern.PatternStartDate = app_source.RecurrencePattern.PatternStartDate.Date
            ' For all-day events only the date part of PatternStartTime is kept, giving midnight.
            app_dest.RecurrencePattern.PatternStartTime = app_source.RecurrencePattern.PatternStartTime.Date
            If app_source.RecurrencePattern.NoEndDate Then
                app_dest.RecurrencePattern.NoEndDate = True
            Else
                app_dest.RecurrencePattern.PatternEndDate = app_source.RecurrencePattern.PatternEndDate.Date
            End If
            ' All-day events take their duration from the appointment, while timed events take it
            ' from the pattern.
            app_dest.RecurrencePattern.Duration = app_source.Duration
        Else
            app_dest.RecurrencePattern.PatternStartDate = app_source.RecurrencePattern.PatternStartDate.Date
            app_dest.RecurrencePattern.PatternStartTime = app_source.RecurrencePattern.PatternStartTime
            If app_source.RecurrencePattern.NoEndDate Then
                app_dest.RecurrencePattern.NoEndDate = True
            Else
                app_dest.RecurrencePattern.PatternEndDate = app_source.RecurrencePattern.PatternEndDate.Date
            End If
            app_dest.RecurrencePattern.Duration = app_source.RecurrencePattern.Duration
        End If

    End Sub

    'This copies only the text information about the appointment
    Public Sub CopyTextData(ByVal app_source As InTheHand.WindowsMobile.PocketOutlook.Appointment, _
                        ByRef app_dest As InTheHand.WindowsMobile.PocketOutlook.Appointment)
        With app_source
            app_dest.Subject = .Subject
            app_dest.Location = .Location
            app_dest.Body = .Body
            app_dest.BusyStatus = .BusyStatus
            app_dest.Categories = .Categories
            app_dest.Sensitivity = .Sensitivity

            Try
                Dim BodyInk() As Byte = .BodyInk.Clone
                If BodyInk.Length > 0 Then
                    app_dest.BodyInk = BodyInk
                End If
            Catch BodyInkErr As Exception
                'Backup:
                Try
                    Dim ink_str As String = Outlook.GetBodyInkString(app_source)
                    If ink_str.Length > 5000 Then ink_str = ink_str.Substring(0, 5000)
                    app_dest.BodyInk = Outlook.GetBodyInk(ink_str)
                Catch ex As Exception
                End Try
            End Try
            app_dest.ReminderSet = .ReminderSet
            app_dest.ReminderMinutesBeforeStart = .ReminderMinutesBeforeStart

        End With
    End Sub

    Public Sub ConvertToRecurring(ByVal a As Appointment)
        With a.RecurrencePattern
            ' New recurrences are always weekly, starting on the appointment's date and time.
            ' SetDefaultRecValues then sets the weekday mask and Occurrences = 10.
            .RecurrenceType = RecurrenceType.Weekly
            .PatternStartDate = a.Start.Date
            .PatternStartTime = a.Start
            'End:
            SetDefaultRecValues(a, a.Start, False)
        End With
    End Sub

    Public Sub ConvertToNotRecurring(ByVal a As Appointment)
        a.RecurrencePattern.Clear()
    End Sub

    ' Using d set the values for Interval, DayOfWeekMask, DayOfMonth, MonthOfYear, Instance
    ' But do not change this for RecurrenceEnd if DontChangeRecurrenceEnd = True.
    ' We set it for RecurrenceType.Daily (N/A), Weekly (N/A), Monthly, Monthly Th, Yearly, Yearly Th
    '
    ' For all types: RecurrenceEnd -> Set Occurrences = 10
    Public Sub SetDefaultRecValues(ByVal a As Appointment, ByVal d As Date, _
                                    ByVal DontChangeRecurrenceEnd As Boolean)
        ' Non-recurring appointments are left untouched, including their end settings.
        If a.IsRecurring = False Then Exit Sub
        With a.RecurrencePattern
            Select Case .RecurrenceType
                Case RecurrenceType.Daily
                    .Interval = 1
                    ' A "Daily" with .NoEndDate, .MonthOfYear, .DayOfMonth and .DayOfWeekMask is not valid for Desktop Outlook.

                Case RecurrenceType.Weekly
                    'Every WeekDay or 1 Week
                    .Interval = 1
                    .DaysOfWeekMask = GetDayOfWeekMask(d)
                    ' A "Weekly" has always .NoEndDate, Valid = .PatternStartDate, .MonthOfYear, .DayOfMonth and .Instance

                Case RecurrenceType.Monthly
                    .Interval = 1
                    .DayOfMonth = d.Day
                    'Exceptions: .NoEndDate = True (only EndType=Occurrence is allowed, 
                    ' not EndType = Date), .DayOfWeekMask = DaysOfWeek
                Case RecurrenceType.MonthlyNth
                    .Interval = 1
                    .Instance = GetInstanceValue(d)
                    .DaysOfWeekMask = GetDayOfWeekMask(d)
                    'Exceptions:
                    ' .NoEndDate = True (only EndType=Occurrence is allowed, not EndType = Date), .DayOfMonth
                Case RecurrenceType.Yearly
                    ' Yearly and YearlyNth do not get an Interval, matching
                    ' clone_TypeDependentInfos, which never copies Interval for yearly types.
                    .MonthOfYear = GetMonth(d.Month)
                    .DayOfMonth = d.Day
                    ' A Yearly with .Interval and .NoEndDate = True is not valid for Desktop Outlook.
                    ' Exceptions: .DayOfWeekMask, .Instance
                Case RecurrenceType.YearlyNth
                    .MonthOfYear = GetMonth(d.Month)
                    .Instance = GetInstanceValue(d)
                    .DaysOfWeekMask = GetDayOfWeekMask(d)
                    ' A YearlyNth has Always DayOfWeekMask, Instance
                    ' A YearlyNth with .Interval, .NoEndDate = True is not valid for Desktop Outlook.
            End Select
            ' When the caller keeps the end, the existing end date or occurrence count remains as
            ' it was.
            If DontChangeRecurrenceEnd Then Exit Sub
            .Occurrences = 10
        End With
    End Sub
    ' Copy type dependent infos from app_orig to app_new
    ' Rule: copy only if the value is valid, i.e. not a type-dependent info is not changed (permitted).
    ' Pocket Outlook gives error in the other case
    Private Sub clone_TypeDependentInfos(ByRef app_orig As InTheHand.WindowsMobile.PocketOutlook.Appointment, _
                                         ByRef app_new As InTheHand.WindowsMobile.PocketOutlook.Appointment)
        With app_orig.RecurrencePattern
            Dim rec_new As AppointmentRecurrence = app_new.RecurrencePattern
            Dim recType As RecurrenceType = .RecurrenceType
            ' Each field is copied only for the types that use it. Interval goes to every type
            ' except the yearly ones, MonthOfYear only to the yearly types, DayOfMonth to Monthly
            ' and Yearly, Instance to the Nth types, and the weekday mask to Weekly and the Nth
            ' types.
            If Not (recType = RecurrenceType.Yearly) And Not (recType = RecurrenceType.YearlyNth) Then
                rec_new.Interval = .Interval
            End If
            If recType = RecurrenceType.Yearly Or recType = RecurrenceType.YearlyNth Then
                rec_new.MonthOfYear = .MonthOfYear
            End If
            If recType = RecurrenceType.Monthly Or recType = RecurrenceType.Yearly Then
                rec_new.DayOfMonth = .DayOfMonth
            End If
            If recType = RecurrenceType.MonthlyNth Or recType = RecurrenceType.YearlyNth Then
                rec_new.Instance = .Instance
            End If
            If recType = RecurrenceType.Weekly Or recType = RecurrenceType.MonthlyNth Or recType = RecurrenceType.YearlyNth Then
                rec_new.DaysOfWeekMask = .DaysOfWeekMask
            End If
        End With
    End Sub

    Friend Function nrStart(ByVal app As InTheHand.WindowsMobile.PocketOutlook.Appointment) As Date
        If app.AllDayEvent Then
            Return app.Start.Date
        Else
            Return app.Start
        End If
    End Function
    Friend Function nrEnd(ByVal app As InTheHand.WindowsMobile.PocketOutlook.Appointment) As Date
        If app.AllDayEvent Then
            ' An all-day event ends at the midnight after its last day. For example, an all-day
            ' event on 5 March ends at 6 March 00:00.
            Return app.End.Date.AddDays(1)
        Else
            Return app.End
        End If
    End Function
    'For OccDate of a Recurring Events
    Friend Function rStart(ByVal app As InTheHand.WindowsMobile.PocketOutlook.Appointment, ByVal OccDate As Date) As Date
        If app.AllDayEvent Then
            ' All-day occurrences always start at midnight of OccDate.
            Return OccDate.Date.AddMinutes(0)
        Else
            Return OccDate.Date.Add(app.RecurrencePattern.PatternStartTime.TimeOfDay)
        End If
    End Function
    Friend Function rEnd(ByVal app As InTheHand.WindowsMobile.PocketOutlook.Appointment, ByVal OccDate As Date) As Date
        If app.AllDayEvent Then
            Return OccDate.Date.Add(app.Duration)
        Else
            ' For example, OccDate 5 March, PatternStartTime 09:30 and Duration 1 h give 5 March
            ' 10:30.
            Return OccDate.Date.Add(app.RecurrencePattern.PatternStartTime.TimeOfDay).Add(app.RecurrencePattern.Duration)
        End If
    End Function


    ''' <summary>
    ''' The result holds a single day flag. For any other value the function returns the default of
    ''' DaysOfWeek.
    ''' </summary>
    Private Function GetDayOfWeekMask(ByVal d As Date) As DaysOfWeek
        Select Case d.DayOfWeek
            Case DayOfWeek.Sunday
                Return DaysOfWeek.Sunday
            Case DayOfWeek.Monday
                Return DaysOfWeek.Monday
            Case DayOfWeek.Tuesday
                Return DaysOfWeek.Tuesday
            Case DayOfWeek.Wednesday
                Return DaysOfWeek.Wednesday
            Case DayOfWeek.Thursday
                Return DaysOfWeek.Thursday
            Case DayOfWeek.Friday
                Return DaysOfWeek.Friday
            Case DayOfWeek.Saturday
                Return DaysOfWeek.Saturday
        End Select
    End Function
    Private Function GetInstanceValue(ByVal d As Date) As WeekOfMonth
        ' Each block of seven days is one instance. Days 1–7 give 1, day 8 gives 2, and days 29–31
        ' give 5.
        Select Case (d.Day - 1) \ 7 + 1
            Case 1
                Return WeekOfMonth.First
            Case 2
                Return WeekOfMonth.Second
            Case 3
                Return WeekOfMonth.Third
            Case 4
                Return WeekOfMonth.Fourth
            Case 5
                Return WeekOfMonth.Fifth
            Case Else
                Return -1
        End Select
    End Function
    ''' <summary>
    ''' The overloads differ only by parameter type (Date, Integer, WeekOfMonth), so the argument
    ''' type decides which conversion runs. Values outside 1–5 become -1.
    ''' </summary>
    Public Function GetInstanceValue(ByVal instance As Integer) As WeekOfMonth
        Select Case instance
            Case 1
                Return WeekOfMonth.First
            Case 2
                Return WeekOfMonth.Second
            Case 3
                Return WeekOfMonth.Third
            Case 4
                Return WeekOfMonth.Fourth
            Case 5
                Return WeekOfMonth.Fifth
            Case Else
                Return -1
        End Select
    End Function
    Friend Function GetInstanceValue(ByVal instance As WeekOfMonth) As Integer
        Dim i As Integer = 0
        Select Case instance
            Case WeekOfMonth.First
                i = 1
            Case WeekOfMonth.Second
                i = 2
            Case WeekOfMonth.Third
                i = 3
            Case WeekOfMonth.Fourth
                i = 4
            Case WeekOfMonth.Fifth
                i = 5
            Case Else
                ' Unknown instances map to 0, not -1.
                i = 0
        End Select
        Return i
    End Function

    Public Function GetMonth(ByVal MonthNum As Integer) As Month
        Dim _Month As Month
        ' A number outside 1–12 leaves _Month at the default value of Month.
        Select Case MonthNum
            Case 1
                _Month = Month.January
            Case 2
                _Month = Month.February
            Case 3
                _Month = Month.March
            Case 4
                _Month = Month.April
            Case 5
                _Month = Month.May
            Case 6
                _Month = Month.June
            Case 7
                _Month = Month.July
            Case 8
                _Month = Month.August
            Case 9
                _Month = Month.September
            Case 10
                _Month = Month.October
            Case 11
                _Month = Month.November
            Case 12
                _Month = Month.December
        End Select
        Return _Month
    End Function

    Public Function GetMonthNum(ByVal month As Month) As Integer
        Select Case month
            Case month.January
                Return 1
            Case month.February
                Return 2
            Case month.March
                Return 3
            Case month.April
                Return 4
            Case month.May
                Return 5
            Case month.June
                Return 6
            Case month.July
                Return 7
            Case month.August
                Return 8
            Case month.September
                Return 9
            Case month.October
                Return 10
            Case month.November
                Return 11
            Case month.December
                Return 12
            Case Else
                ' Unknown values map to January (1).
                Return 1
        End Select
    End Function

End Module
