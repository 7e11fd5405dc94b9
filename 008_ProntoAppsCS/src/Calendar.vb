' Runs a calendar form that is driven by speech and a text line. Menu handlers move a shown
' position, a date and time plus an optional appointment occurrence held in mCalendar, and each
' move ends by refreshing the text boxes and queueing "ShownData" for speech. Dialogs report back
' through done handlers that set FlagIsReactivate, so the following Activated event does not
' announce the form title again. Changes in the appointment store arrive as PIM events, are
' buffered, and are processed together one second after the last one, followed by an alarm
' rebuild. Alarms are scheduled one hour ahead from LastSignaledAlarmTime, which is kept in
' Calendar.xml so that alarms already signaled are not scheduled again.
Imports InTheHand.WindowsMobile
Imports InTheHand.WindowsMobile.PocketOutlook

Public Class Calendar

#Region "Strings"

    ''' <summary>
    ''' Pairs a store item id with the kind of change. CompareTo orders by id first and then by
    ''' type, so sorting places all events for one item next to each other. PimEventTimer_Tick
    ''' relies on that order to keep only the first event for each id.
    ''' </summary>
    Private Class PimEventData
        Implements IComparable

        ''' <summary>
        ''' Not read-only, because PimEventTimer_Tick marks duplicate events as notused in place.
        ''' </summary>
        Public type As PIMEventType
        Public id As ItemId
        Public Sub New(ByVal id As ItemId, ByVal type As PIMEventType)
            Me.type = type
            Me.id = id
        End Sub

        Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
            Dim ObjData As PimEventData = DirectCast(obj, PimEventData)
            Dim Cp As Integer

            ' Example: (A, changed) and (A, deleted) sort with deleted first, because PIMEventType
            ' declares deleted=0, added=1, changed=2, so the deletion is the event that survives
            ' deduplication.
            Cp = id.CompareTo(ObjData.id)
            If Cp = 0 Then
                Cp = type.CompareTo(ObjData.type)
            End If

            Return Cp
        End Function
    End Class


    ''' <summary>
    ''' These English texts are defaults only. MyNew runs FormReader.LocalizeStrings, which fills
    ''' the fields from Calendar.xml. Placeholders such as _APP_, _SER_ and _FILE_ are substituted
    ''' with String.Replace by the code that speaks the message.
    ''' </summary>
    Friend Class Calendar_Strings
        Public SetToDefaults As String = "set to defaults"
        Public SettingsSaved As String = "settings saved"
        Public Canceled As String = "canceled"
        Public Err_NoAppSelected As String = "no appointment selected"
        Public DeleteApp As String = "Delete appointment?"
        Public DeleteSeries As String = "Delete series?"
        Public AppDeleted As String = "Appointment deleted."
        Public Err_AppCouldNotBeDeleted As String = "Appointment could not be deleted."
        Public NoFurtherItemFound As String = "no further item found!"
        Public Sp_Calendar As String = "calendar"
        Public MB_AppointmentCouldNotBeSaved As String = "Appointment could not be saved."
        Public err_InvalidDate As String = "invalid date"
        Public Msg_Delete_APP_AppointmentsAnd_SER_SeriesOlderThan_DATE_ As String = "Delete _APP_ appointments and _SER_ series older than _DATE_?"
        Public Msg_Export_APP_AppointmentsAnd_SER_SeriesToFile_FILE_ As String = "Export _APP_ appointments and _SER_ series to file _FILE_?"
        Public Msg_OverwriteFile_FILE_With_APP_AppointmentsAnd_SER_Series As String = "Overwrite file _FILE_ with _APP_ appointments and _SER_ series?"
        Public Msg_Delete_DAPP_AppsAnd_DSER_SerAndImport_IAPP_AppsAnd_ISER_Ser As String = "Delete _DAPP_ appointments and _DSER_series and import _IAPP_ appointments and _ISER_ series?"
        Public Msg_Import_IAPP_AppsAnd_ISER_Ser As String = "Import _IAPP_ appointments and _ISER_ series?"
        Public Msg_Importing As String = "importing..."
        Public Msg_Exporting As String = "exporting..."
        Public Msg_CleaningUp As String = "cleaning up..."
        ''' <summary>
        ''' The done handlers replace _APP_ and _SER_ with counts. For example, AppCnt 3 and SerCnt
        ''' 1 give "3 appointments and 1 series deleted."
        ''' </summary>
        Public _APP_AppointmentsAnd_SER_SeriesDeleted As String = "_APP_ appointments and _SER_ series deleted."
        Public _APP_AppointmentsAnd_SER_SeriesExported As String = "_APP_ appointments and _SER_ series exported."
        Public _APP_AppointmentsAnd_SER_SeriesImported As String = "_APP_ appointments and _SER_ series imported."
        Public err_ExportToFile_FILE_failed As String = "Export to file _FILE_ failed!"
        Public err_FileNotFound As String = "File not found!"
        Public err_XMLError As String = "XML-error"
        Public CategoriesSaved As String = "categories saved"
        Public err_InvalidDateForJump As String = "Invalid date. Please enter a valid date between 1.1.1900 and 31.12.2200"

    End Class

#End Region


    ''' <summary>
    ''' Per-user values read by FormReader.ReadUserData in MyNew and written back to Calendar.xml by
    ''' save. The last signaled alarm time is stored as text and parsed in GetLastSignaledAlarmTime.
    ''' </summary>
    Friend Class CalendarUserSettings
        ''' <summary>
        ''' Text form of Calendar.LastSignaledAlarmTime. If parsing it fails, the current local time
        ''' is used instead.
        ''' </summary>
        Public LastSignaledAlarmTime As String = ""
        Public MyCategories As String = ""

        ''' <summary>
        ''' The categories are held as a single string and converted to a list through CategoryMngm
        ''' on each call.
        ''' </summary>
        Friend Function GetCategoryList() As ArrayList
            Return CategoryMngm.GetCategoryList(MyCategories)
        End Function

        ''' <summary>
        ''' Saving writes the whole settings object, so the current LastSignaledAlarmTime text is
        ''' persisted with the categories.
        ''' </summary>
        Friend Sub SaveCategoryList(ByVal ar As ArrayList)
            MyCategories = CategoryMngm.GetCategoryString(ar)
            save()
        End Sub

        Friend Sub save()
            Pronto.FormReader.WriteUserData(Me, "Calendar.xml", "")
        End Sub

    End Class

    ''' <summary>
    ''' These shared fields are assigned in MyNew. They are Shared so other forms can reach the
    ''' strings, the settings and the category dialogs through Calendar.
    ''' </summary>
    Friend Shared frmCategoryMngm As CategoryMngm
    Friend Shared frmCategoryList As CategoryList
    Friend Shared strings As Calendar_Strings
    Friend Shared sett As CalendarUserSettings

    ''' <summary>
    ''' Queue of texts waiting to be spoken. FormReader_ON_SpeechOut drains it and expands the
    ''' markers "ShownData" and "CalendarMessage".
    ''' </summary>
    Private SpeakList As ArrayList
    ''' <summary>
    ''' Set by dialog done handlers so that the next Activated event skips the title announcement.
    ''' Activated resets it.
    ''' </summary>
    Private FlagIsReactivate As Boolean = False
    ''' <summary>
    ''' Holds the last confirmed search parameters, so Find again repeats the search in the same
    ''' direction.
    ''' </summary>
    Private FindPar As clsFindParam
    Private WithEvents PimEventTimer As Timer
    ''' <summary>
    ''' Buffer filled by the Pim_Item* handlers and emptied by PimEventTimer_Tick.
    ''' </summary>
    Private PimEventDataList As New List(Of PimEventData)
    Private WithEvents Asynch_Timer As Timer
    ''' <summary>
    ''' Latest alarm time already handed to the reminder. update_Alarms schedules only alarms after
    ''' it.
    ''' </summary>
    Private LastSignaledAlarmTime As DateTime

#Region "inits"

    Private WithEvents FormReader As Pronto.FormReader
    Private WithEvents AppManager As Pronto.AppManager
    Private WithEvents frmEdit As EditAppointment
    Private WithEvents AlarmReminder As AlarmReminder
    Private WithEvents View As ShownParameters
    Private WithEvents frmInputDate As JumpToDate
    Private WithEvents frmReminderSettings As ReminderSettings
    Private WithEvents frmFind As Find
    Private WithEvents frmFilter As Filter
    Private WithEvents frmCleanup As CleanUp
    Private WithEvents frmExport As Export
    Private WithEvents frmImport As Import
    Private WithEvents frmEditElOrSer As EditElementOrSeries
    Private WithEvents frmDeleteElOrSer As DeleteElementOrSeries

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        MyNew()
    End Sub

    ''' <summary>
    ''' The order matters here. strings and sett must exist before FormReader localizes and loads
    ''' into them. The filter is read before mCalendar.prepare. GetLastSignaledAlarmTime runs after
    ''' ReadUserData because it parses the loaded text. AlarmReminder is created before alarms are
    ''' built, since update_Alarms calls it. The alarm build is deferred by a one-second timer.
    ''' CalendarReadyInitialised is set last.
    ''' </summary>
    Private Sub MyNew()
        strings = New Calendar_Strings
        sett = New CalendarUserSettings
        SpeakList = New ArrayList
        FindPar = New clsFindParam

        ' The filter is persisted in Calendar.xml under the Calendar_Filter section and loaded
        ' before the calendar is prepared.
        mCalendar.MyFilter = New clsFilterParam("Calendar.xml", "Calendar_Filter")
        mCalendar.MyFilter.ReadFromXML()

        mCalendar.prepare()

        PIM_Events_init()

        AppManager = New Pronto.AppManager(Me)
        AppManager.AddMenuItem("Calendar k+B9B7B8", Pronto.AppManager.MenuSection.OtherApps, 1000)

        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Calendar.xml", Nothing)
            .LocalizeStrings(strings, "Calendar.xml", "")
            .ReadUserData(sett, "Calendar.xml", "")
        End With

        View = New ShownParameters
        frmEditElOrSer = New EditElementOrSeries
        frmDeleteElOrSer = New DeleteElementOrSeries
        frmFilter = New Filter
        frmCleanup = New CleanUp
        frmExport = New Export
        frmImport = New Import
        frmCategoryMngm = New CategoryMngm
        frmCategoryList = New CategoryList

        ' Loads the stored time and then clamps it to at most one day back, so the first alarm
        ' build does not start from a very old time.
        GetLastSignaledAlarmTime()
        CheckLastSignaledAlarmTime()
        AlarmReminder = New AlarmReminder
        update_Alarms_async()

        mCalendar.CalendarReadyInitialised = True
    End Sub


#End Region

#Region "View"

    ''' <summary>
    ''' When a dialog has just closed, the flag makes this skip the title. Otherwise
    ''' "CalendarMessage" queues Me.Text. In both cases the display is refreshed.
    ''' </summary>
    Private Sub AppCalendar_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Kommt unter anderem auch über stdialogs

        If FlagIsReactivate Then
            FlagIsReactivate = False
        Else
            speak("CalendarMessage")
        End If

        show_act_appointment()
    End Sub

    ''' <summary>
    ''' Jumps to the first appointment of today. The flag is cleared so that the Activated event
    ''' raised by Show or BringToFront announces the title.
    ''' </summary>
    Private Sub ShowMe()
        Call Me.jump_to(Pronto.DateTime.GetLocalTime.Date, True)

        FlagIsReactivate = False

        If Visible = False Then
            Me.Show()
        End If
        Me.BringToFront()
    End Sub

#End Region

#Region "Menu - Handler"

    Private Sub MI_NewAppointment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NewAppointment.Click
        show_edit(Nothing)
    End Sub

    Private Sub MI_OpenAppointment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_OpenAppointment.Click
        show_edit_or_new()
    End Sub

    Private Sub MI_DeleteAppointment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_DeleteAppointment.Click
        ask_del()
    End Sub

    Private Sub MI_Find_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Find.Click
        DoFind()
    End Sub

    Private Sub MI_FindAgain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_FindAgain.Click
        DoFindAgain()
    End Sub

    Private Sub MI_Now_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Now.Click
        ' With FirstAppOfDay False, jump_to goes to the current time through JumpToTime rather
        ' than to the first appointment of the day.
        jump_to(Pronto.DateTime.GetLocalTime, False)
    End Sub

    Private Sub MenuNavToday_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Today.Click
        Call jump_to(Pronto.DateTime.GetLocalTime.Date, True)
    End Sub


    Private Sub MenuNavJump_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_JumpTo.Click
        ' Opens the date dialog with the shown day as its default. The result comes back in
        ' frmInputDate_done.
        show_inputDate(ShownDateTime.Date)
    End Sub

    Private Sub MI_NavAppFw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavAppFw.Click
        next_appointment()
    End Sub

    Private Sub MI_NavAppBk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavAppBk.Click
        prev_appointment()
    End Sub

    Private Sub MI_NavAppAct_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavAppAct.Click
        ' Focuses the form first and then the text box, then reads the shown data again.
        Me.Focus()
        TB_Calendar.Focus()
        speak("ShownData")
    End Sub

    Private Sub MI_NavDayFw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavDayFw.Click
        jump_days(1)
    End Sub

    Private Sub MI_NavDayBk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavDayBk.Click
        jump_days(-1)
    End Sub

    Private Sub MI_NavWeekFw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavWeekFw.Click
        jump_days(7)
    End Sub

    Private Sub MI_NavWeekBk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavWeekBk.Click
        jump_days(-7)
    End Sub

    Private Sub MI_NavMonthFw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavMonthFw.Click
        jump_month(1)
    End Sub

    Private Sub MI_NavMonthBk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavMonthBk.Click
        jump_month(-1)
    End Sub

    ''' <summary>
    ''' Half a year and a whole year are expressed as month jumps of 6 and 12.
    ''' </summary>
    Private Sub MI_NavHYFw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavHY_Fw.Click
        jump_month(6)
    End Sub

    Private Sub MI_NavHYBk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavHY_Bk.Click
        jump_month(-6)
    End Sub

    Private Sub MI_NavYearFw_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavYearFw.Click
        jump_month(12)
    End Sub

    Private Sub MI_NavYearBk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_NavYearBk.Click
        jump_month(-12)
    End Sub

    Private Sub MI_Filter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Filter.Click
        frmFilter.Show(mCalendar.MyFilter)
    End Sub

    Private Sub MI_ViewAppBrl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ViewAppBrl.Click
        View.init(ShownParameters.enListType.Appointments_braille)
        View.Show()
    End Sub

    Private Sub MI_ViewAppSpeech_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ViewAppSpeech.Click
        View.init(ShownParameters.enListType.Appointments_speech)
        View.Show()
    End Sub

    Private Sub MI_ViewDateBrl_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ViewDateBrl.Click
        View.init(ShownParameters.enListType.Date_braille)
        View.Show()
    End Sub

    Private Sub MI_ViewDateSpeech_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ViewDateSpeech.Click
        View.init(ShownParameters.enListType.Date_speech)
        View.Show()
    End Sub

    Private Sub MI_ViewSetDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ViewSetToDefaults.Click
        ' ShowAll is written to XML only when it actually changes. The empty Then branch covers
        ' the case where it is already set.
        If mCalendar.MyFilter.ShowAll Then
        Else
            mCalendar.MyFilter.ShowAll = True
            mCalendar.MyFilter.SaveToXML()
        End If

        View.SetAllToDefaults()
        speak(strings.SetToDefaults)
        show_act_appointment()
    End Sub

    Private Sub MI_ReminderSett_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ReminderSettings.Click
        show_remindersett()
    End Sub

    Private Sub MI_CleanUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_CleanUp.Click
        frmCleanup.Show()
    End Sub

    Private Sub MI_Categories_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Categories.Click
        ' The callback receives the dialog result and speaks the outcome in frmCategoryMngm_done.
        frmCategoryMngm.Show(AddressOf frmCategoryMngm_done)
    End Sub


    Private Sub MI_Export_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Export.Click
        frmExport.Show()
    End Sub

    Private Sub MI_Import_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_Import.Click
        frmImport.Show()
    End Sub

    Private Sub DoFind()
        ' The Find dialog is created on first use and reused afterwards, so its last entries stay
        ' available.
        If frmFind Is Nothing Then frmFind = New Find
        frmFind.Show(FindPar)
    End Sub

    Private Sub DoFindAgain()
        ' Repeats the last search with the stored FindPar, including its direction flag, and
        ' speaks the current position whether or not a match was found.
        If Me.find(FindPar) = False Then
            speak(strings.NoFurtherItemFound)
        End If

        show_act_appointment()
        speak("ShownData")
    End Sub


#End Region

#Region "signaled Alarms Time"

    Private Sub GetLastSignaledAlarmTime()
        Try
            ' If parsing fails, the exception is caught and the current local time is used.
            LastSignaledAlarmTime = DateTime.Parse(sett.LastSignaledAlarmTime)
        Catch ex As Exception
            LastSignaledAlarmTime = Pronto.DateTime.GetLocalTime
        End Try
    End Sub

    ''' <summary>
    ''' Keeps LastSignaledAlarmTime inside a sane window. If it is more than one day old, or more
    ''' than ten minutes in the future, it is reset to exactly one day before now. Example: now is
    ''' 12:00 on day 10 and the stored time is 09:00 on day 8. 09:00 on day 9 is before now, so the
    ''' stored time becomes 12:00 on day 9.
    ''' </summary>
    Private Sub CheckLastSignaledAlarmTime()
        Dim Now As DateTime = Pronto.DateTime.GetLocalTime

        If LastSignaledAlarmTime.AddDays(1).CompareTo(Now) < 0 Then
            LastSignaledAlarmTime = Now.AddDays(-1)
        ElseIf Now.AddMinutes(10).CompareTo(LastSignaledAlarmTime) < 0 Then
            LastSignaledAlarmTime = Now.AddDays(-1)
        End If
    End Sub

    Private Sub SaveLastSignaledAlarmTime()
        ' DateTime.ToString uses the current culture, and GetLastSignaledAlarmTime parses it back
        ' with DateTime.Parse.
        sett.LastSignaledAlarmTime = LastSignaledAlarmTime.ToString
        sett.save()
    End Sub

#End Region

    ''' <summary>
    ''' A recurring item first asks whether to delete this occurrence or the series. A single item
    ''' gets a yes/no box with the default on the second button. Both paths finish in a done
    ''' callback that performs the deletion.
    ''' </summary>
    Private Sub ask_del()
        Dim CurrentApp As MyApp = ShownMyApp

        If CurrentApp Is Nothing Then
            Call speak(strings.Err_NoAppSelected)
        Else
            If CurrentApp.IsRecurring Then
                frmDeleteElOrSer.Show(AddressOf DlgDeleteElementOrSeries_Done, CurrentApp)
            Else
                Pronto.StandardDialogs.MsgBox.Show(strings.DeleteApp, Pronto.StandardDialogs.MsgBox.enButtons.bt_YesNo, Pronto.StandardDialogs.MsgBox.enDefaultBt.Second, AddressOf AskDel_done)
            End If
        End If
    End Sub

    Private Sub next_appointment()

        ' The first argument of nextApp is the backwards flag, as find shows by passing
        ' FindPar.backw. On failure a ding sounds and the position is kept, and the shown data is
        ' spoken in either case.
        If nextApp(False, Nothing, MyFilter) Then
            show_act_appointment()
        Else
            Pronto.Audio.beep(Pronto.Audio.enBeep.ding, False)
        End If

        speak("ShownData")
    End Sub

    Private Sub prev_appointment()
        If nextApp(True, Nothing, MyFilter) Then
            show_act_appointment()
        Else
            Pronto.Audio.beep(Pronto.Audio.enBeep.ding, False)
        End If
        speak("ShownData")
    End Sub


    ''' <summary>
    ''' Every navigation helper follows the same pattern: move the position in mCalendar, redraw the
    ''' text boxes, then queue the shown data for speech.
    ''' </summary>
    Private Sub jump_days(ByVal n As Integer)
        JumpDays(n)
        show_act_appointment()
        speak("ShownData")
    End Sub

    Private Sub jump_month(ByVal n As Integer)
        JumpMonth(n)
        show_act_appointment()
        speak("ShownData")
    End Sub

    ''' <summary>
    ''' With FirstAppOfDay True, JumpTo goes to the given day. With False, JumpToTime goes to the
    ''' exact time.
    ''' </summary>
    Private Sub jump_to(ByVal NewDate As DateTime, Optional ByVal FirstAppOfDay As Boolean = True)
        If FirstAppOfDay Then
            JumpTo(NewDate)
        Else
            JumpToTime(NewDate)
        End If
        show_act_appointment()
        speak("ShownData")
    End Sub


    Private Sub show_act_appointment()
        ' The text line comes from View.BrlString for the shown time and appointment. The count
        ' box shows the number of items in the store, without the filter applied.
        TB_Calendar.Text = View.BrlString(mCalendar.ShownDateTime, mCalendar.ShownMyApp)
        Me.Focus()
        TB_Calendar.Focus()
        TB_AppointmentCount.Text = mCalendar.OL_Session.Appointments.Items.Count.ToString
        TB_ShownDate.Text = Pronto.DateTime.Date2Str(mCalendar.ShownDateTime)

    End Sub

    Private Sub show_edit_or_new()
        show_edit(ShownMyApp)
    End Sub

    ''' <summary>
    ''' Nothing opens an empty editor for a new appointment. A recurring item first asks whether to
    ''' edit the occurrence or the series. A single item is edited directly, with the EditException
    ''' flag False.
    ''' </summary>
    Private Sub show_edit(ByVal AppToEdit As mCalendar.MyApp)
        If frmEdit Is Nothing Then frmEdit = New EditAppointment()

        If AppToEdit Is Nothing Then
            frmEdit.Show(Nothing, Nothing, False)  ' neuer Termin
        ElseIf AppToEdit.IsRecurring Then
            frmEditElOrSer.Show(AddressOf DlgEditElementOrSeries_Done, AppToEdit)
        Else
            frmEdit.Show(AppToEdit.app, AppToEdit, False)
        End If

    End Sub

    Private Sub show_remindersett()
        If frmReminderSettings Is Nothing Then frmReminderSettings = New ReminderSettings
        frmReminderSettings.Show(AlarmReminder.sett)
    End Sub

    Private Sub show_inputDate(ByVal defaultDate As DateTime)
        If frmInputDate Is Nothing Then frmInputDate = New JumpToDate
        frmInputDate.Show(defaultDate)
    End Sub

    ''' <summary>
    ''' Only queues the text. FormReader.GotInfo starts the output, which is assembled in
    ''' FormReader_ON_SpeechOut from everything queued so far.
    ''' </summary>
    Private Sub speak(ByVal txt As String)
        SpeakList.Add(txt)
        FormReader.GotInfo()
    End Sub


#Region "Finden"

    Private Function find(ByVal FindPar As clsFindParam) As Boolean
        ' A search uses the same stepping as next and previous, with the find parameters and the
        ' current filter passed to nextApp.
        Return nextApp(FindPar.backw, FindPar, MyFilter)
    End Function

#End Region

#Region "Done-Eventhandler"

    ''' <summary>
    ''' Saves the editor's result and then positions the view on the saved item. There are three
    ''' save paths: a single occurrence updated in place, a series whose text changed but whose
    ''' pattern did not (updated in place, keeping its ID), and any other change, which inserts a
    ''' new item and deletes the old one. DisplayDate starts as the shown time and is moved to the
    ''' saved item's start where that is known.
    ''' </summary>
    Private Sub frmEdit_Done(ByVal result As enCalEditResult, ByVal app As Appointment, ByVal OrigApp As MyApp, ByVal EditException As Boolean, ByVal ChangedPattern As Boolean) Handles frmEdit.Done
        Dim mExistingApp As Appointment
        Dim ID As ItemId = Nothing
        Dim DisplayDate As DateTime = ShownDateTime
        Dim flagCheckRecurringApp As Boolean = False
        Dim flagSaveOK As Boolean = True

        FlagIsReactivate = True

        Select Case result
            Case enCalEditResult.changed_existing

                If OrigApp Is Nothing Then
                    Stop
                Else
                    If EditException Then
                        ' An occurrence is edited by fetching it from the series at its original
                        ' start, copying the edited data into it and calling Update. Only the
                        ' series is then reported as changed to SortedApps.
                        mExistingApp = OrigApp.app.RecurrencePattern.GetOccurrence(OrigApp.OccStart)

                        MyAppointment.CopyData(app, mExistingApp, True)

                        Try
                            mExistingApp.Update()
                            flagSaveOK = True
                        Catch
                            flagSaveOK = False
                        End Try

                        mCalendar.SortedApps.ON_AppChanged(OrigApp.app)
                        ID = OrigApp.ID

                        ' After a successful save, the view follows the occurrence to its possibly
                        ' new start time.
                        If flagSaveOK Then DisplayDate = MyAppointment.nrStart(mExistingApp)
                    Else
                        ' If both items are recurring and the pattern is unchanged, only the text
                        ' fields are copied into the existing series and it is saved. Its ID and
                        ' occurrences therefore stay valid.
                        If OrigApp.IsRecurring() And app.IsRecurring And Not ChangedPattern Then

                            mExistingApp = OrigApp.app

                            MyAppointment.CopyTextData(app, mExistingApp)

                            flagSaveOK = insert_appointment(OrigApp.app)

                            If flagSaveOK Then
                                mCalendar.SortedApps.ON_AppChanged(OrigApp.app)
                                ID = OrigApp.ID
                            End If

                        Else
                            ' The original is deleted only after the replacement has been
                            ' inserted, so a failed insert leaves the old item untouched. The ID
                            ' then becomes the new item's ID.
                            flagSaveOK = insert_appointment(app)
                            If flagSaveOK Then
                                OrigApp.app.Delete()
                                mCalendar.SortedApps.ON_AppDeleted(OrigApp.ID)
                                ID = app.ItemId
                                ' For a recurring item, the first occurrence may not fall on
                                ' DisplayDate, so the check after the Select handles it. A single
                                ' item's first occurrence sets DisplayDate directly.
                                If app.IsRecurring Then flagCheckRecurringApp = True Else DisplayDate = GetFirstOccurrenceDateTime(app)
                            End If
                        End If
                    End If
                End If

            Case enCalEditResult.save_new
                flagSaveOK = insert_appointment(app)
                If flagSaveOK Then
                    ID = app.ItemId
                    If app.IsRecurring Then flagCheckRecurringApp = True Else DisplayDate = GetFirstOccurrenceDateTime(app)
                End If

            Case enCalEditResult.cancel
                'nix
        End Select


        If flagSaveOK Then
            If ID Is Nothing Then
                'nix
            Else
                ' Finds the saved item in the sorted list near DisplayDate, with the current
                ' filter applied.
                ShownMyApp = mCalendar.SortedApps.GetObj(ID, DisplayDate, False, Nothing, MyFilter)

                ' If the occurrence found for a new or replaced recurring item lies on a different
                ' day than DisplayDate, the view falls back to the first appointment of the day.
                ' The explicit position assignment below is then skipped through checkY.
                If flagCheckRecurringApp AndAlso (ShownMyApp IsNot Nothing) Then
                    If ShownMyApp.OccStart.Date.CompareTo(DisplayDate.Date) = 0 Then
                        'nix
                    Else
                        firstAppOfDay()
                        GoTo checkY
                    End If
                End If

                If ShownMyApp Is Nothing Then
                    ' If no matching object is found, the view goes to 08:00 on the display date.
                    ' For example, 14:30 on 5 March becomes 08:00 on 5 March.
                    ShownDateTime = DisplayDate.Date.AddHours(8)
                Else
                    ShownDateTime = ShownMyApp.OccStart
                    ShownOccStart = ShownDateTime
                End If
            End If
checkY:

            show_act_appointment()
            speak("ShownData")
            Me.BringToFront()
        Else
            ' On a failed save, only a message box is shown. The position and the display stay as
            ' they were.
            Pronto.StandardDialogs.MsgBox.Show(strings.MB_AppointmentCouldNotBeSaved, Pronto.StandardDialogs.MsgBox.enButtons.bt_OK, Pronto.StandardDialogs.MsgBox.enDefaultBt.Third, Nothing)
        End If
    End Sub

    Private Sub AlarmReminder_done() Handles AlarmReminder.done
        speak("ShownData")
        FlagIsReactivate = True
    End Sub

    Private Sub AlarmReminder_RequestShowAppointment(ByVal AppID As ItemId, ByVal OccStart As DateTime) Handles AlarmReminder.RequestShowAppointment
        ' Passes Nothing in place of MyFilter, so the reminder can open the item whatever the
        ' current filter is.
        show_edit(mCalendar.SortedApps.GetObj(AppID, OccStart, False, Nothing, Nothing))
    End Sub

    ''' <summary>
    ''' OK means the view settings were saved, so the display is redrawn with them. Cancel only
    ''' speaks the cancellation.
    ''' </summary>
    Private Sub View_done(ByVal result As System.Windows.Forms.DialogResult) Handles View.done
        FlagIsReactivate = True

        Select Case result
            Case System.Windows.Forms.DialogResult.OK
                speak(strings.SettingsSaved)
                show_act_appointment()
            Case System.Windows.Forms.DialogResult.Cancel
                speak(strings.Canceled)
        End Select
        speak("ShownData")
        Me.BringToFront()
    End Sub

    Private Sub frmInputDate_done(ByVal result As System.Windows.Forms.DialogResult, ByVal newDate As System.DateTime) Handles frmInputDate.done
        FlagIsReactivate = True

        Select Case result
            Case System.Windows.Forms.DialogResult.OK
                ' Uses the default FirstAppOfDay True, so the jump lands on the first appointment
                ' of the chosen day.
                jump_to(newDate)
            Case System.Windows.Forms.DialogResult.Cancel
                speak(strings.Canceled)
        End Select
        Me.BringToFront()
    End Sub

    Private Sub frmReminderSettings_done(ByVal result As System.Windows.Forms.DialogResult) Handles frmReminderSettings.done
        Select Case result
            Case System.Windows.Forms.DialogResult.OK
                speak(strings.SettingsSaved)
            Case System.Windows.Forms.DialogResult.Cancel
                speak(strings.Canceled)
        End Select
        FlagIsReactivate = True
        speak("ShownData")
        Me.BringToFront()
    End Sub


    Private Sub frmFind_done(ByVal result As System.Windows.Forms.DialogResult, ByVal param As clsFindParam) Handles frmFind.done
        If result = Windows.Forms.DialogResult.OK Then
            ' The parameters are stored only on OK, so a cancelled Find leaves Find again working
            ' with the previous search.
            FindPar = param
            If Me.find(param) = False Then
                speak(strings.NoFurtherItemFound)
            End If
        Else
            speak(strings.Canceled)
        End If
        FlagIsReactivate = True

        show_act_appointment()

        speak("ShownData")
        Me.BringToFront()

    End Sub

    Private Sub AskDel_done(ByVal result As System.Windows.Forms.DialogResult)
        FlagIsReactivate = True

        Select Case result
            Case DialogResult.Yes
                Try
                    ' Deletes ShownMyApp as it is when the answer arrives. If delApp fails, the
                    ' deleted message is skipped and a failure message is spoken instead.
                    If mCalendar.delApp(ShownMyApp, False) Then
                        speak(strings.AppDeleted)
                    Else
                        speak(strings.Err_AppCouldNotBeDeleted)
                    End If
                Catch ex As Exception
                End Try
            ' Any answer other than Yes counts as cancel. An exception from delApp is swallowed,
            ' and the display is still refreshed below.
            Case Else
                speak(strings.Canceled)
        End Select

        show_act_appointment()
        speak("ShownData")
    End Sub

    ''' <summary>
    ''' The cookie is the MyApp passed to frmEditElOrSer.Show in show_edit. The third argument of
    ''' frmEdit.Show becomes the EditException flag that frmEdit_Done receives.
    ''' </summary>
    Private Sub DlgEditElementOrSeries_Done(ByVal result As EditElementOrSeries.DlgResult, ByVal cookie As Object)
        Dim Obj As MyApp = DirectCast(cookie, MyApp)

        Select Case result
            Case EditElementOrSeries.DlgResult.ThisElement
                ' An occurrence that is already an exception is edited through its own item. Any
                ' other occurrence is fetched from the series at OccStart.
                If Obj.IsException Then
                    frmEdit.Show(Obj.exception.AppointmentItem, Obj, True)
                Else
                    Try
                        frmEdit.Show(Obj.app.RecurrencePattern.GetOccurrence(Obj.OccStart), Obj, True)
                    Catch ex As Exception
                        FlagIsReactivate = True
                        speak(strings.Canceled)
                        show_act_appointment()
                        speak("ShownData")
                    End Try
                End If

            Case EditElementOrSeries.DlgResult.WholeSeries
                ' Editing the whole series uses the series item, with EditException False.
                frmEdit.Show(Obj.app, Obj, False)

            Case EditElementOrSeries.DlgResult.Cancel
                FlagIsReactivate = True
                speak(strings.Canceled)
                show_act_appointment()
                speak("ShownData")
        End Select
    End Sub

    Private Sub DlgDeleteElementOrSeries_Done(ByVal result As DeleteElementOrSeries.DlgResult, ByVal cookie As Object)
        Dim Obj As MyApp = DirectCast(cookie, MyApp)

        FlagIsReactivate = True
        If result = DeleteElementOrSeries.DlgResult.Cancel Then
            speak(strings.Canceled)
        Else
            ' The second argument of delApp is True only when the user chose to delete this single
            ' occurrence rather than the series.
            If mCalendar.delApp(Obj, result = DeleteElementOrSeries.DlgResult.ThisElement) Then
                speak(strings.AppDeleted)
            Else
                speak(strings.Err_AppCouldNotBeDeleted)
            End If
        End If

        show_act_appointment()
        speak("ShownData")
    End Sub

    ''' <summary>
    ''' The filter is saved only on OK, but the shown item is re-resolved in both cases. If the
    ''' filter now excludes that item, ShownMyApp becomes Nothing and the shown time stays. If
    ''' nothing was shown, the view moves to the first appointment of the day.
    ''' </summary>
    Private Sub frmFilter_done(ByVal result As System.Windows.Forms.DialogResult, ByVal param As clsFilterParam) Handles frmFilter.done
        If result = Windows.Forms.DialogResult.OK Then MyFilter.SaveToXML()

        If ShownMyApp IsNot Nothing Then
            ShownMyApp = mCalendar.SortedApps.GetObj(ShownMyApp.ID, ShownOccStart, False, Nothing, MyFilter)
            If ShownMyApp IsNot Nothing Then
                ShownDateTime = ShownMyApp.OccStart
                ShownOccStart = ShownMyApp.OccStart
            End If
        Else
            firstAppOfDay()
        End If

        FlagIsReactivate = True
        show_act_appointment()
        speak("ShownData")
    End Sub

    Private Sub frmCleanup_done(ByVal result As DialogResult, ByVal AppCnt As Integer, ByVal SerCnt As Integer) Handles frmCleanup.done
        If result = DialogResult.OK Then
            ' A busy sound plays while the shown item is looked up again, because the cleanup may
            ' have removed it.
            Pronto.Audio.BusyBeep_Start(Threading.ThreadPriority.Highest, "Progress.wav", False)

            If ShownMyApp IsNot Nothing Then
                ShownMyApp = mCalendar.SortedApps.GetObj(ShownMyApp.ID, ShownOccStart, False, Nothing, MyFilter)
                If ShownMyApp IsNot Nothing Then
                    ShownDateTime = ShownMyApp.OccStart
                    ShownOccStart = ShownMyApp.OccStart
                End If
            End If

            Pronto.Audio.BusyBeep_Stop(False)
            speak(strings._APP_AppointmentsAnd_SER_SeriesDeleted.Replace("_APP_", AppCnt.ToString).Replace("_SER_", SerCnt.ToString))

        Else
            speak(strings.Canceled)
        End If

        FlagIsReactivate = True
        show_act_appointment()
        speak("ShownData")
    End Sub


    Private Sub frmExport_done(ByVal result As DialogResult, ByVal AppCnt As Integer, ByVal SerCnt As Integer) Handles frmExport.done
        If result = DialogResult.OK Then
            speak(strings._APP_AppointmentsAnd_SER_SeriesExported.Replace("_APP_", AppCnt.ToString).Replace("_SER_", SerCnt.ToString))
        Else
            speak(strings.Canceled)
        End If

        FlagIsReactivate = True
        show_act_appointment()
        speak("ShownData")
    End Sub

    Private Sub frmImport_done(ByVal result As DialogResult, ByVal AppCnt As Integer, ByVal SerCnt As Integer) Handles frmImport.done
        FlagIsReactivate = True

        If result = DialogResult.OK Then
            speak(strings._APP_AppointmentsAnd_SER_SeriesImported.Replace("_APP_", AppCnt.ToString).Replace("_SER_", SerCnt.ToString))
        Else
            speak(strings.Canceled)
        End If

        ' After an import, a view without an appointment moves to the first appointment of the
        ' day, which may now exist.
        If ShownMyApp Is Nothing Then
            mCalendar.firstAppOfDay()
        End If

        show_act_appointment()
        speak("ShownData")
    End Sub


    Private Sub frmCategoryMngm_done(ByVal result As DialogResult)
        If result = DialogResult.OK Then
            speak(strings.CategoriesSaved)
        Else
            speak(strings.Canceled)
        End If

        FlagIsReactivate = True
        show_act_appointment()
        speak("ShownData")
    End Sub

#End Region


    ''' <summary>
    ''' The declaration order is the sort order in PimEventData.CompareTo. It decides which event
    ''' survives for an id: deleted, then added, then changed.
    ''' </summary>
    Private Enum PIMEventType
        deleted
        added
        changed
        notused
    End Enum


    ''' <summary>
    ''' The timer starts disabled with a one-second interval. It is only armed by StartPimTimer when
    ''' a store event arrives.
    ''' </summary>
    Private Sub PIM_Events_init()
        PimEventTimer = New Timer()
        PimEventTimer.Enabled = False
        PimEventTimer.Interval = 1000

        AddHandler OL_Session.Appointments.Items.ItemAdded, AddressOf Pim_ItemAdded
        AddHandler OL_Session.Appointments.Items.ItemChanged, AddressOf Pim_ItemChanged
        AddHandler OL_Session.Appointments.Items.ItemDeleted, AddressOf Pim_ItemDeleted
    End Sub

    Private Sub Pim_ItemChanged(ByVal sender As Object, ByVal e As PimItemEventArgs)
        PimEventDataList.Add(New PimEventData(e.ItemId, PIMEventType.changed))
        StartPimTimer()
    End Sub

    Private Sub Pim_ItemAdded(ByVal sender As Object, ByVal e As PimItemEventArgs)
        PimEventDataList.Add(New PimEventData(e.ItemId, PIMEventType.added))
        StartPimTimer()
    End Sub

    Private Sub Pim_ItemDeleted(ByVal sender As Object, ByVal e As PimItemEventArgs)
        PimEventDataList.Add(New PimEventData(e.ItemId, PIMEventType.deleted))
        StartPimTimer()
    End Sub

    ''' <summary>
    ''' Disabling and re-enabling restarts the interval. A burst of store events is therefore
    ''' processed once, one second after the last event. The busy sound started here is stopped at
    ''' the end of the tick.
    ''' </summary>
    Private Sub StartPimTimer()
        PimEventTimer.Enabled = False
        PimEventTimer.Enabled = True
        Pronto.Audio.BusyBeep_Start(Threading.ThreadPriority.Highest, "Progress.wav", False)
    End Sub


    Private Sub PimEventTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles PimEventTimer.Tick
        Dim ChangedApp As Appointment
        Dim PimEventData As PimEventData
        Dim PrevID As ItemId

        Dim ls As List(Of PimEventData)

        ' The timer is stopped first, so each burst is handled by exactly one tick.
        PimEventTimer.Enabled = False

        ' ls refers to the buffer list itself, so the Clear at the end empties PimEventDataList.
        ls = PimEventDataList
        ls.Sort()

        PrevID = Nothing
        ' After sorting, equal ids are adjacent, and every event after the first for an id is
        ' marked notused. Example: added(A) followed by changed(A) leaves only added(A), which
        ' calls ON_AppAdded.
        For Each PimEventData In ls
            If PimEventData.id.Equals(PrevID) Then
                PimEventData.type = PIMEventType.notused
            End If
            PrevID = PimEventData.id
        Next

        ' When more than 100 events arrive at once, the whole sorted cache is cleared. The
        ' per-event updates below are still applied.
        If ls.Count > 100 Then
            SortedApps.Clear()
        End If

        For Each PimEventData In ls
            Select Case PimEventData.type
                Case PIMEventType.deleted
                    SortedApps.ON_AppDeleted(PimEventData.id)
                    ' Pending reminders for a deleted item are removed as well.
                    AlarmReminder.del(PimEventData.id)

                Case PIMEventType.added
                    ChangedApp = mCalendar.GetApp(PimEventData.id)
                    SortedApps.ON_AppAdded(ChangedApp)
                    check_ReminderOptions(ChangedApp)

                ' A changed item is reloaded from the store. Its pending reminders are dropped
                ' because its times may differ now, and update_Alarms below rebuilds them.
                Case PIMEventType.changed
                    ChangedApp = mCalendar.GetApp(PimEventData.id)
                    SortedApps.ON_AppChanged(ChangedApp)
                    check_ReminderOptions(ChangedApp)
                    AlarmReminder.del(PimEventData.id)
            End Select
        Next PimEventData

        update_Alarms()
        ls.Clear()

        Pronto.Audio.BusyBeep_Stop(False)
    End Sub

#Region "Alarme"

    ''' <summary>
    ''' Asks SortedApps for alarms in the hour after LastSignaledAlarmTime. The Pronto alarms
    ''' registered with OnAlarm are replaced inside a BeginUpdate/EndUpdate bracket, each with its
    ''' list item as cookie. The first entry of the list is shown in the next-alarm box.
    ''' </summary>
    Private Sub update_Alarms()
        ' The search starts one second after the last signaled time. For example, if that time is
        ' 09:00:00, an alarm at 09:00:00 is not scheduled again.
        Dim t As DateTime = LastSignaledAlarmTime.AddSeconds(1)
        Dim alar As clsAlarmListItem
        Dim NextAlarmList As List(Of clsAlarmListItem)
        Dim ts As TimeSpan = New TimeSpan(1, 0, 0)

        NextAlarmList = SortedApps.GetNextAlarmAppointments(t, ts)

        Pronto.AlarmManager.BeginUpdate()

        Pronto.AlarmManager.ClearAlarms(AddressOf OnAlarm)

        For Each alar In NextAlarmList
            Pronto.AlarmManager.SetAlarm(alar.AlarmDateTime, AddressOf OnAlarm, alar)
        Next
        Pronto.AlarmManager.EndUpdate()

        AlarmReminder.cleanup_reminderlist()

        If NextAlarmList.Count > 0 Then
            TB_NextAlarm.Text = NextAlarmList(0).AlarmDateTime.ToString + " " + NextAlarmList(0).appointment.Subject
        Else
            TB_NextAlarm.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Creates the timer on first use and arms it for one second. The tick handler disables it
    ''' again, so update_Alarms runs once, after the caller has returned.
    ''' </summary>
    Private Sub update_Alarms_async()
        If Asynch_Timer Is Nothing Then
            Asynch_Timer = New Timer
        End If
        Asynch_Timer.Interval = 1000
        Asynch_Timer.Enabled = True
    End Sub

    Private Sub Asynch_Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Asynch_Timer.Tick
        Asynch_Timer.Enabled = False
        update_Alarms()
    End Sub

    ''' <summary>
    ''' Collects the alarm list items carried as cookies, advances LastSignaledAlarmTime to the
    ''' latest of their times and saves it, then passes the items to the reminder. Scheduling again
    ''' afterwards starts after the newest signaled alarm.
    ''' </summary>
    Private Sub OnAlarm(ByVal AlarmItems() As Pronto.AlarmManager.clsAlarmItem)
        Dim i As Integer = 0
        Dim Alarms() As clsAlarmListItem

        ' GetUpperBound(0) is the last index, so the array has the same length as AlarmItems.
        Alarms = New clsAlarmListItem(AlarmItems.GetUpperBound(0)) {}

        ' The stored time is clamped first, so a wrong clock value cannot hold back the comparison
        ' below.
        CheckLastSignaledAlarmTime()

        For Each AlarmItem As Pronto.AlarmManager.clsAlarmItem In AlarmItems
            If TypeOf AlarmItem.cookie Is clsAlarmListItem Then
                Dim Alarm As clsAlarmListItem = DirectCast(AlarmItem.cookie, clsAlarmListItem)

                If Alarm.AlarmDateTime.CompareTo(LastSignaledAlarmTime) > 0 Then
                    LastSignaledAlarmTime = Alarm.AlarmDateTime
                    SaveLastSignaledAlarmTime()
                End If

                Alarms(i) = Alarm
                i += 1
            End If
        Next AlarmItem

        AlarmReminder.add(Alarms, LastSignaledAlarmTime)

        update_Alarms()
    End Sub

#End Region

#Region "Event-Handlers"

    Private Sub AppManager_On_GlobalKeys(ByVal key As Pronto.Keyboard.clsDeviceKeys, ByRef consumed As Boolean) Handles AppManager.On_GlobalKeys
        ' A long press of the key reported as "S2" switches the device on and shows the calendar.
        ' A single press opens the reminder window. In both cases consumed is set to mark the key
        ' as handled.
        If key.DeviceKeyString = "S2" AndAlso key.IsPressedLong Then
            AppManager.SwitchOn()
            ShowMe()
            consumed = True
        ElseIf key.DeviceKeyString = "S2" AndAlso key.count = 1 Then
            AlarmReminder.ShowWindow()
            consumed = True
        End If
    End Sub

    Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles AppManager.On_MenuItemClick
        ShowMe()
    End Sub

    Private Sub AppManager_On_WakeUp() Handles AppManager.On_WakeUp
        ' After a wake-up, the last signaled time is clamped to the one-day window again.
        CheckLastSignaledAlarmTime()
    End Sub

    Private Sub AppManager_On_ClockChanged() Handles AppManager.On_ClockChanged
        ' After a clock change, the time is reset to now, so alarms before the new current time
        ' are not scheduled.
        LastSignaledAlarmTime = Pronto.DateTime.GetLocalTime
    End Sub

    Private Sub AppManager_On_TimezoneChanged() Handles AppManager.On_TimezoneChanged
        ' After a time zone change, the sorted cache is cleared and alarms are rebuilt from it.
        SortedApps.Clear()
        update_Alarms()
    End Sub

    ''' <summary>
    ''' The display is refreshed and the shown data spoken only while FormReader is active.
    ''' </summary>
    Private Sub FormReader_ON_MenuClosed(ByVal manually As Boolean) Handles FormReader.ON_MenuClosed
        ' OpenNetMenu-Vorgang  hat nicht funktioniert,  deshalb zurücksetzen
        ' (wurde hier reingenommen, weil dieser Aufruf change_appointement ein durch Acfiv auslösen kann)

        If FormReader.Active Then
            show_act_appointment()
            speak("ShownData")
        End If
    End Sub

    ''' <summary>
    ''' Builds the spoken text. For a focused-element message it is the "calendar" prefix plus the
    ''' current speech string. Otherwise the whole SpeakList is joined, each entry followed by a
    ''' space, and each marker is expanded at most once per call. Dots in the shown data become
    ''' spaces. Example: "canceled", "ShownData", "ShownData" gives "canceled", the shown data, and
    ''' an extra space.
    ''' </summary>
    Private Sub FormReader_ON_SpeechOut(ByVal C As Pronto.FormReader.clsControl, ByRef content As String, ByRef label As String, ByRef ContentSpeechControl As Pronto.ParserControl) Handles FormReader.ON_SpeechOut
        If FormReader.IsFocusedElementMessage Then
            label = ""
            content = View.SpeechString(ShownDateTime, ShownMyApp)
            content = content.Replace("."c, " "c)
            content = strings.Sp_Calendar + ": " + content
        Else
            Dim ShownDataFlag As Boolean = False
            Dim CalendarMessageFlag As Boolean = False
            Dim s As String

            content = ""
            label = ""
            For Each s In SpeakList
                If s = "ShownData" Then

                    If ShownDataFlag = False Then
                        content += View.SpeechString(ShownDateTime, ShownMyApp)
                        content = content.Replace("."c, " "c)
                        ShownDataFlag = True
                    End If

                ElseIf s = "CalendarMessage" Then
                    If CalendarMessageFlag = False Then
                        content += Me.Text
                        CalendarMessageFlag = True
                    End If
                Else
                    content += s

                End If
                content += " "c
            Next s

            ' Clearing the queue makes each queued text be spoken only once.
            SpeakList.Clear()
        End If
    End Sub

    Private Sub FormReader_ON_BrailleOut(ByVal C As Pronto.FormReader.clsControl, ByRef S As String, ByRef A As String) Handles FormReader.ON_BrailleOut
        ' For the calendar text box, the A output is emptied and S is left as it is.
        If C.C Is TB_Calendar Then A = ""
    End Sub

#End Region


End Class
