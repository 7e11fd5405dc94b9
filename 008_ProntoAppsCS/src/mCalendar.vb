' Keeps the calendar view's cursor (the shown entry, its date and time, its occurrence start and
' the active filter) and moves it through the appointments in the Pocket Outlook store. Navigation
' routines such as nextApp, firstAppOfDay and delApp ask SortedApps.NextAppointment for the
' nearest matching entry before or after a reference point, then copy that entry's InstStart and
' OccStart into the shared Shown fields. SortedApps builds its cache on first use: single
' appointments become per-day MyApp entries in one sorted list, and each recurring series becomes
' a MyRApp that generates its occurrences on demand. Store changes reach the cache through
' ON_AppAdded, ON_AppChanged and ON_AppDeleted, or through Clear when many items change at once.
' clsAlarmListItem carries the upcoming reminders that GetNextAlarmAppointments collects.
Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Collections.Generic

Imports Pronto.ERP.Bll

Imports InTheHand.WindowsMobile.PocketOutlook

Public Module mCalendar
    ''' <summary>
    ''' Filter for all navigation here. NextAppointment reads FilterPar.ShowAll with no null check,
    ''' so this must be assigned before delApp, JumpToTime or firstAppOfDay run.
    ''' </summary>
    Public MyFilter As clsFilterParam

    ''' <summary>
    ''' Entry currently shown, or Nothing when the shown day has no matching entry. nextApp passes
    ''' its appointment as the reference so that an entry starting at the same instant is decided by
    ''' ID and the shown entry is not returned again.
    ''' </summary>
    Public ShownMyApp As MyApp

    ''' <summary>
    ''' Navigation cursor. It holds the InstStart of the shown entry, or 08:00 of the shown day when
    ''' there is none.
    ''' </summary>
    Public ShownDateTime As DateTime

    ''' <summary>
    ''' Occurrence start of the shown entry. ON_AppChanged uses it to find the same occurrence again
    ''' after the item is edited.
    ''' </summary>
    Public ShownOccStart As Date

    Public ReadOnly Property OL_Session() As InTheHand.WindowsMobile.PocketOutlook.OutlookSession
        Get
            ' Reads the session from Pronto.Applications.Outlook on every access; nothing is
            ' cached here.
            OL_Session = Pronto.Applications.Outlook.OutlookSession
        End Get
    End Property

    ''' <summary>
    ''' Resets the cursor to the current local time with nothing selected, without searching; a
    ''' later Jump or nextApp call picks the entry.
    ''' </summary>
    Public Sub prepare()
        ShownMyApp = Nothing
        ShownDateTime = Pronto.DateTime.GetLocalTime()
    End Sub

    ''' <summary>
    ''' When True, continuation entries of multi-day appointments count as stops for nextApp.
    ''' firstAppOfDay and delApp always pass True themselves.
    ''' </summary>
    Public SplitByDays As Boolean = True

    Public Function new_appointment() As Appointment
        ' AddNew creates the item in memory only; insert_appointment stores it.
        Return OL_Session.Appointments.Items.AddNew
    End Function


    Public Function insert_appointment(ByVal app As Appointment) As Boolean

        ' Only items that pass MyAppointment.test are stored. If Update succeeds but the cache
        ' update throws, the item is already in the store while False is returned.
        If MyAppointment.test(app) Then
            Try
                app.Update()
                SortedApps.ON_AppAdded(app)
                Return True
            Catch
            End Try
        End If

        Return False
    End Function


    ''' <summary>
    ''' With ThisItem, a recurring appointment loses only the occurrence at OccStart; otherwise the
    ''' whole item is deleted. The ID is read before Delete for the cache update. If anything fails,
    ''' the view stays as it was and False is returned.
    ''' </summary>
    Public Function delApp(ByVal myapp As MyApp, ByVal ThisItem As Boolean) As Boolean
        ' The ID is taken before any Delete, because the cache is updated by ID afterwards.
        Dim id As ItemId

        Try
            id = myapp.ID

            If myapp.IsRecurring AndAlso (ThisItem) Then
                ' Deleting one occurrence changes the series itself, so the series is read again
                ' from the store and its whole occurrence buffer is rebuilt through ON_AppChanged.
                myapp.app.RecurrencePattern.GetOccurrence(myapp.OccStart).Delete()
                SortedApps.ON_AppChanged(GetApp(id))
            Else
                ' The whole item goes, so every cached entry with this ID is removed, whether it
                ' sat in the single or the recurring list.
                myapp.app.Delete()
                SortedApps.ON_AppDeleted(id)
            End If

        Catch
            Return False
        End Try



        ' Picks a new entry for the same day. It first searches forward from the old position with
        ' no reference ID, so an entry at exactly the same time also counts; if that lands on
        ' another day, it searches backward. Example: the 14:00 entry is deleted from a day
        ' holding 09:00 and 16:00, and 16:00 is chosen; with only 09:00 left, the forward result
        ' falls on a later day and the backward search returns 09:00.
        myapp = SortedApps.NextAppointment(False, ShownDateTime, Nothing, True, Nothing, MyFilter)
        If myapp Is Nothing OrElse myapp.InstStart.Date <> ShownDateTime.Date Then
            myapp = SortedApps.NextAppointment(True, ShownDateTime, Nothing, True, Nothing, MyFilter)
        End If


        ' When the day has become empty, the view falls back to 08:00 with no selection, as
        ' firstAppOfDay does.
        If myapp Is Nothing OrElse myapp.InstStart.Date <> ShownDateTime.Date Then
            ShownMyApp = Nothing
            ShownDateTime = ShownDateTime.Date.AddHours(8)
        Else
            ShownDateTime = myapp.InstStart
            ShownOccStart = myapp.OccStart
            ShownMyApp = myapp
        End If

        Return True
    End Function

    ''' <summary>
    ''' Steps one entry forward or backward from ShownDateTime. When nothing lies in that direction,
    ''' it returns False and leaves all Shown fields unchanged.
    ''' </summary>
    Public Function nextApp(ByVal backw As Boolean, ByVal FindPar As clsFindParam, ByVal FilterPar As clsFilterParam) As Boolean

        Dim exc As Appointment = Nothing

        ' With nothing shown there is no reference ID, so an entry starting exactly at
        ' ShownDateTime can be returned.
        If Not ShownMyApp Is Nothing Then : exc = ShownMyApp.app : End If

        Dim nextMyApp As MyApp
        nextMyApp = SortedApps.NextAppointment(backw, ShownDateTime, exc, SplitByDays, FindPar, FilterPar)

        If nextMyApp Is Nothing Then
            Return False
        Else
            ShownDateTime = nextMyApp.InstStart
            ShownOccStart = nextMyApp.OccStart
            ShownMyApp = nextMyApp
            Return True
        End If
    End Function

    ''' <summary>
    ''' Adds the days while keeping the time, but firstAppOfDay then searches from midnight, so the
    ''' time is dropped.
    ''' </summary>
    Public Sub JumpDays(n As Int32)
        'change displayed date 
        ShownDateTime = ShownDateTime.AddDays(n)

        firstAppOfDay()
    End Sub
    ''' <summary>
    ''' DateTime.AddMonths clamps the day to the target month's length; for example, 31 January plus
    ''' one month gives the last day of February.
    ''' </summary>
    Public Sub JumpMonth(n As Int32)
        'change displayed date 
        ShownDateTime = ShownDateTime.AddMonths(n)


        firstAppOfDay()
    End Sub

    ''' <summary>
    ''' The time part of NewDate is dropped, since firstAppOfDay starts from the date's midnight.
    ''' </summary>
    Public Sub JumpTo(NewDate As DateTime)
        ShownDateTime = NewDate

        firstAppOfDay()
    End Sub

    ''' <summary>
    ''' Unlike JumpTo, this keeps the given time. Clearing ShownMyApp lets an entry starting exactly
    ''' at that time be chosen, and the search is not limited to the same day. If nothing follows,
    ''' the cursor stays at the given time with no selection.
    ''' </summary>
    Public Sub JumpToTime(DateTime As DateTime)
        ShownDateTime = DateTime
        ShownMyApp = Nothing
        nextApp(False, Nothing, MyFilter)
    End Sub

    Friend Function firstAppOfDay() As Boolean
        ' Searches forward from midnight with SplitByDays True, so a continuation entry at 00:00
        ' of a multi-day appointment counts as the day's first entry.
        ShownMyApp = SortedApps.NextAppointment(False, ShownDateTime.Date, Nothing, True, Nothing, MyFilter)

        ' if no appointment before midnight, start day with 8. o'clock
        If ShownMyApp Is Nothing OrElse ShownMyApp.InstStart.Date.CompareTo(ShownDateTime.Date) <> 0 Then

            ShownMyApp = Nothing
            ShownDateTime = ShownDateTime.Date.AddHours(8)
            Return False
        End If

        ' True means an entry was found on the shown day and the cursor now points at its start.
        ShownDateTime = ShownMyApp.InstStart
        ShownOccStart = ShownMyApp.OccStart
        Return True
    End Function


    ''' <summary>
    ''' Given an Outlook Calendar Appointment ID this function returns the item from the store.
    ''' If the item is not found then a null is returned.
    ''' </summary>
    ''' <param name="id">Outlook ID of item in store.</param>
    ''' <returns>Outlook Calendar Appointment</returns>
    ''' <remarks></remarks>
    Public Function GetApp(ByVal id As InTheHand.WindowsMobile.PocketOutlook.ItemId) As Appointment
        ' PimItem.FromItemId throws when no item exists; here that becomes Nothing. delApp and
        ' DeleteApps rely on this.
        Dim Appt As InTheHand.WindowsMobile.PocketOutlook.Appointment

        Try
            'Given an ID it will return a matching PimItem in the store.
            Appt = InTheHand.WindowsMobile.PocketOutlook.PimItem.FromItemId(id)

        Catch e As Exception
            'appointment not found, return null
            Appt = Nothing
        End Try

        Return Appt

    End Function

    Public Function GetWeekOfYear(ByVal d As Date, Optional ByVal add As Integer = 0) As Integer
        ' Uses the week rule and first day of week of Pronto.Strings.MyCultureInfo, so week
        ' numbers follow that culture and not the device default.
        Return Pronto.Strings.MyCultureInfo.Calendar.GetWeekOfYear(d, Pronto.Strings.MyCultureInfo.DateTimeFormat.CalendarWeekRule, Pronto.Strings.MyCultureInfo.DateTimeFormat.FirstDayOfWeek)



    End Function
    Private Function GetDayOfWeek(ByVal d As Date) As Integer
        ' Turns .NET's Sunday-based DayOfWeek into a Monday-based index. Example: Sunday 0 becomes
        ' 6, and Wednesday 3 becomes 2.
        GetDayOfWeek = d.DayOfWeek
        If GetDayOfWeek = 0 Then
            GetDayOfWeek = 6
        Else
            GetDayOfWeek = GetDayOfWeek - 1
        End If
    End Function


    ''' <summary>
    ''' When True, NextAppointment plays a busy sound while it searches.
    ''' </summary>
    Friend CalendarReadyInitialised As Boolean = False
    ''' <summary>
    ''' Shared cache of the store. Apps holds single appointments as per-day MyApp entries, kept
    ''' sorted by InstStart and then ID. RApps holds one MyRApp per recurring series, in no
    ''' particular order. All queries call ValidateLists first, so a cleared or invalid cache is
    ''' rebuilt from the store on the next use.
    ''' </summary>
    Public Class SortedApps

        ''' <summary>
        ''' One recurring series. OccList holds its generated occurrences in date order, with a
        ''' continuation entry for each further day. cursor keeps the position of the last search,
        ''' so successive navigation calls start near their previous result. ValidRegionEnd marks
        ''' how far the buffer is complete.
        ''' </summary>
        Private Class MyRApp
            Public ReadOnly app As Appointment
            Private OccList As List(Of MyApp)
            Private cursor As Int32
            Private ValidRegionEnd As Date
            Public ReadOnly ID As ItemId

            Public Sub New(ByVal app As Appointment)
                Me.app = app
                ID = CType(app, PimItem).ItemId

                OccList = New List(Of MyApp)
                cursor = 0
                ValidRegionEnd = Date.MinValue

                ' Generates occurrences up to two years ahead at once; AddRAppOccurrencies also
                ' stretches this to the original date of the latest exception.
                AddRAppOccurrencies(Pronto.DateTime.GetLocalTime.AddYears(2))
            End Sub

            ''' <summary>
            ''' Searches the next occurrence of this recurrence relative to the passed-in
            ''' reference date and ID. The buffer of occurrences is extended first if needed.
            ''' The occurrence replaces found if it lies nearer to the reference than found.
            ''' </summary>
            ''' <param name="ref_datetime">Reference date and time</param>
            ''' <returns>True, if found was replaced</returns>
            Public Function NextOcc(ByVal backw As Boolean, ByVal ref_datetime As Date, ByVal ref_ID As ItemId,
            ByRef found As MyApp, ByVal SplitByDays As Boolean, ByVal FindPar As clsFindParam, ByVal FilterPar As clsFilterParam) As Boolean
                ' Extends the buffer before searching. A backward search, or a forward search with
                ' no candidate yet, needs everything up to the reference date. A forward search
                ' with a candidate only needs occurrences up to that candidate's date, because any
                ' later occurrence of this series could not beat it.
                Dim occ As MyApp = Nothing

                If backw Then
                    AddRAppOccurrencies(ref_datetime.Date)
                ElseIf found Is Nothing Then
                    AddRAppOccurrencies(ref_datetime.Date)
                Else
                    AddRAppOccurrencies(found.InstStart.Date)
                End If

                If OccList.Count = 0 Then
                    Return False
                End If

                ' cursor can end at -1 or at Count when a previous scan ran off either end, so it
                ' is clamped back into range first.
                If cursor < 0 Then : cursor = 0 : End If
                If cursor >= OccList.Count Then : cursor = OccList.Count - 1 : End If

                If backw Then
                    occ = NextOccBw(ref_datetime, ref_ID, SplitByDays, FindPar, FilterPar)
                Else
                    occ = NextOccFW(ref_datetime, ref_ID, SplitByDays, FindPar, FilterPar)
                End If

                ' Keeps whichever of occ and found lies nearer to the reference, comparing by
                ' InstStart and then ID: the larger one when going backward, the smaller one when
                ' going forward. This is how NextRApp reduces all series to a single result.
                If occ IsNot Nothing Then
                    If backw Then
                        If found Is Nothing OrElse occ.CompareTo(found) > 0 Then
                            found = occ
                        Else
                            occ = Nothing
                        End If
                    Else
                        If found Is Nothing OrElse occ.CompareTo(found) < 0 Then
                            found = occ
                        Else
                            occ = Nothing
                        End If
                    End If

                End If

                Return Not (occ Is Nothing)
            End Function

            Public Function FirstOcc() As MyApp

                ' Returns the first buffered entry. That is the pattern's first occurrence, or the
                ' next one if the first was deleted as an exception.
                If OccList.Count = 0 Then
                    Return Nothing
                End If

                Return OccList(0)
            End Function

            Public Sub AddAlarmedItem(ByVal start As Date, ByVal last As Date, ByRef list As List(Of clsAlarmListItem))

                ' Ensures occurrences reach 45 days past last. The loop then relies on OccList
                ' being in date order: it takes the first alarm after start, adds it only if it
                ' lies before last, and stops either way, so each series adds at most one item.
                ' Continuations and occurrences without a reminder carry Date.MinValue and are
                ' passed over.
                AddRAppOccurrencies(last.AddDays(45))

                Dim Occ As MyApp

                For Each Occ In OccList
                    If Occ.AlarmDateTime > start Then
                        If Occ.AlarmDateTime < last Then
                            list.Add(New clsAlarmListItem(Occ.AlarmDateTime, Occ.OccStart, Occ.app))
                        End If

                        Exit Sub
                    End If
                Next
            End Sub

            Public Function CheckIfOld(ByVal EndBefore_Date As Date, ByVal filter As clsFilterParam) As Boolean
                ' A series counts as old only if it has an end date, its last regular instance and
                ' its last listed non-deleted exception end before EndBefore_Date, and every
                ' buffered first-day occurrence both passes the filter and ends before that date.
                Dim RPattern As AppointmentRecurrence = app.RecurrencePattern
                Dim Exc As RecurrenceException
                Dim LastInst As Date

                If RPattern.NoEndDate Then
                    Return False
                Else
                    LastInst = MyAppointment.rEnd(app, RPattern.PatternEndDate)
                    If LastInst.Date >= EndBefore_Date.Date Then
                        Return False
                    End If
                End If

                If app.RecurrencePattern.Exceptions.Count > 0 Then
                    Exc = app.RecurrencePattern.Exceptions.Item(app.RecurrencePattern.Exceptions.Count - 1)

                    If Not Exc.Deleted Then

                        LastInst = MyAppointment.nrEnd(Exc.AppointmentItem)
                        If LastInst.Date >= EndBefore_Date.Date Then
                            Return False
                        End If
                    End If
                End If

                AddRAppOccurrencies(EndBefore_Date.Date)
                Dim o As MyApp

                For Each o In OccList
                    If o.IsContinuation() Then Continue For

                    ' A single occurrence that the filter hides keeps the whole series.
                    If Not o.ShowMe(False, Nothing, filter) Then
                        Return False
                    End If

                    If o.OccEnd.Date >= EndBefore_Date.Date Then
                        Return False
                    End If
                Next

                Return True
            End Function

            ''' <summary>
            ''' Returns the next occurence of this recurrence starting at or AFTER the 
            ''' passed-in reference date / time / ID. 
            ''' </summary>
            ''' <param name="ref_datetime"></param>
            ''' <returns>Next Occurrence</returns>
            Private Function NextOccFW(ByVal ref_datetime As Date, ByVal ref_ID As ItemId, ByVal SplitByDays As Boolean, ByVal FindPar As clsFindParam, ByVal FilterPar As clsFilterParam) As MyApp
                ' Moves the shared cursor in two phases. While FWLimitReached is 0, it walks back
                ' from entries after the reference until it meets one at or before the reference,
                ' or reaches index 0. It then walks forward and returns the first visible entry
                ' after the reference. Example with OccList Mon, Tue, Wed at 09:00, cursor 2 and
                ' reference Tue 12:00: Wed is later, so cursor becomes 1; Tue is earlier, so the
                ' limit is set and cursor becomes 2; Wed is returned and cursor stays at 2 for the
                ' next call.
                Dim occ As MyApp = Nothing, c As MyApp
                Dim FWLimitReached As Int32 = 0

                ' With ShowFirstRecurringOnly, only the series' first buffered entry is a
                ' candidate, and only when it lies after the reference, or at the same time with a
                ' greater ID.
                If (Not FilterPar Is Nothing) AndAlso (Not FilterPar.ShowAll) AndAlso _
                FilterPar.ShowRecurring AndAlso FilterPar.ShowFirstRecurringOnly Then

                    c = OccList(0)

                    If Not c.ShowMe(SplitByDays, FindPar, FilterPar) Then
                        Return Nothing
                    Else
                        Select Case c.InstStart.CompareTo(ref_datetime)
                            Case 0 '//ref_datetime
                                If c.ID.CompareTo(ref_ID) > 0 Then
                                    Return c
                                End If

                            Case Is > 0
                                Return c
                        End Select

                        Return Nothing
                    End If
                End If

                Do
                    c = OccList.Item(cursor)

                    If Not c.ShowMe(SplitByDays, FindPar, FilterPar) Then
                        ' A hidden entry met while still walking back is skipped backward. Running
                        ' past index 0 switches to the forward phase at index 1, because index 0
                        ' was the hidden entry that pushed cursor to -1.
                        If FWLimitReached = 0 Then ' //have not yet reached the last OccList-Item
                            cursor -= 1
                            If cursor < 0 Then
                                FWLimitReached = 1
                                cursor += 2
                            End If

                            Continue Do

                        Else
                            cursor += 1

                            Continue Do
                        End If
                    End If

                    Select Case c.InstStart.CompareTo(ref_datetime)
                        Case Is < 0 '//ref_datetime
                            FWLimitReached = 1

                            ' The last buffered entry is still not after the reference, so this
                            ' series has nothing later and occ stays Nothing.
                            If cursor = OccList.Count - 1 Then
                                Exit Do
                            Else
                                cursor += 1
                            End If


                        Case 0 '//ref_datetime
                            Select Case c.ID.CompareTo(ref_ID)
                                Case Is > 0
                                    occ = c
                                    Exit Do

                                ' Same start with an ID that is not greater counts as already
                                ' passed, the same ordering MyApp.CompareTo uses.
                                Case Else
                                    FWLimitReached = 1

                                    If cursor = OccList.Count - 1 Then
                                        Exit Do
                                    Else
                                        cursor += 1
                                    End If
                            End Select

                        Case Is > 0
                            ' An entry after the reference is accepted only once an earlier one
                            ' has been passed or index 0 is reached; this guarantees it is the
                            ' first one after the reference.
                            If FWLimitReached = 1 Or cursor = 0 Then
                                occ = c
                                Exit Do
                            Else
                                cursor -= 1
                            End If
                    End Select

                Loop While cursor < OccList.Count

                Return occ
            End Function

            ''' <summary>
            ''' Returns the next occurence of this recurrence starting before the 
            ''' passed-in reference dat/time/ID . 
            ''' </summary>
            ''' <param name="ref_datetime"></param>
            ''' <returns>Next Occurrence</returns>
            Private Function NextOccBw(ByVal ref_datetime As Date, ByVal ref_ID As ItemId, ByVal SplitByDays As Boolean, ByVal FindPar As clsFindParam, ByVal FilterPar As clsFilterParam) As MyApp
                ' Mirror of NextOccFW. Example with OccList Mon, Tue, Wed at 09:00, cursor 0 and
                ' reference Tue 12:00: Mon and Tue are earlier, so cursor moves to 2; Wed is
                ' later, so the limit is set and cursor becomes 1; Tue is returned.
                Dim occ As MyApp = Nothing, c As MyApp
                Dim FWLimitReached As Int32 = 0

                ' With ShowFirstRecurringOnly, only the first buffered entry is a candidate, and
                ' only when it lies before the reference, or at the same time with a smaller ID.
                If (Not FilterPar Is Nothing) AndAlso (Not FilterPar.ShowAll) AndAlso _
                FilterPar.ShowRecurring AndAlso FilterPar.ShowFirstRecurringOnly Then

                    c = OccList(0)

                    If Not c.ShowMe(SplitByDays, FindPar, FilterPar) Then
                        Return Nothing
                    Else
                        Select Case c.InstStart.CompareTo(ref_datetime)
                            Case 0 '//ref_datetime
                                If c.ID.CompareTo(ref_ID) < 0 Then
                                    Return c
                                End If

                            Case Is < 0
                                Return c
                        End Select

                        Return Nothing
                    End If
                End If


                Do
                    c = OccList.Item(cursor)
                    If Not c.ShowMe(SplitByDays, FindPar, FilterPar) Then
                        ' A hidden entry met while still walking forward is skipped forward.
                        ' Running past the end switches to the backward phase at Count minus 2,
                        ' skipping the hidden last entry.
                        If FWLimitReached = 0 Then
                            cursor += 1
                            If cursor >= OccList.Count Then
                                FWLimitReached = 1
                                cursor -= 2
                            End If

                            Continue Do
                        Else
                            cursor -= 1
                            Continue Do
                        End If
                    End If

                    Select Case c.InstStart.CompareTo(ref_datetime)
                        Case Is > 0 '//ref_datetime
                            FWLimitReached = 1
                            cursor -= 1
                        Case 0

                            Select Case c.ID.CompareTo(ref_ID)
                                Case Is < 0
                                    occ = c
                                    Exit Do
                                Case Else
                                    FWLimitReached = 1
                                    cursor -= 1
                            End Select

                        Case Is < 0
                            ' An entry before the reference is accepted only after a later one has
                            ' been seen or the end is reached; this makes it the last one before
                            ' the reference.
                            If FWLimitReached = 1 OrElse cursor = OccList.Count - 1 Then
                                occ = c
                                Exit Do
                            Else
                                cursor += 1
                            End If
                    End Select

                Loop While cursor >= 0

                Return occ
            End Function

            ''' <summary>
            ''' Fills buffer with occurrences from first occurrence on. Buffer should
            ''' contain all occurrences up to and beyond RegionEndDate. As long as
            ''' RegionEndDate is within the range of OccList, no actions are taken.
            ''' </summary>
            ''' <param name="RegionEndDate">Date up to the buffer should contain the
            ''' occurrences</param>
            Private Sub AddRAppOccurrencies(ByVal RegionEndDate As Date)
                ' Items that are not recurring have no pattern, so they keep an empty buffer.
                Dim d As Date

                If app.IsRecurring = False Then
                    Exit Sub
                End If

                ' The test is strict, so a request for exactly ValidRegionEnd generates further
                ' occurrences, starting from the last buffered one.
                If ValidRegionEnd > RegionEndDate Then
                    Exit Sub
                End If

                Dim Pattern As AppointmentRecurrence = app.RecurrencePattern
                Dim Exc As RecurrenceException

                '//extend RegionEnd if there are exceptions beyond and these exceptions 
                '// should appear in the list
                For Each Exc In Pattern.Exceptions
                    ' Every exception's original date is pulled into the region, so moved or
                    ' deleted instances are known before the search reaches them.
                    If Exc.OriginalDate > RegionEndDate Then
                        RegionEndDate = Exc.OriginalDate
                    End If
                Next


                Dim LastPattStart, PatStartDate As Date
                Dim PatEndDate As Date
                Dim SaveNoEndDate As Boolean

                Dim Occs As Int32
                ' The pattern object is changed while stepping through occurrences, so its start
                ' date and end setting are saved here and restored at the end; later readers of
                ' RecurrencePattern then see the original values.
                PatStartDate = Pattern.PatternStartDate
                SaveNoEndDate = Pattern.NoEndDate

                Dim NoEndDate As Boolean = Pattern.NoEndDate

                If Not Pattern.NoEndDate Then
                    PatEndDate = Pattern.PatternEndDate
                    Occs = Pattern.Occurrences
                End If


                ' A later call resumes from the RefDate of the last buffered entry, which becomes
                ' the new pattern start; the first call seeds the buffer with the pattern start
                ' itself.
                If OccList.Count > 0 Then
                    LastPattStart = OccList(OccList.Count - 1).RefDate
                    Pattern.PatternStartDate = LastPattStart
                Else
                    LastPattStart = Pattern.PatternStartDate
                    AddOcc(LastPattStart)
                End If


                While True
                    Pattern.Occurrences = 2 ' Occurrences must be set to 2 instead of 1 otherwise the set-method of patternenddate does not have any effect
                    ' With the start set to the last occurrence and two occurrences,
                    ' PatternEndDate reads as the date of the next occurrence.
                    d = Pattern.PatternEndDate

                    ' Once the next date passes the real end date the series is exhausted, so
                    ' ValidRegionEnd becomes MaxValue and every later call returns at once.
                    If Not NoEndDate AndAlso d > PatEndDate Then
                        ValidRegionEnd = Date.MaxValue
                        Exit While
                    End If

                    AddOcc(d)

                    ' One occurrence past the region is always added before stopping, so a forward
                    ' search from inside the region can find its successor.
                    If d > RegionEndDate Then
                        ValidRegionEnd = d
                        Exit While
                    End If

                    ' The next pass steps from the occurrence just found.
                    Pattern.PatternStartDate = d
                End While

                Pattern.PatternStartDate = PatStartDate
                If SaveNoEndDate Then
                    Pattern.NoEndDate = True
                Else
                    Pattern.PatternEndDate = PatEndDate
                End If
            End Sub
            Private Sub AddOcc(ByVal OrigDate As Date)
                ' A deleted exception for OrigDate adds nothing. A changed one supplies its own
                ' start and end through nrStart and nrEnd. Otherwise rStart and rEnd take the
                ' series times for that date.
                Dim Exc, e As RecurrenceException
                Dim start, d As Date, last As Date

                Exc = Nothing

                For Each e In app.RecurrencePattern.Exceptions
                    If e.OriginalDate = OrigDate Then
                        If e.Deleted Then
                            Exit Sub
                        End If
                        Exc = e

                        Exit For
                    End If
                Next

                If Not Exc Is Nothing Then
                    start = MyAppointment.nrStart(Exc.AppointmentItem)
                    last = MyAppointment.nrEnd(Exc.AppointmentItem)
                Else
                    start = MyAppointment.rStart(app, OrigDate)
                    last = MyAppointment.rEnd(app, OrigDate)
                End If

                'erster Eint
                OccList.Add(New MyApp(app, start, start, last, Exc))

                'ev. zweiter Eint
                d = start.Date.AddDays(1)
                ' Adds one continuation per following midnight before the end. Example: Monday
                ' 22:00 to Wednesday 02:00 gives Monday 22:00, Tuesday 00:00 and Wednesday 00:00,
                ' while an occurrence ending exactly at midnight gets no extra entry.
                While d < last
                    OccList.Add(New MyApp(app, d, start, last, Exc))

                    d = d.AddDays(1)
                End While

            End Sub
        End Class


        ''' <summary>
        ''' IsValid False means both lists must be rebuilt from the store. IsSorted False means
        ''' entries were appended to Apps since its last sort.
        ''' </summary>
        Private Shared IsValid As Boolean = False
        Private Shared IsSorted As Boolean = False

        Private Shared Apps As New List(Of MyApp)
        Private Shared RApps As New List(Of MyRApp)

        Shared Sub New()
            ' Bulk store changes empty the cache, and the next query reloads everything.
            AddHandler Pronto.Applications.Outlook.ManyAppointmentsChanged, AddressOf Clear
        End Sub

        ''' <summary>
        ''' Clears the apps and rapps lists as well as set the valid flag to false
        ''' This is called if many appoinmtents change in the outlook store
        ''' </summary>
        ''' <remarks></remarks>
        Public Shared Sub Clear()
            ' The lists are emptied at once, so memory is released before the reload that the next
            ' query triggers.
            Apps.Clear()
            RApps.Clear()
            IsValid = False
            IsSorted = False
        End Sub

        Public Shared Function NextAppointment(ByVal backw As Boolean, ByVal ref_datetime As Date, _
        ByVal ref_app As Appointment, ByVal SplitByDays As Boolean, ByVal FindPar As clsFindParam, ByVal FilterPar As clsFilterParam) As MyApp
            ' The busy sound only plays once the calendar counts as initialised.
            If CalendarReadyInitialised Then Pronto.Audio.BusyBeep_Start(System.Threading.ThreadPriority.Highest, "Progress.wav", False)

            Dim found As MyApp = Nothing

            ValidateLists()

            Dim refID As ItemId = Nothing
            If Not ref_app Is Nothing Then : refID = CType(ref_app, PimItem).ItemId : End If

            ' Single appointments are searched first; NextRApp then lets any nearer recurring
            ' occurrence replace that result.
            If FilterPar.ShowAll Or FilterPar.ShowNonRecurring Then
                found = NextApp(backw, ref_datetime, refID, SplitByDays, FindPar, FilterPar)
            End If

            If FilterPar.ShowAll Or FilterPar.ShowRecurring Then
                NextRApp(backw, ref_datetime, refID, found, SplitByDays, FindPar, FilterPar)
            End If

            If CalendarReadyInitialised Then Pronto.Audio.BusyBeep_Stop(False)

            Return found
        End Function

        '''<summary>searches the SortedApp-List to find a specific app depending on ID and OccStart</summary> 
        Public Shared Function GetObj(ByVal ID As InTheHand.WindowsMobile.PocketOutlook.ItemId, ByVal OccDate As Date, _
        ByVal SplitByDays As Boolean, ByVal FindPar As clsFindParam, ByVal FilterPar As clsFilterParam) As MyApp

            ' Apps is sorted, so the first entry with this ID is the appointment's first-day
            ' entry. If the filter hides it, Nothing is returned without trying its continuations.
            ValidateLists()

            Dim objApp As MyApp
            For Each objApp In Apps
                If objApp.ID.Equals(ID) Then
                    If objApp.ShowMe(SplitByDays, FindPar, FilterPar) Then
                        Return objApp
                    Else
                        Return Nothing
                    End If
                End If
            Next

            For Each objRApp As MyRApp In RApps
                If objRApp.ID.Equals(ID) Then
                    Dim Occ As MyApp = Nothing
                    ' A recurring item resolves to its first visible occurrence from OccDate on,
                    ' and otherwise to its first occurrence when that passes the filter.
                    objRApp.NextOcc(False, OccDate, Nothing, Occ, SplitByDays, FindPar, FilterPar)

                    If Occ Is Nothing Then
                        Occ = objRApp.FirstOcc

                        If Not Occ Is Nothing Then
                            If Not Occ.ShowMe(SplitByDays, FindPar, FilterPar) Then
                                Occ = Nothing
                            End If
                        End If
                    End If

                    Return Occ
                End If
            Next

            Return Nothing
        End Function

        Public Shared Function GetNextAlarmAppointments(ByVal start As Date, ByVal timespan As TimeSpan) As List(Of clsAlarmListItem)
            ' Returns the earliest upcoming reminder plus any others due within timespan of it.
            ' Example: start 08:00, timespan 5 minutes, single alarms 09:00, 09:03 and 10:00, and
            ' a series alarm at 08:30. LMax is 09:00, so series alarms before 09:05 are accepted;
            ' after sorting, 08:30 is first and everything from 08:35 on is removed, leaving only
            ' 08:30.
            ValidateLists()

            Dim List As New List(Of clsAlarmListItem)
            AddAlarmItems(start, List)

            List.Sort()

            Dim LMax As Date
            If List.Count > 0 Then
                LMax = List.Item(0).AlarmDateTime
            Else
                LMax = Date.MaxValue
            End If

            ' The window for recurring alarms is capped at six months after start, so series are
            ' not expanded without limit when no single appointment has an alarm.
            If LMax > start.AddMonths(6) Then
                LMax = start.AddMonths(6)
            End If

            AddAlarmedItemsRec(start, _
                LMax.Add(timespan), List)

            Dim LastPossibleAlarmTime As Date
            Dim i As Integer

            If List.Count > 0 Then
                List.Sort()

                LastPossibleAlarmTime = List(0).AlarmDateTime.Add(timespan)

                ' Index 0 is never removed, so a non-empty list always keeps its earliest alarm.
                For i = List.Count - 1 To 1 Step -1
                    If List(i).AlarmDateTime >= LastPossibleAlarmTime Then
                        List.RemoveAt(i)
                    End If
                Next
            End If

            Return List
        End Function

        '''<summary>First Step of Class selforganizing Datacontainer: Fills both lists, 
        '''flags both lists as "filled" and sets sort-status to "unsorted"</summary>
        Private Shared Sub FillLists()
            ' MyAppointment.check_ReminderOptions runs on each store item before it is cached.
            ' Recurring items are expanded into occurrence buffers at this point, so a full reload
            ' costs more the more series there are.
            Apps.Clear()
            RApps.Clear()

            Dim obj As Appointment

            For Each obj In OL_Session.Appointments.Items
                MyAppointment.check_ReminderOptions(obj)

                If obj.IsRecurring Then : AddRApp(obj) : Else : AddApp(obj) : End If
            Next

            IsValid = True
            IsSorted = False
        End Sub

        '''<summary>Second Step of selforganizing Datacontainer: checks, if lists are valid 
        ''', sorts Applist, does not sort recurring list</summary>
        Private Shared Sub ValidateLists()
            ' Apps is sorted with MyApp.CompareTo, by InstStart and then ID, which the linear
            ' scans in NextApp depend on. RApps stays unsorted because every series is asked in
            ' turn.
            If Not IsValid Then : FillLists() : End If

            If Not IsSorted Then
                Apps.Sort()
                IsSorted = True
            End If
        End Sub

        '''<summary>Third section of selforganizing function</summary>
        Public Shared Sub ON_AppAdded(ByVal app As Appointment)
            ' A new item is handled like a changed one, since removing an ID that is not yet
            ' cached does nothing.
            ON_AppChanged(app)
        End Sub
        '''<summary>Third section of selforganizing function</summary>
        Public Shared Sub ON_AppChanged(ByVal app As Appointment)
            ' When the cache is invalid nothing is patched, because the next ValidateLists reloads
            ' everything. IsSorted is cleared in both cases, since AddApp appends at the end.
            If IsValid And Not app Is Nothing Then
                If app.IsRecurring Then
                    DelRApp(CType(app, PimItem).ItemId)
                    AddRApp(app)
                Else
                    DelApp(CType(app, PimItem).ItemId)
                    AddApp(app)
                End If

                'Update appointment used currently in calendar view

                If Not ShownMyApp Is Nothing AndAlso ShownMyApp.ID.Equals(CType(app, PimItem).ItemId) Then
                    ' The shown entry is looked up again at its old occurrence start.
                    ' ShownDateTime takes OccStart, not InstStart, so a shown continuation day
                    ' moves back to the occurrence's first day. If the entry is now hidden,
                    ' ShownMyApp becomes Nothing and the cursor stays where it was.
                    ShownMyApp = GetObj(CType(app, PimItem).ItemId, ShownOccStart, False, Nothing, MyFilter)
                    If Not ShownMyApp Is Nothing Then
                        ShownDateTime = ShownMyApp.OccStart
                        ShownOccStart = ShownMyApp.OccStart
                    End If
                End If
            End If

            IsSorted = False
        End Sub

        Public Shared Sub ON_AppDeleted(ByVal id As ItemId)
            ' Only the ID is known, so both lists are searched.
            If IsValid And Not id Is Nothing Then
                DelRApp(id)
                DelApp(id)
            End If
        End Sub

        Private Shared Sub AddApp(ByVal app As Appointment)
            ' Same per-day split as MyRApp.AddOcc: one entry at the real start and one
            ' continuation per following midnight before the end. The entries are appended
            ' unsorted.
            Dim fdStart As Date = MyAppointment.nrStart(app), fdEnd As Date = MyAppointment.nrEnd(app)
            Dim fdy As Date

            Apps.Add(New MyApp(app, fdStart, fdStart, fdEnd))

            'Ev. Fortsetzungs-Eintrag(e)
            fdy = fdStart.Date.AddDays(1)
            While fdy < fdEnd
                Apps.Add(New MyApp(app, fdy, fdStart, fdEnd))
                fdy = fdy.AddDays(1)
            End While
        End Sub
        '''<summary>Fourth section of selforganizing function</summary>
        Private Shared Sub DelApp(ByVal ID As InTheHand.WindowsMobile.PocketOutlook.ItemId)
            If IsValid Then
                Dim n As Int32
                n = Apps.Count - 1

                ' Walks backward so that RemoveAt does not shift entries not yet checked; every
                ' per-day entry of the item is removed.
                While n >= 0
                    If Apps.Item(n).ID.Equals(ID) Then
                        Apps.RemoveAt(n)
                    End If
                    n -= 1
                End While
            End If

        End Sub

        ''' <summary>
        ''' Returns the appointment after or before the reference date if the Id differs to 
        ''' the reference ID.  
        ''' </summary>
        ''' <param name="ref_date">Reference date</param>
        ''' <param name="ref_ID">ID of appointment used as reference</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Shared Function NextApp(ByVal backw As Boolean, ByVal ref_date As Date, _
        ByVal ref_ID As InTheHand.WindowsMobile.PocketOutlook.ItemId, ByVal SplitByDays As Boolean, _
        ByVal FindPar As clsFindParam, ByVal FilterPar As clsFilterParam) As MyApp
            ' Linear scan of the sorted Apps. Going backward, it returns the last visible entry
            ' before ref_date, or at ref_date with a smaller ID. Going forward, it returns the
            ' first entry after, or at ref_date with a greater ID. Without ref_ID, an entry
            ' exactly at ref_date matches in either direction.
            Dim objApp As MyApp
            Dim found As MyApp = Nothing


            If backw Then
                Dim n As Int32
                For n = Apps.Count - 1 To 0 Step -1
                    objApp = Apps(n)
                    If objApp.ShowMe(SplitByDays, FindPar, FilterPar) Then
                        Select Case objApp.InstStart.CompareTo(ref_date)
                            Case 0
                                If ref_ID Is Nothing OrElse _
                                objApp.ID.CompareTo(ref_ID) < 0 Then
                                    found = objApp
                                    Exit For
                                End If
                            Case Is < 0
                                found = objApp
                                Exit For
                        End Select
                    End If

                Next n
            Else
                For Each objApp In Apps
                    If objApp.ShowMe(SplitByDays, FindPar, FilterPar) Then
                        Select Case objApp.InstStart.CompareTo(ref_date)
                            Case Is < 0

                            Case 0
                                If ref_ID Is Nothing OrElse _
                                objApp.ID.CompareTo(ref_ID) > 0 Then
                                    found = objApp
                                    Exit For
                                End If

                            Case Is > 0
                                found = objApp
                                Exit For
                        End Select
                    End If
                Next
            End If


            Return found
        End Function


        Private Shared Sub AddAlarmItems(ByVal start As Date, ByRef list As List(Of clsAlarmListItem))
            Dim Occ As MyApp
            For Each Occ In Apps
                ' Continuations and entries without a reminder carry Date.MinValue, so only real
                ' reminders after start get through.
                If Occ.AlarmDateTime > start Then
                    list.Add(New clsAlarmListItem(Occ.AlarmDateTime, Occ.OccStart, Occ.app))
                End If
            Next
        End Sub

        '''<summary> after absolute-range setting of calendar (start-date until end-days)
        '''this function gets all old sheduled (non-recurring) appointments and returns an
        '''arraylist with the IDs of the items which have to be deleted</summary>                      
        Friend Shared Function CheckOldApps(ByVal EndBefore_Date As Date, ByVal filter As clsFilterParam) As ArrayList
            ' Returns the IDs of single appointments that pass the filter and end on a day before
            ' EndBefore_Date. Continuations are skipped, so each appointment appears once.
            ValidateLists()

            Dim objMyApp As MyApp
            Dim AppArrList As New ArrayList

            For Each objMyApp In Apps
                If objMyApp.IsContinuation() Then : Continue For : End If

                If objMyApp.OccEnd.Date >= EndBefore_Date Then Continue For

                If Not objMyApp.ShowMe(False, Nothing, filter) Then
                    Continue For
                End If


                AppArrList.Add(objMyApp.ID)
            Next objMyApp

            Return AppArrList
        End Function

        Friend Shared Function GetApps(ByVal StartOnOrAfter_Date As Date, ByVal StartBefore_Date As Date, ByVal filter As clsFilterParam) As ArrayList
            ' Returns appointment objects, not IDs, for first-day entries whose start date lies in
            ' the half-open range from StartOnOrAfter_Date to StartBefore_Date.
            ValidateLists()

            Dim AppArrList As New ArrayList

            For Each objMyApp As MyApp In Apps
                If objMyApp.IsContinuation() Then : Continue For : End If

                If objMyApp.OccStart.Date < StartOnOrAfter_Date Then Continue For

                If objMyApp.OccStart.Date >= StartBefore_Date Then Continue For

                If Not objMyApp.ShowMe(False, Nothing, filter) Then
                    Continue For
                End If

                AppArrList.Add(objMyApp.app)
            Next objMyApp

            Return AppArrList
        End Function


        '''<summary>Returns number of non-recurring Calendar-Items</summary>
        Friend Shared Function GetAppCount() As Int32
            ' Counts appointments, not per-day entries, by skipping continuations.
            ValidateLists()

            Dim objMyApp As MyApp
            Dim AppCnt As Int32 = 0

            For Each objMyApp In Apps
                If objMyApp.IsContinuation() Then : Continue For : End If

                AppCnt += 1
            Next objMyApp

            Return AppCnt

        End Function

        Friend Shared Sub DeleteApps(ByVal IDs As ArrayList, ByRef AppCnt As Int32, ByRef SerCnt As Int32)
            ' The cache is dropped before deleting, so the next query reloads from the store. IDs
            ' that no longer resolve are skipped without being counted; SerCnt counts series and
            ' AppCnt single items.
            If IDs.Count <= 0 Then Exit Sub

            Dim ID As InTheHand.WindowsMobile.PocketOutlook.ItemId
            Dim app As Appointment

            IsValid = False
            Apps.Clear()
            RApps.Clear()
            AppCnt = 0
            SerCnt = 0

            For Each ID In IDs
                app = GetApp(ID)

                If Not app Is Nothing Then

                    If app.IsRecurring Then : SerCnt += 1
                    Else : AppCnt += 1
                    End If

                    app.Delete()
                End If
            Next
        End Sub

#Region " ++++++++++++++    R E C U R R I N G    R E S O U R C E S    ++++++++++++++  "


        Private Shared Sub AddRApp(ByVal app As Appointment)
            ' Building a MyRApp generates its occurrence buffer at once.
            RApps.Add(New MyRApp(app))
        End Sub

        Private Shared Sub DelRApp(ByVal ID As InTheHand.WindowsMobile.PocketOutlook.ItemId)
            Dim rapp As MyRApp

            ' Leaves after the first match. Continuing a For Each over a List after Remove would
            ' throw InvalidOperationException.
            For Each rapp In RApps
                If rapp.ID.Equals(ID) Then
                    RApps.Remove(rapp)
                    Exit For
                End If
            Next

        End Sub


        Private Shared Sub NextRApp(ByVal backw As Boolean, ByVal ref_datetime As Date, ByVal ref_ID As ItemId, _
        ByRef found As MyApp, ByVal SplitByDays As Boolean, ByVal FindPar As clsFindParam, ByVal FilterPar As clsFilterParam)

            ' Each series may replace found through ByRef, so after the loop found holds the
            ' nearest entry over all single appointments and series.
            For Each objRApp As MyRApp In RApps
                objRApp.NextOcc(backw, ref_datetime, ref_ID, found, SplitByDays, FindPar, FilterPar)
            Next
        End Sub

        Private Shared Sub AddAlarmedItemsRec(ByVal start As Date, ByVal last As Date, ByRef list As List(Of clsAlarmListItem))
            ' Each series adds at most its next alarm that lies before last.
            For Each objRApp As MyRApp In RApps
                objRApp.AddAlarmedItem(start, last, list)
            Next
        End Sub

        '''<summary> at delete calendar-resources this function checks, if recurring resources
        '''are expired and fills a list with the IDs of the recurring resources which should  
        '''be deleted (at a range of calendar-settings until-option)</summary>
        Friend Shared Function CheckOldRApps(ByVal EndBefore_Date As Date, ByVal filter As clsFilterParam) As ArrayList
            ' A series ID is listed only when CheckIfOld finds all of its occurrences expired.
            ValidateLists()

            Dim AppArrList As New ArrayList

            For Each objRApp As MyRApp In RApps
                If objRApp.CheckIfOld(EndBefore_Date, filter) Then : AppArrList.Add(objRApp.ID) : End If
            Next

            Return AppArrList
        End Function

        ''' <summary>
        ''' Only each series' first occurrence is tested against the date range and the filter, so a
        ''' series is listed by the date it begins.
        ''' </summary>
        Friend Shared Function GetRApps(ByVal StartOnOrAfter_Date As Date, ByVal StartBefore_Date As Date, ByVal filter As clsFilterParam) As ArrayList
            Dim app As MyApp
            Dim AppArrList As New ArrayList
            ValidateLists()

            For Each objRApp As MyRApp In RApps
                app = objRApp.FirstOcc

                If app IsNot Nothing Then

                    If app.IsContinuation Then : Continue For : End If

                    If app.OccStart.Date < StartOnOrAfter_Date Then Continue For

                    If app.OccStart.Date >= StartBefore_Date Then Continue For

                    If Not app.ShowMe(False, Nothing, filter) Then Continue For

                    AppArrList.Add(app.app)
                End If
            Next

            Return AppArrList
        End Function

        Friend Shared Function GetRAppCount() As Int32
            Dim AppCnt As Int32

            ' Counts series, not occurrences.
            ValidateLists()

            AppCnt = RApps.Count

            Return AppCnt
        End Function

#End Region

    End Class


    ''' <summary>
    ''' One entry in the day view: a single appointment, one occurrence of a series, or one further
    ''' day of either. InstStart is where the entry is placed, OccStart and OccEnd span the whole
    ''' occurrence, and exception is set when a recurrence exception changes this occurrence.
    ''' </summary>
    Public Class MyApp
        Implements IComparable

        Public ReadOnly app As Appointment

        '//InstanceStart, OccurrecnceStart and end are identical
        '// unless the app covers more than on day
        Public ReadOnly InstStart As Date

        'The orignal date on which the occurence starts
        'if there is a corresponding exception the date can differ
        Public ReadOnly OccStart As Date
        Public ReadOnly OccEnd As Date

        ''' <summary>
        ''' Date.MinValue when there is no reminder or the entry is a continuation.
        ''' </summary>
        Public ReadOnly AlarmDateTime As Date

        Public ReadOnly ID As InTheHand.WindowsMobile.PocketOutlook.ItemId
        Public exception As RecurrenceException
        ''' <summary>
        ''' Starts as False.
        ''' </summary>
        Public IsMarked As Boolean

        'Returns the definite date of the apps occurrence. if an exception is set then
        'its original date is returned instead of the OccStart date
        Public Function RefDate() As Date
            If exception Is Nothing Then
                Return OccStart.Date
            Else
                Return exception.OriginalDate
            End If
        End Function

        ''' <summary>
        ''' True for every entry after an occurrence's first day.
        ''' </summary>
        Public Function IsContinuation() As Boolean
            'Spanned multiple days
            Return Not (InstStart.CompareTo(OccStart) = 0)
        End Function

        ''' <summary>
        ''' True only for occurrences of a series that a recurrence exception has changed.
        ''' </summary>
        Public Function IsException() As Boolean
            Return app.IsRecurring AndAlso Not exception Is Nothing
        End Function
        Public Function IsRecurring() As Boolean
            Return app.IsRecurring
        End Function

        Public Function ShowMe(ByVal SplitByDays As Boolean, ByVal FindPar As clsFindParam, ByVal FilterPar As clsFilterParam) As Boolean
            ' Continuations are hidden unless days are split.
            If Not SplitByDays And IsContinuation() Then
                Return False
            End If

            Dim app As Appointment

            ' A changed occurrence is searched and filtered by its own subject and location, not
            ' the series'.
            If Me.IsException Then
                app = exception.AppointmentItem
            Else
                app = Me.app
            End If


            If FindPar IsNot Nothing Then
                ' Case-insensitive substring search. It passes if the text occurs in the subject
                ' with InSubject set, or in the location with InLocation set.
                If Not (FindPar.InSubject AndAlso app.Subject.ToLower.IndexOf(FindPar.SearchFor.ToLower) >= 0) Then
                    If Not (FindPar.InLocation AndAlso app.Location.ToLower.IndexOf(FindPar.SearchFor.ToLower) >= 0) Then
                        Return False
                    End If
                End If
            End If

            ' The remaining visibility rules belong to the filter object itself.
            If FilterPar IsNot Nothing AndAlso Not FilterPar.ShowThisMyApp(Me) Then Return False

            Return True
        End Function

        Friend Sub New(ByVal app As Appointment, ByVal InstanceStart As Date, _
        ByVal OccurrenceStart As Date, ByVal OccurrenceEnd As Date, _
        Optional ByVal exc As RecurrenceException = Nothing)

            Me.app = app
            InstStart = InstanceStart
            OccStart = OccurrenceStart
            OccEnd = OccurrenceEnd
            ID = CType(app, PimItem).ItemId
            IsMarked = False
            exception = exc

            If app.IsRecurring Then

            ElseIf app.ReminderSet Then
                AlarmDateTime = OccStart.AddMinutes(-1 * app.ReminderMinutesBeforeStart)
            End If

            ' GetAlarmDateTime sets the final alarm value.
            AlarmDateTime = GetAlarmDateTime()
        End Sub

        Private Function GetAlarmDateTime() As Date
            ' Example: an occurrence at 10:00 with ReminderMinutesBeforeStart 15 alarms at 09:45.
            ' A changed occurrence uses its exception's reminder settings, even when the series
            ' has none.
            If IsContinuation() Then
                Return Date.MinValue

            ElseIf IsException() Then
                If exception.AppointmentItem.ReminderSet Then
                    Return OccStart.AddMinutes(-1 * exception.AppointmentItem.ReminderMinutesBeforeStart)
                Else
                    Return Date.MinValue
                End If

            ElseIf app.ReminderSet Then
                Return OccStart.AddMinutes(-1 * app.ReminderMinutesBeforeStart)
            End If

            Return Date.MinValue
        End Function


        ''' <summary>
        ''' Orders by InstStart and then ID, the order Apps.Sort and the ref_ID tie-breaks rely on.
        ''' Objects of another type always compare as smaller.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Int32 Implements IComparable.CompareTo
            If TypeOf obj Is MyApp Then
                Dim Candidat As MyApp = CType(obj, MyApp)
                Dim n As Int32

                n = Me.InstStart.CompareTo(Candidat.InstStart)
                If n = 0 Then
                    n = Me.ID.CompareTo(Candidat.ID)
                End If

                Return n

            Else
                Return 1
            End If

        End Function
        ''' <summary>
        ''' Same ordering against a bare start time and ID, with no MyApp needed.
        ''' </summary>
        Public Function CompareTo(ByVal start As Date, ByVal ID As ItemId) As Int32
            Dim n As Int32 = Me.InstStart.CompareTo(start)

            If n = 0 Then
                Return Me.ID.CompareTo(ID)
            Else
                Return n
            End If
        End Function


    End Class
    ''' <summary>
    ''' One pending reminder. StartDateTime is the occurrence start, which GetSubject uses to find a
    ''' changed occurrence.
    ''' </summary>
    Public Class clsAlarmListItem
        Implements IComparable

        Public AlarmDateTime As Date
        Public StartDateTime As Date
        Public appointment As Appointment


        Public Sub New(ByVal AlarmDateTime As Date, ByVal StartDateTime As Date, ByVal app As Appointment)
            Me.AlarmDateTime = AlarmDateTime
            Me.StartDateTime = StartDateTime
            appointment = app
        End Sub

        ''' <summary>
        ''' Sorts only by alarm time; items with equal alarms keep no defined order.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            If TypeOf obj Is clsAlarmListItem Then
                Dim Temp As clsAlarmListItem = CType(obj, clsAlarmListItem)

                Return Me.AlarmDateTime.CompareTo(Temp.AlarmDateTime)
            Else
                Return 1
            End If
        End Function

        Public Function GetSubject() As String
            Dim result As String = appointment.Subject

            ' A changed occurrence whose start equals StartDateTime shows the exception's subject;
            ' otherwise the series subject is returned.
            If appointment.IsRecurring Then
                For Each exc As RecurrenceException In appointment.RecurrencePattern.Exceptions
                    If Not exc.Deleted Then

                        If exc.AppointmentItem.Start.Equals(StartDateTime) Then

                            result = exc.AppointmentItem.Subject

                            Exit For

                        End If
                    End If
                Next
            End If

            Return result
        End Function
    End Class

End Module
