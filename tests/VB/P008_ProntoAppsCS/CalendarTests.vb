Imports InTheHand.WindowsMobile.PocketOutlook
Imports ProntoAppsCS

''' <summary>The calendar's jobs, through the shell's menu item "Calendar" and the form the Loader built.</summary>
Public Class CalendarTests

    <Fact>
    Public Sub ShowsTheAppointmentAndMovesByAppointmentDayWeekMonthAndYear()
        Dim d As Date = Date.Today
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
        For Each s As String In {"MI_NavAppFw Lunch", "MI_NavDayFw Haircut", "MI_NavWeekFw Meeting", "MI_NavMonthFw Concert", "MI_NavYearFw Birthday", "MI_NavAppBk Concert"}
            Dim item() As String = s.Split(" "c)
            Ui.Run(Sub() Cal.Click(Cal.Form(), item(0)))
            Ui.Run(Sub() Assert.Contains(item(1), Cal.Shown()))
            Assert.Contains(item(1), Ui.TakeOutput())
        Next
    End Sub

End Class
