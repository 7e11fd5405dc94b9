' Stand-in for the notetaker shell's Outlook module (Pronto.Applications.Outlook): the shell's session of
' the appointment store (stubs/WindowsCE/InTheHand.WindowsMobile.PocketOutlook), an appointment's notes as
' text, the report of bulk changes (ManyAppointmentsChanged), and StreamAppointments, the calendar's
' export/import file (XML).
Imports System.Globalization
Imports System.Xml
Imports InTheHand.WindowsMobile.PocketOutlook

Namespace Pronto.Applications

    Public Module Outlook

        Private ReadOnly Session As New InTheHand.WindowsMobile.PocketOutlook.OutlookSession

        ''' <summary>Raised when many appointments changed at once, so that apps drop what they cached.</summary>
        Public Event ManyAppointmentsChanged()

        Public ReadOnly Property OutlookSession() As InTheHand.WindowsMobile.PocketOutlook.OutlookSession
            Get
                Return Session
            End Get
        End Property

        ''' <summary>The notes of an appointment as text: its ink notes, else its plain body.</summary>
        Public Function GetBodyInkString(ByVal app As Appointment) As String
            If app.BodyInk.Length = 0 Then Return app.Body
            Return System.Text.Encoding.Unicode.GetString(app.BodyInk)
        End Function

        ''' <summary>Text as ink notes (here the text's UTF-16 bytes).</summary>
        Public Function GetBodyInk(ByVal notes As String) As Byte()
            Return System.Text.Encoding.Unicode.GetBytes(notes)
        End Function

        ''' <summary>An app has changed many appointments at once; every app is told (ManyAppointmentsChanged).</summary>
        Public Sub SetBusy()
            RaiseEvent ManyAppointmentsChanged()
        End Sub

        ''' <summary>Whether the shell still handles such a change; the stand-in handles it at once.</summary>
        Public Function IsBusy() As Boolean
            Return False
        End Function

        ''' <summary>Ends the ActiveSync partnership with a PC; there is no PC here.</summary>
        Public Sub DeletePartnership()
        End Sub

        ''' <summary>
        ''' The calendar's export file: &lt;CalendarData TimeZone="..."&gt; with an &lt;Appointment&gt; per single
        ''' appointment and a &lt;Series&gt; per series (its pattern and &lt;Exception&gt;s).
        ''' </summary>
        Public Class StreamAppointments

            Public Enum importCalendarDataResult
                success
                fileNotFound
                errXmlFormat
            End Enum

            Public Shared Function WriteToFile(ByVal apps As ArrayList, ByVal rapps As ArrayList, ByVal file As String) As Boolean
                Dim doc As New XmlDocument
                Dim root As XmlElement = doc.CreateElement("CalendarData")
                root.SetAttribute("TimeZone", TimeZoneInfo.Local.Id)
                doc.AppendChild(root)
                For Each a As Appointment In apps
                    root.AppendChild(Write(doc, "Appointment", a))
                Next
                For Each a As Appointment In rapps
                    Dim e As XmlElement = Write(doc, "Series", a)
                    Dim p As AppointmentRecurrence = a.RecurrencePattern
                    e.SetAttribute("RecurrenceType", CInt(p.RecurrenceType).ToString())
                    e.SetAttribute("Interval", p.Interval.ToString())
                    e.SetAttribute("DaysOfWeekMask", CInt(p.DaysOfWeekMask).ToString())
                    e.SetAttribute("DayOfMonth", p.DayOfMonth.ToString())
                    e.SetAttribute("MonthOfYear", CInt(p.MonthOfYear).ToString())
                    e.SetAttribute("Instance", CInt(p.Instance).ToString())
                    e.SetAttribute("PatternStart", Text(p.PatternStartDate.Date.Add(p.PatternStartTime.TimeOfDay)))
                    e.SetAttribute("Duration", p.Duration.ToString())
                    If Not p.NoEndDate Then e.SetAttribute("PatternEndDate", Text(p.PatternEndDate))
                    For Each x As RecurrenceException In p.Exceptions
                        Dim xe As XmlElement = If(x.Deleted, doc.CreateElement("Exception"), Write(doc, "Exception", x.AppointmentItem))
                        xe.SetAttribute("OriginalDate", Text(x.OriginalDate))
                        xe.SetAttribute("Deleted", x.Deleted.ToString())
                        e.AppendChild(xe)
                    Next
                    root.AppendChild(e)
                Next
                doc.Save(file)
                Return True
            End Function

            ''' <summary>Reads the file's time zone and its entries (apps: single appointments, rapps: series) for SaveToPOOM.</summary>
            Public Shared Function ReadAppointmentsFromFile(ByVal file As String, ByRef tz As String, ByVal apps As ArrayList, ByVal rapps As ArrayList) As importCalendarDataResult
                If Not IO.File.Exists(file) Then Return importCalendarDataResult.fileNotFound
                apps.Clear()
                rapps.Clear()
                Try
                    Dim doc As New XmlDocument
                    doc.Load(file)
                    If doc.DocumentElement.Name <> "CalendarData" Then Return importCalendarDataResult.errXmlFormat
                    For Each e As XmlElement In doc.DocumentElement.SelectNodes("Appointment|Series")
                        Read(e, TimeSpan.Zero)
                        For Each xe As XmlElement In e.SelectNodes("Exception")
                            ParseDate(xe.GetAttribute("OriginalDate"))
                            If Not Boolean.Parse(xe.GetAttribute("Deleted")) Then Fill(New Appointment, xe, TimeSpan.Zero)
                        Next
                        If e.Name = "Series" Then rapps.Add(e) Else apps.Add(e)
                    Next
                    tz = doc.DocumentElement.GetAttribute("TimeZone")
                Catch ex As Exception
                    apps.Clear()
                    rapps.Clear()
                    Return importCalendarDataResult.errXmlFormat
                End Try
                Return importCalendarDataResult.success
            End Function

            ''' <summary>Saves what ReadAppointmentsFromFile read into the store, its times moved from the file's time zone to this one.</summary>
            Public Shared Sub SaveToPOOM(ByVal tz As String, ByVal apps As ArrayList, ByVal rapps As ArrayList, ByRef AppCnt As Integer, ByRef SerCnt As Integer)
                Dim shift As TimeSpan = TimeSpan.Zero
                Try
                    shift = TimeZoneInfo.Local.BaseUtcOffset - TimeZoneInfo.FindSystemTimeZoneById(tz).BaseUtcOffset
                Catch ex As Exception
                End Try
                AppCnt = 0
                SerCnt = 0
                For Each e As XmlElement In apps
                    Read(e, shift).Update()
                    AppCnt += 1
                Next
                For Each e As XmlElement In rapps
                    Dim a As Appointment = Read(e, shift)
                    a.Update()
                    For Each xe As XmlElement In e.SelectNodes("Exception")
                        Dim occ As Appointment = a.RecurrencePattern.GetOccurrence(ParseDate(xe.GetAttribute("OriginalDate")))
                        If Boolean.Parse(xe.GetAttribute("Deleted")) Then
                            occ.Delete()
                        Else
                            Fill(occ, xe, shift)
                            occ.Update()
                        End If
                    Next
                    SerCnt += 1
                Next
            End Sub

            Private Shared Function Write(ByVal doc As XmlDocument, ByVal name As String, ByVal a As Appointment) As XmlElement
                Dim e As XmlElement = doc.CreateElement(name)
                e.SetAttribute("Subject", a.Subject)
                e.SetAttribute("Location", a.Location)
                e.SetAttribute("Categories", a.Categories)
                e.SetAttribute("Start", Text(a.Start))
                e.SetAttribute("End", Text(a.End))
                e.SetAttribute("AllDayEvent", a.AllDayEvent.ToString())
                e.SetAttribute("BusyStatus", a.BusyStatus.ToString())
                e.SetAttribute("Sensitivity", a.Sensitivity.ToString())
                e.SetAttribute("ReminderSet", a.ReminderSet.ToString())
                e.SetAttribute("ReminderMinutesBeforeStart", a.ReminderMinutesBeforeStart.ToString())
                e.SetAttribute("Notes", GetBodyInkString(a))
                Return e
            End Function

            ''' <summary>A new appointment (not yet saved) from an Appointment or Series element.</summary>
            Private Shared Function Read(ByVal e As XmlElement, ByVal shift As TimeSpan) As Appointment
                Dim a As Appointment = OutlookSession.Appointments.Items.AddNew()
                Fill(a, e, shift)
                If e.Name = "Series" Then
                    Dim p As AppointmentRecurrence = a.RecurrencePattern
                    Dim start As Date = ParseDate(e.GetAttribute("PatternStart")).Add(shift)
                    p.RecurrenceType = CType(Integer.Parse(e.GetAttribute("RecurrenceType")), RecurrenceType)
                    p.Interval = Integer.Parse(e.GetAttribute("Interval"))
                    p.DaysOfWeekMask = CType(Integer.Parse(e.GetAttribute("DaysOfWeekMask")), DaysOfWeek)
                    p.DayOfMonth = Integer.Parse(e.GetAttribute("DayOfMonth"))
                    p.MonthOfYear = CType(Integer.Parse(e.GetAttribute("MonthOfYear")), Month)
                    p.Instance = CType(Integer.Parse(e.GetAttribute("Instance")), WeekOfMonth)
                    p.PatternStartDate = start.Date
                    p.PatternStartTime = start
                    p.Duration = TimeSpan.Parse(e.GetAttribute("Duration"), CultureInfo.InvariantCulture)
                    If e.HasAttribute("PatternEndDate") Then p.PatternEndDate = ParseDate(e.GetAttribute("PatternEndDate")) Else p.NoEndDate = True
                End If
                Return a
            End Function

            Private Shared Sub Fill(ByVal a As Appointment, ByVal e As XmlElement, ByVal shift As TimeSpan)
                a.Subject = e.GetAttribute("Subject")
                a.Location = e.GetAttribute("Location")
                a.Categories = e.GetAttribute("Categories")
                a.AllDayEvent = Boolean.Parse(e.GetAttribute("AllDayEvent"))
                a.Start = ParseDate(e.GetAttribute("Start")).Add(shift)
                a.End = ParseDate(e.GetAttribute("End")).Add(shift)
                a.BusyStatus = CType([Enum].Parse(GetType(BusyStatus), e.GetAttribute("BusyStatus")), BusyStatus)
                a.Sensitivity = CType([Enum].Parse(GetType(Sensitivity), e.GetAttribute("Sensitivity")), Sensitivity)
                a.ReminderSet = Boolean.Parse(e.GetAttribute("ReminderSet"))
                a.ReminderMinutesBeforeStart = Integer.Parse(e.GetAttribute("ReminderMinutesBeforeStart"))
                a.BodyInk = GetBodyInk(e.GetAttribute("Notes"))
            End Sub

            Private Shared Function Text(ByVal d As Date) As String
                Return d.ToString("s", CultureInfo.InvariantCulture)
            End Function

            Private Shared Function ParseDate(ByVal s As String) As Date
                Return Date.ParseExact(s, "s", CultureInfo.InvariantCulture)
            End Function

        End Class

    End Module

End Namespace
