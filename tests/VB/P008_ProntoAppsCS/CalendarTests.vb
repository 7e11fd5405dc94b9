' Exercises the calendar app through its real form. Each test seeds the appointment store with
' Cal.Reset, Cal.Add and Weekly inside Ui.Run, opens the app from the shell menu, and then drives
' menu items, dialog fields and buttons through Cal by their names in the code. Results are read
' from the braille text (Cal.Shown), the collected output, the user data files, the store itself,
' and Cal.Steps, which lists the entries the calendar steps through from a given time on. Clicks
' that raise a modal question go through Ui.Post, and the question is answered with Ui.Answer.
Imports InTheHand.WindowsMobile.PocketOutlook
Imports ProntoAppsCS

''' <summary>The calendar's jobs, through the shell's menu item "Calendar" and the form the Loader built.</summary>
Public Class CalendarTests

    ''' <summary>
    ''' Day1 is a Tuesday, two weeks before the start date the recurrence theory uses, so weekly
    ''' series seeded from it repeat on Tuesdays.
    ''' </summary>
    Private Shared ReadOnly Day1 As New Date(2027, 3, 2)

    Private Shared Function Weekly(ByVal subject As String, ByVal start As Date, ByVal count As Integer) As Appointment
        Dim a As Appointment = Cal.Add(subject, start, 60)
        a.RecurrencePattern.RecurrenceType = RecurrenceType.Weekly
        ' The mask has one bit per weekday, numbered by DayOfWeek from Sunday as 0. A Tuesday
        ' start gives 1 << 2 = 4, so the series repeats only on the start's weekday.
        a.RecurrencePattern.DaysOfWeekMask = CType(1 << start.DayOfWeek, DaysOfWeek)
        ' Occurrences ends the series after count weeks; the second Update stores the pattern on
        ' the item that Cal.Add already saved.
        a.RecurrencePattern.Occurrences = count
        a.Update()
        Return a
    End Function

    <Fact>
    Public Sub ShowsTheAppointmentAndMovesByAppointmentDayWeekMonthAndYear()
        Dim d As Date = Date.Today
        ' The entries are spaced so each navigation step lands on a different subject: the meeting
        ' is 8 days on, and the concert is one month after the meeting's day.
        Dim concert As Date = d.AddDays(8).AddMonths(1)
        Ui.Run(Sub()
                   Cal.Reset()
                   Cal.Add("Dentist", d.AddHours(9), 30)
                   Cal.Add("Lunch", d.AddHours(14), 60)
                   Cal.Add("Haircut", d.AddDays(1).AddHours(10), 30)
                   Cal.Add("Meeting", d.AddDays(8).AddHours(10), 30)
                   Cal.Add("Concert", concert.AddHours(20), 120)
                   Cal.Add("Birthday", concert.AddMonths(12).AddHours(12), 60)
               End Sub)
        Ui.TakeOutput()
        Ui.Open("Calendar")
        Ui.Run(Sub() Assert.Contains("Dentist", Cal.Shown()))
        Assert.Contains("Dentist", Ui.TakeOutput())
        ' Each pair is a menu item and the subject it must reach. From Dentist, next appointment
        ' gives Lunch, a day on gives Haircut (d+1), a week on gives Meeting (d+8), a month on
        ' gives Concert, a year on gives Birthday, and one appointment back returns to Concert.
        For Each s As String In {"MI_NavAppFw Lunch", "MI_NavDayFw Haircut", "MI_NavWeekFw Meeting", "MI_NavMonthFw Concert", "MI_NavYearFw Birthday", "MI_NavAppBk Concert"}
            Dim item() As String = s.Split(" "c)
            Ui.Run(Sub() Cal.Click(Cal.Form(), item(0)))
            ' After every step, both the braille text and the output must name the subject.
            Ui.Run(Sub() Assert.Contains(item(1), Cal.Shown()))
            Assert.Contains(item(1), Ui.TakeOutput())
        Next
    End Sub

    <Fact>
    Public Sub JumpsToADateAndRefusesAYearPast2200()
        Ui.Run(Sub()
                   Cal.Reset()
                   Cal.Add("Dentist", Day1.AddHours(9), 30)
               End Sub)
        Ui.Open("Calendar")
        Ui.Run(Sub()
                   Cal.Click(Cal.Form(), "MI_JumpTo")
                   Cal.SetText(Cal.Member(Cal.Form(), "frmInputDate"), "TB_Date", Pronto.DateTime.Date2Str(Day1))
                   Cal.Click(Cal.Member(Cal.Form(), "frmInputDate"), "BT_OK")
                   Assert.Contains("Dentist", Cal.Shown())
                   ' The same date dialog, still held by the form, gets a year past 2200 for the
                   ' second OK.
                   Cal.SetText(Cal.Member(Cal.Form(), "frmInputDate"), "TB_Date", Pronto.DateTime.Date2Str(New Date(2201, 1, 1)))
               End Sub)
        Ui.TakeOutput()
        ' This OK raises an "Invalid date" message, which is answered with OK; the shown entry
        ' must stay Dentist.
        Ui.Post(Sub() Cal.Click(Cal.Member(Cal.Form(), "frmInputDate"), "BT_OK"))
        Ui.Answer("OK")
        Assert.Contains("Invalid date", Ui.TakeOutput())
        Ui.Run(Sub() Assert.Contains("Dentist", Cal.Shown()))
    End Sub

    <Fact>
    Public Sub SavesANewAppointment()
        Ui.Run(Sub() Cal.Reset())
        Ui.Open("Calendar")
        Ui.Run(Sub()
                   Cal.JumpTo(Day1)
                   Cal.Click(Cal.Form(), "MI_NewAppointment")
                   Dim edit As Object = Cal.Member(Cal.Form(), "frmEdit")
                   Cal.SetText(edit, "TB_Subject", "Dentist")
                   ' No end time is entered; the assertions below expect the editor to set it 30
                   ' minutes after the start.
                   Cal.SetText(edit, "TB_StartTime", "9:00")
                   Cal.Check(edit, "CB_Reminder", True)
                   ' The reminder time is hh:mm, so 00:15 means 15 minutes before the start.
                   Cal.SetText(edit, "TB_ReminderTime", "00:15")
                   Cal.Click(edit, "BT_OK")
                   Assert.Contains("Dentist", Cal.Shown())
                   For Each a As Appointment In Cal.Items()
                       Assert.Equal(Day1.AddHours(9), a.Start)
                       Assert.Equal(Day1.AddHours(9.5), a.End)
                       Assert.Equal(15, a.ReminderMinutesBeforeStart)
                   Next
                   ' The count proves the loop above checked exactly one stored item.
                   Assert.Equal(1, Cal.Items().Count)
               End Sub)
    End Sub

    <Fact>
    Public Sub EditsOneOccurrenceOrTheWholeSeries()
        Dim series As Appointment = Nothing
        Ui.Run(Sub()
                   Cal.Reset()
                   ' Five weekly Choir occurrences at 19:00, from Day1 on.
                   series = Weekly("Choir", Day1.AddHours(19), 5)
               End Sub)
        Ui.Open("Calendar")
        Ui.Run(Sub()
                   Dim edit As Object
                   Cal.JumpTo(Day1.AddDays(7))
                   Cal.Click(Cal.Form(), "MI_OpenAppointment")
                   ' BT_ThisElement changes only the Day1+7 occurrence, so the series itself keeps
                   ' the subject Choir.
                   Cal.Click(Cal.Member(Cal.Form(), "frmEditElOrSer"), "BT_ThisElement")
                   edit = Cal.Member(Cal.Form(), "frmEdit")
                   Cal.SetText(edit, "TB_Subject", "Choir concert")
                   Cal.Click(edit, "BT_OK")
                   Assert.Contains("Choir concert", Cal.Shown())
                   Assert.Equal("Choir", series.Subject)

                   Cal.JumpTo(Day1.AddDays(14))
                   Cal.Click(Cal.Form(), "MI_OpenAppointment")
                   Cal.Click(Cal.Member(Cal.Form(), "frmEditElOrSer"), "BT_WholeSeries")
                   ' edit is still the editor fetched for the first change, so this step relies on
                   ' the form keeping a single frmEdit object.
                   Cal.SetText(edit, "TB_Subject", "Singing")
                   Cal.Click(edit, "BT_OK")
                   Assert.Contains("Singing", Cal.Shown())
                   Assert.Equal("Singing", series.Subject)
                   ' The single-occurrence change survives the series rename as the pattern's
                   ' first exception.
                   Assert.Equal("Choir concert", series.RecurrencePattern.Exceptions(0).AppointmentItem.Subject)
               End Sub)
    End Sub

    ''' <summary>The recurrence editor makes each type from the start date 16.3.2027, a Tuesday.</summary>
    <Theory>
    <InlineData(0, "", "every 1. day", "2027-03-16 2027-03-17 2027-03-18")>
    <InlineData(1, "CB_Th", "every 1. week on", "2027-03-16 2027-03-18 2027-03-23")>
    <InlineData(2, "", "every 1. month on the 16", "2027-03-16 2027-04-16 2027-05-16")>
    <InlineData(3, "last", "every 1. month on the last.", "2027-03-30 2027-04-27 2027-05-25")>
    <InlineData(4, "", "every year on the", "2027-03-16 2028-03-16 2029-03-16")>
    <InlineData(5, "", "every year in", "2027-03-16 2028-03-21 2029-03-20")>
    Public Sub SetsARecurrenceInTheEditor(ByVal type As Integer, ByVal extra As String, ByVal text As String, ByVal dates As String)
        ' This is the start date for every row, and all rows expect entries at 10:00. The "last"
        ' row picks the fifth LB_Instances entry, and type 1 adds Thursday to the start's Tuesday,
        ' giving the 16th, 18th and 23rd.
        Dim d As New Date(2027, 3, 16)
        Dim edit As Object = Nothing, rec As Object = Nothing
        Ui.Run(Sub() Cal.Reset())
        Ui.Open("Calendar")
        Ui.Run(Sub()
                   Cal.JumpTo(d)
                   Cal.Click(Cal.Form(), "MI_NewAppointment")
                   edit = Cal.Member(Cal.Form(), "frmEdit")
                   rec = Cal.Member(edit, "frmEditRec")
                   Cal.SetText(edit, "TB_Subject", "Course")
                   Cal.SetText(edit, "TB_StartTime", "10:00")
                   Cal.Click(edit, "BT_SetRecurrence")
                   ' LB_Type's index is the row's recurrence type, 0 to 5 in the order of the
                   ' rows.
                   DirectCast(Cal.Member(rec, "LB_Type"), ListBox).SelectedIndex = type
                   If extra = "CB_Th" Then Cal.Check(rec, "CB_Th", True)
                   If extra = "last" Then DirectCast(Cal.Member(rec, "LB_Instances"), ListBox).SelectedIndex = 4
               End Sub)
        ' Only for the "last" row does this OK raise the correction question, which is answered
        ' Yes below.
        Ui.Post(Sub() Cal.Click(rec, "BT_OK"))
        ' A pattern that does not fit the start date offers to correct it.
        If extra = "last" Then Ui.Answer("Yes")
        ' the editor closes once the answer's modal loop has ended
        Ui.WaitFor(Function() DirectCast(Cal.Member(edit, "TB_Recurring"), Control).Text <> "")
        Ui.Run(Sub()
                   Assert.StartsWith(text, DirectCast(Cal.Member(edit, "TB_Recurring"), Control).Text)
                   Cal.Click(edit, "BT_OK")
                   ' These are the first three steps from the start date at 10:00. For "last" the
                   ' start moves to the 30th, the month's last Tuesday. Type 5 keeps the third
                   ' Tuesday of March, so later years fall on other days of the month.
                   Assert.Equal(String.Join(" ", Array.ConvertAll(dates.Split(" "c), Function(x) x & " 10:00")), Cal.Steps(d, 3))
               End Sub)
    End Sub

    <Fact>
    Public Sub DeletesAnOccurrenceTheSeriesAndASingleAppointment()
        Ui.Run(Sub()
                   Cal.Reset()
                   ' Choir runs on Day1, Day1+7 and Day1+14 at 19:00, plus a single Dentist on the
                   ' next day at 09:00.
                   Weekly("Choir", Day1.AddHours(19), 3)
                   Cal.Add("Dentist", Day1.AddDays(1).AddHours(9), 30)
               End Sub)
        Ui.Open("Calendar")
        Ui.Run(Sub()
                   Cal.JumpTo(Day1.AddDays(7))
                   Cal.Click(Cal.Form(), "MI_DeleteAppointment")
                   ' Only the Day1+7 occurrence is deleted.
                   Cal.Click(Cal.Member(Cal.Form(), "frmDeleteElOrSer"), "BT_ThisElement")
                   ' right after the delete, "next appointment" steps to the series' next occurrence
                   Cal.Click(Cal.Form(), "MI_NavAppFw")
                   Assert.NotNull(mCalendar.ShownMyApp)
                   Assert.Equal(Day1.AddDays(14).AddHours(19), mCalendar.ShownMyApp.InstStart)
               End Sub)
        ' Five steps yield only three entries: the Day1+7 occurrence is gone, while the +14 one
        ' remains.
        Assert.True(Ui.WaitFor(Function() Cal.Steps(Day1, 5) = "2027-03-02 19:00 2027-03-03 09:00 2027-03-16 19:00"))
        Ui.Run(Sub()
                   Cal.JumpTo(Day1)
                   Cal.Click(Cal.Form(), "MI_DeleteAppointment")
                   Cal.Click(Cal.Member(Cal.Form(), "frmDeleteElOrSer"), "BT_WholeSeries")
                   ' With the whole series gone, only the Dentist is left.
                   Assert.Equal("2027-03-03 09:00", Cal.Steps(Day1, 5))
                   Cal.JumpTo(Day1.AddDays(1))
               End Sub)
        ' Deleting a single appointment asks for confirmation. After the Yes, the store must empty
        ' and the output must confirm the delete.
        Ui.Post(Sub() Cal.Click(Cal.Form(), "MI_DeleteAppointment"))
        Ui.Answer("Yes")
        Assert.True(Ui.WaitFor(Function() Cal.Items().Count = 0))
        Assert.Contains("Appointment deleted.", Ui.TakeOutput())
    End Sub

    <Fact>
    Public Sub FindsAndFindsAgain()
        Ui.Run(Sub()
                   Cal.Reset()
                   Cal.Add("Dentist", Day1.AddHours(9), 30)
                   Cal.Add("Lunch", Day1.AddHours(12), 30)
                   Cal.Add("Dentist again", Day1.AddDays(2).AddHours(9), 30)
               End Sub)
        Ui.Open("Calendar")
        Ui.Run(Sub()
                   Cal.JumpTo(Day1)
                   Cal.Click(Cal.Form(), "MI_Find")
                   ' "DENT" matches both Dentist subjects regardless of case. Starting from the
                   ' Dentist shown on Day1, the find lands on the later "Dentist again".
                   Cal.SetText(Cal.Member(Cal.Form(), "frmFind"), "TB_SearchFor", "DENT")
                   Cal.Click(Cal.Member(Cal.Form(), "frmFind"), "BT_OK")
                   Assert.Contains("Dentist again", Cal.Shown())
               End Sub)
        Ui.TakeOutput()
        Ui.Run(Sub() Cal.Click(Cal.Form(), "MI_FindAgain"))
        ' Nothing matches after "Dentist again", so Find Again reports that no further item was
        ' found.
        Assert.Contains("no further item found!", Ui.TakeOutput())
    End Sub

    <Fact>
    Public Sub FiltersByCategory()
        Ui.Run(Sub()
                   Cal.Reset()
                   ' Categories is one string. Report's "Work" and the "work" inside Review's
                   ' "Urgent; work" differ in case.
                   Cal.Add("Report", Day1.AddHours(9), 30).Categories = "Work"
                   Cal.Add("Tennis", Day1.AddHours(11), 30).Categories = "Sport"
                   Cal.Add("Review", Day1.AddHours(14), 30).Categories = "Urgent; work"
               End Sub)
        Ui.Open("Calendar")
        Ui.Run(Sub()
                   ' The filter dialog object is fetched before its menu item is clicked, so the
                   ' test relies on the form keeping one instance that the clicks below fill.
                   Dim filter As Object = Cal.Member(Cal.Form(), "frmFilter")
                   Cal.Click(Cal.Form(), "MI_Filter")
                   Cal.Check(filter, "CB_ShowAll", False)
                   Cal.Check(filter, "CB_ShowCategories", False)
                   Cal.Check(filter, "CB_HideCategories", True)
                   Cal.SetText(filter, "TB_HiddenCategories", "work")
                   Cal.Click(filter, "BT_OK")
                   ' Hiding "work" drops both Report and Review, so matching ignores case and
                   ' checks each listed category; only Tennis at 11:00 is left.
                   Assert.Equal("2027-03-02 11:00", Cal.Steps(Day1, 5))
                   ' The filter is also written to the user data under Calendar_Filter.
                   Assert.Equal("work", Pronto.FormReader.ReadUserData("Calendar.xml", "Calendar_Filter", "HiddenCategories", ""))

                   Cal.Click(Cal.Form(), "MI_Filter")
                   Cal.Check(filter, "CB_HideCategories", False)
                   Cal.Check(filter, "CB_ShowCategories", True)
                   Cal.SetText(filter, "TB_ShownCategories", "urgent")
                   Cal.Click(filter, "BT_OK")
                   ' Showing only "urgent" leaves just Review at 14:00.
                   Assert.Equal("2027-03-02 14:00", Cal.Steps(Day1, 5))
               End Sub)
    End Sub

    <Fact>
    Public Sub AddsACategoryAndGivesItToAnAppointment()
        Ui.Run(Sub() Cal.Reset())
        Ui.Open("Calendar")
        Ui.TakeOutput()
        Ui.Run(Sub()
                   Dim manage As Object = Cal.Member(Cal.Form(), "frmCategoryMngm")
                   Cal.Click(Cal.Form(), "MI_Categories")
                   Cal.Click(manage, "BT_New")
                   Cal.SetText(Cal.Member(manage, "frmNew"), "TB_NewCategory", "Choir")
                   Cal.Click(Cal.Member(manage, "frmNew"), "BT_OK")
                   Cal.Click(manage, "BT_OK")
                   ' The new category is in the user data as soon as the manager's OK is clicked.
                   Assert.Contains("Choir", Pronto.FormReader.ReadUserData("Calendar.xml", "", "MyCategories", ""))

                   Cal.Click(Cal.Form(), "MI_NewAppointment")
                   Dim edit As Object = Cal.Member(Cal.Form(), "frmEdit")
                   Dim list As Object = Cal.Member(Cal.Form(), "frmCategoryList")
                   ' The field is cleared, so afterwards it holds only what the category list
                   ' sets.
                   Cal.SetText(edit, "TB_Categories", "")
                   Cal.Click(edit, "BT_SelectCategories")
                   Dim boxes As CheckedListBox = DirectCast(Cal.Member(list, "CLB_Categories"), CheckedListBox)
                   ' Checks the Choir row that the category manager added.
                   boxes.SetItemChecked(boxes.Items.IndexOf("Choir"), True)
                   Cal.Click(list, "BT_OK")
                   Assert.Equal("Choir", DirectCast(Cal.Member(edit, "TB_Categories"), Control).Text)
                   ' Cancel closes the editor without saving an appointment; only the field's text
                   ' was checked.
                   Cal.Click(edit, "BT_Cancel")
               End Sub)
        Assert.Contains("categories saved", Ui.TakeOutput())
    End Sub

    Private Shared Function IndexOf(ByVal type As enCalOutType) As Integer
        ' Returns the position of the first view item with the given output type in
        ' ShownParameters.List, or -1 when none has it. Selecting LB_Items rows by this index
        ' relies on the list box following that list's order.
        Return Array.FindIndex(ShownParameters.List.ToArray(), Function(i) DirectCast(i, clsViewItem).type = type)
    End Function

    <Fact>
    Public Sub ChangesWhatTheViewShows()
        Ui.Run(Sub()
                   Cal.Reset()
                   Cal.Add("Dentist", Day1.AddHours(9), 30).Location = "Main street"
               End Sub)
        Ui.Open("Calendar")
        Ui.Run(Sub()
                   Cal.JumpTo(Day1)
                   Assert.Contains("Main street", Cal.Shown())
                   Dim view As Object = Cal.Member(Cal.Form(), "View")
                   Dim items As ListBox = DirectCast(Cal.Member(view, "LB_Items"), ListBox)
                   Cal.Click(Cal.Form(), "MI_ViewAppBrl")
                   ' Location is selected, and BT_ShowHide switches it off in the braille view.
                   items.SelectedIndex = IndexOf(enCalOutType.Location)
                   Cal.Click(view, "BT_ShowHide")
                   items.SelectedIndex = IndexOf(enCalOutType.Subject)
                   ' Four Up clicks; the StartsWith check below needs Subject to end up in the
                   ' first row.
                   For i As Integer = 1 To 4
                       Cal.Click(view, "BT_Up")
                   Next
                   Cal.Click(view, "BT_OK")
                   Assert.StartsWith("Dentist", Cal.Shown())
                   Assert.DoesNotContain("Main street", Cal.Shown())
                   ' Resetting to defaults brings Location back into the shown text.
                   Cal.Click(Cal.Form(), "MI_ViewSetToDefaults")
                   Assert.Contains("Main street", Cal.Shown())
               End Sub)
    End Sub

    <Fact>
    Public Sub TurnsRemindersOffAndOn()
        Ui.Open("Calendar")
        ' The loop ends with True, so reminders are left on.
        For Each remind As Boolean In {False, True}
            Ui.Run(Sub()
                       Cal.Click(Cal.Form(), "MI_ReminderSettings")
                       Cal.Check(Cal.Member(Cal.Form(), "frmReminderSettings"), "CB_Remind", remind)
                       Cal.Click(Cal.Member(Cal.Form(), "frmReminderSettings"), "BT_OK")
                   End Sub)
            ' The stored value is the Boolean's text: False, then True.
            Assert.Equal(remind.ToString(), Pronto.FormReader.ReadUserData("Calendar.xml", "", "RemindMe", ""))
        Next
        Assert.Contains("settings saved", Ui.TakeOutput())
    End Sub

    <Fact>
    Public Sub RemindsAndRemindsAgainAfterTheSnooze()
        Dim reminder As Form = Nothing
        Ui.Run(Sub()
                   Cal.Reset()
                   ' A start 15 min 3 s ahead with a 15-minute reminder puts the reminder about 3
                   ' s from now, well inside the 15 s wait.
                   Dim a As Appointment = Cal.Add("Call Anna", Date.Now.AddMinutes(15).AddSeconds(3), 10)
                   a.ReminderSet = True
                   a.ReminderMinutesBeforeStart = 15
                   a.Update()
                   reminder = DirectCast(Cal.Member(Cal.Form(), "AlarmReminder"), Form)
               End Sub)
        Assert.True(Ui.WaitFor(Function() reminder.Visible, 15000), "reminder shown")
        Assert.Contains("Call Anna in", Ui.TakeOutput())
        Ui.Run(Sub()
                   Dim list As ListBox = DirectCast(Cal.Member(reminder, "LB_Reminders"), ListBox)
                   Assert.Contains("Call Anna in", list.Items(0).ToString())
                   list.SelectedIndex = 0
                   ' 00:01 asks for a one-minute snooze on the selected reminder.
                   Cal.SetText(reminder, "TB_RemindAgainTime", "00:01")
                   Cal.Click(reminder, "BT_RemindThisAgain")
                   Assert.False(reminder.Visible)
               End Sub)
        ' The snooze ends 30 to 90 s on (the time is rounded to the minute).
        Assert.False(Ui.WaitFor(Function() reminder.Visible, 25000), "reminder shown before the snooze ends")
        ' The two waits add up to 95 s after the snooze click, covering the whole 30 to 90 s
        ' window.
        Assert.True(Ui.WaitFor(Function() reminder.Visible, 70000), "reminder shown again")
        Ui.Run(Sub() Cal.Click(reminder, "BT_CloseAll"))
    End Sub

    <Fact>
    Public Sub CleansUpOldEntries()
        Ui.Run(Sub()
                   Cal.Reset()
                   Cal.Add("Old", New Date(2020, 1, 10, 9, 0, 0), 30)
                   ' Both past entries end before the cutoff, while Future on Day1 lies after it.
                   Weekly("Old course", New Date(2020, 2, 4, 18, 0, 0), 3)
                   Cal.Add("Future", Day1, 30)
               End Sub)
        Ui.Open("Calendar")
        Ui.Run(Sub()
                   Cal.Click(Cal.Form(), "MI_CleanUp")
                   Cal.SetText(Cal.Member(Cal.Form(), "frmCleanup"), "TB_Date", Pronto.DateTime.Date2Str(New Date(2021, 1, 1)))
                   Cal.Check(Cal.Member(Cal.Form(), "frmCleanup"), "CB_UseFilter", False)
               End Sub)
        Ui.TakeOutput()
        Ui.Post(Sub() Cal.Click(Cal.Member(Cal.Form(), "frmCleanup"), "BT_OK"))
        ' The cleanup asks for confirmation before deleting, and the answer is Yes.
        Ui.Answer("Yes")
        Assert.True(Ui.WaitFor(Function() Cal.Items().Count = 1))
        ' The single Old entry and the Old course series are counted separately, and only Future
        ' remains in the store.
        Assert.True(Ui.WaitFor(Function() Ui.TakeOutput().Contains("1 appointments and 1 series deleted.")))
    End Sub

    ''' <summary>A dialog opens with the field its code focuses, and reads it (the first button took the focus under Mono).</summary>
    <Fact>
    Public Sub DialogsOpenOnTheFieldTheyFocus()
        Ui.Run(Sub() Cal.Reset())
        Ui.Open("Calendar")
        Ui.Run(Sub() Cal.JumpTo(Day1))
        Ui.TakeOutput()
        ' Each triple names the menu item, the dialog it opens, and the field that must hold the
        ' focus.
        For Each s As String In {"MI_JumpTo frmInputDate TB_Date", "MI_NewAppointment frmEdit TB_Subject", "MI_Find frmFind TB_SearchFor"}
            Dim item() As String = s.Split(" "c)
            Ui.Run(Sub()
                       Cal.Click(Cal.Form(), item(0))
                       Dim dialog As Form = DirectCast(Cal.Member(Cal.Form(), item(1)), Form)
                       ' Assert.Same compares identity, so the named control itself must be the
                       ' ActiveControl.
                       Assert.Same(Cal.Member(dialog, item(2)), dialog.ActiveControl)
                       Cal.Click(dialog, "BT_Cancel")
                   End Sub)
        Next
        ' The date dialog reads the current date aloud when it opens, here Day1 after the jump.
        Assert.Contains("speech: date: " & Pronto.DateTime.Date2Str(Day1), Ui.TakeOutput())
    End Sub

    <Fact>
    Public Sub ExportsAndImportsBackIntoAnEmptyStore()
        ' The file is deleted during seeding, so the export writes a new file.
        Dim file As String = "\Storage Card\h008_CalendarData.xml"
        Dim before As String = Nothing
        Ui.Run(Sub()
                   Cal.Reset()
                   Dim a As Appointment = Cal.Add("Dentist", Day1.AddHours(9), 30)
                   a.Location = "Main street"
                   a.ReminderSet = True
                   a.ReminderMinutesBeforeStart = 15
                   a.Update()
                   Dim s As Appointment = Weekly("Choir", Day1.AddHours(19), 4)
                   ' The Day1+7 occurrence moves to 18:00 the next day for two hours, and the +14
                   ' one is deleted, so the series carries one change and one deletion.
                   Dim moved As Appointment = s.RecurrencePattern.GetOccurrence(Day1.AddDays(7).AddHours(19))
                   moved.Start = Day1.AddDays(8).AddHours(18)
                   moved.End = moved.Start.AddHours(2)
                   moved.Update()
                   s.RecurrencePattern.GetOccurrence(Day1.AddDays(14).AddHours(19)).Delete()
                   ' before records what the calendar steps through, for comparison after the
                   ' import.
                   before = Cal.Steps(Day1, 10)
                   IO.File.Delete(file)
               End Sub)
        Ui.Open("Calendar")
        Ui.Run(Sub()
                   Dim export As Object = Cal.Member(Cal.Form(), "frmExport")
                   Cal.Click(Cal.Form(), "MI_Export")
                   ' The range covers Day1's year, taking in the Dentist and every Choir
                   ' occurrence.
                   Cal.SetText(export, "TB_Date1", Pronto.DateTime.Date2Str(New Date(2027, 1, 1)))
                   Cal.SetText(export, "TB_Date2", Pronto.DateTime.Date2Str(New Date(2028, 1, 1)))
                   Cal.SetText(export, "TB_Filename", file)
               End Sub)
        Ui.TakeOutput()
        Ui.Post(Sub() Cal.Click(Cal.Member(Cal.Form(), "frmExport"), "BT_OK"))
        Ui.Answer("OK")
        ' The series counts once, however many occurrences it has.
        Assert.True(Ui.WaitFor(Function() Ui.TakeOutput().Contains("1 appointments and 1 series exported.")))

        Ui.Run(Sub()
                   Dim import As Object = Cal.Member(Cal.Form(), "frmImport")
                   Cal.Click(Cal.Form(), "MI_Import")
                   Cal.SetText(import, "TB_File", file)
                   Cal.Check(import, "CB_Delete", True)
               End Sub)
        Ui.Post(Sub() Cal.Click(Cal.Member(Cal.Form(), "frmImport"), "BT_OK"))
        Ui.Answer("OK")
        Assert.True(Ui.WaitFor(Function() Ui.TakeOutput().Contains("1 appointments and 1 series imported.")))
        Ui.Run(Sub()
                   ' Two items after the import means the earlier Dentist and series did not stay
                   ' beside the imported copies.
                   Assert.Equal(2, Cal.Items().Count)
                   ' The steps match those from before, so the moved and the deleted occurrence
                   ' came back as they were.
                   Assert.Equal(before, Cal.Steps(Day1, 10))
                   Cal.JumpTo(Day1)
                   ' The Dentist's location survived the round trip.
                   Assert.Contains("Main street", Cal.Shown())
               End Sub)
    End Sub

End Class
