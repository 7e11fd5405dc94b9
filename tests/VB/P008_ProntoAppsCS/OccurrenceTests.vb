' Builds calendar appointments through the Cal helpers on the interface thread and compares what
' Cal.Steps walks through with expected lists. Cal.Steps gives "yyyy-MM-dd HH:mm" items joined by
' spaces. Every test calls Cal.Reset first, so appointments from an earlier test do not show up.
' Each change to an appointment or its pattern is followed by Update before the calendar is read.
' The last test reads the alarm list of mCalendar.SortedApps instead of the steps.
Imports InTheHand.WindowsMobile.PocketOutlook
Imports ProntoAppsCS

''' <summary>The calendar's occurrence rules: the entries it steps through and the alarms it arms.</summary>
Public Class OccurrenceTests

    ''' <summary>
    ''' Lets theory data list bare dates by adding " 10:00" to each space-separated item, so
    ''' "2027-03-19 2027-03-29" becomes "2027-03-19 10:00 2027-03-29 10:00", matching appointments
    ''' that start at 10:00.
    ''' </summary>
    Private Shared Function Dates(ByVal list As String) As String
        Return String.Join(" ", Array.ConvertAll(list.Split(" "c), Function(x) x & " 10:00"))
    End Function

    ''' <summary>dayOrInstance is the day of month, or the Nth weekday for the Nth types (5 = last).</summary>
    <Theory>
    <InlineData(RecurrenceType.Weekly, 2, DaysOfWeek.Monday Or DaysOfWeek.Friday, 0, 0, "2027-03-19", "2027-03-19 2027-03-29 2027-04-02")>
    Public Sub StepsThroughEachRecurrenceType(ByVal type As RecurrenceType, ByVal interval As Integer, ByVal days As DaysOfWeek, _
                                              ByVal dayOrInstance As Integer, ByVal month As Integer, ByVal start As String, ByVal expected As String)
        ' Parsed as midnight, so the appointment starts at 10:00 that day and stepping from first
        ' includes it.
        Dim first As Date = Date.Parse(start)
        Ui.Run(Sub()
                   Cal.Reset()
                   Dim a As Appointment = Cal.Add("Course", first.AddHours(10), 60)
                   With a.RecurrencePattern
                       .RecurrenceType = type
                       .Interval = interval
                       .DaysOfWeekMask = days
                       ' Both fields get the same number; which one counts depends on the
                       ' recurrence type.
                       .DayOfMonth = dayOrInstance
                       .Instance = CType(dayOrInstance, WeekOfMonth)
                       ' A month of 0 leaves MonthOfYear untouched, for types without a month.
                       If month > 0 Then .MonthOfYear = CType(month, Month)
                       .NoEndDate = True
                   End With
                   a.Update()
                   ' For the one data row (weekly, every second week, Monday or Friday, from
                   ' Friday 19 March), the week of 22 March is skipped, which gives Monday 29
                   ' March and Friday 2 April.
                   Assert.Equal(Dates(expected), Cal.Steps(first, 3))
               End Sub)
    End Sub

    <Fact>
    Public Sub StepsOverAMovedAndADeletedOccurrence()
        Ui.Run(Sub()
                   Cal.Reset()
                   Dim a As Appointment = Cal.Add("Choir", New Date(2027, 3, 2, 10, 0, 0), 60)
                   a.RecurrencePattern.RecurrenceType = RecurrenceType.Weekly
                   a.RecurrencePattern.DaysOfWeekMask = DaysOfWeek.Tuesday
                   a.RecurrencePattern.Occurrences = 4
                   a.Update()
                   Dim moved As Appointment = a.RecurrencePattern.GetOccurrence(New Date(2027, 3, 9, 10, 0, 0))
                   moved.Start = New Date(2027, 3, 10, 15, 0, 0)
                   moved.End = moved.Start.AddHours(1)
                   moved.Update()
                   a.RecurrencePattern.GetOccurrence(New Date(2027, 3, 16, 10, 0, 0)).Delete()
                   ' The series covers four Tuesdays (2, 9, 16 and 23 March). The 16th is deleted
                   ' and the 9th shows at its moved time on the 10th. Asking for 10 steps yields
                   ' only three, because the series ends after four occurrences.
                   Assert.Equal("2027-03-02 10:00 2027-03-10 15:00 2027-03-23 10:00", Cal.Steps(New Date(2027, 3, 1), 10))
               End Sub)
    End Sub

    <Fact>
    Public Sub ShowsAnAppointmentOnEachDayItSpans()
        Ui.Run(Sub()
                   Cal.Reset()
                   ' 28 hours from 22:00 on 1 March run until 02:00 on 3 March, so the appointment
                   ' appears at its start and again at midnight on each of the next two days.
                   Cal.Add("Trip", New Date(2027, 3, 1, 22, 0, 0), 28 * 60)
                   Assert.Equal("2027-03-01 22:00 2027-03-02 00:00 2027-03-03 00:00", Cal.Steps(New Date(2027, 3, 1), 10))
                   Assert.True(mCalendar.ShownMyApp.IsContinuation())
               End Sub)
    End Sub

    ''' <summary>
    ''' From 1.3.2027: a single appointment's reminder, a series whose first occurrence is an exception with
    ''' its own reminder, and an appointment over midnight whose continuation never alarms.
    ''' </summary>
    <Fact>
    Public Sub ArmsTheNextAlarmsWithinTheHour()
        Dim t As New Date(2027, 3, 1)
        Ui.Run(Sub()
                   Cal.Reset()
                   Dim dentist As Appointment = Cal.Add("Dentist", t.AddHours(9), 30)
                   dentist.ReminderSet = True
                   dentist.ReminderMinutesBeforeStart = 15
                   dentist.Update()
                   ' Runs from 23:00 the day before until 01:00 on 1 March, so its own alarm lies
                   ' before t. Its piece on 1 March is not expected to alarm, and it is absent
                   ' from the result.
                   Dim night As Appointment = Cal.Add("Night", t.AddHours(-1), 120)
                   night.ReminderSet = True
                   night.Update()
                   Dim series As Appointment = Cal.Add("Walk", t.AddHours(8.5), 30)
                   series.ReminderSet = True
                   series.ReminderMinutesBeforeStart = 5
                   series.RecurrencePattern.RecurrenceType = RecurrenceType.Daily
                   series.RecurrencePattern.NoEndDate = True
                   series.Update()
                   ' The series alone would alarm at 08:25. The expected 08:00 shows that the
                   ' first occurrence's own 30-minute reminder is used.
                   Dim first As Appointment = series.RecurrencePattern.GetOccurrence(t.AddHours(8.5))
                   first.ReminderMinutesBeforeStart = 30
                   first.Update()
                   Dim alarms As New List(Of String)
                   For Each alarm As mCalendar.clsAlarmListItem In mCalendar.SortedApps.GetNextAlarmAppointments(t, New TimeSpan(1, 0, 0))
                       alarms.Add(alarm.AlarmDateTime.ToString("HH:mm ") & alarm.GetSubject())
                   Next
                   ' The list is ordered by alarm time, not by order of adding. 08:00 and 08:45
                   ' lie within one hour of each other, while the next day's Walk alarm at 08:25
                   ' is not listed.
                   Assert.Equal("08:00 Walk, 08:45 Dentist", String.Join(", ", alarms.ToArray()))
               End Sub)
    End Sub

End Class
