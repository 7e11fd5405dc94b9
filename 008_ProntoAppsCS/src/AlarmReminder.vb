' Runs a pop-up window that reminds the user of due calendar appointments. Items come in through
' add and are kept in AllReminders; check_alarms copies those whose NextAlarmTime has passed into
' ShownReminders, which is bound to the list box. Snoozing sets a Pronto AlarmManager alarm whose
' callback, OnAlarm, runs check_alarms again. If the window loses focus while reminders are still
' shown, OnAlarmShowAgain is scheduled to rebuild the shown list. One timer plays a sound and then
' hides an unattended window, and another refreshes the list each minute; settings are read from
' and saved to Calendar.xml.
Option Explicit On 

Imports Pronto


Public Class AlarmReminder
    ''' <summary>
    ''' Localized strings. They are also handed to clsRemindItem.str before each list rebuild, so
    ''' the list items use the same texts.
    ''' </summary>
    Private str As AlarmReminder_Strings

    Public sett As AlarmReminderSettings


    Private WithEvents FormReader As Pronto.FormReader
    Private WithEvents AppManager As Pronto.AppManager
    ''' <summary>
    ''' AllReminders holds every pending reminder. ShownReminders holds the ones on screen, and
    ''' these same objects also stay in AllReminders.
    ''' </summary>
    Private AllReminders As ArrayList
    Private ShownReminders As ArrayList

    ''' <summary>
    ''' True when the window was hidden by code, a button or a suspend request rather than by losing
    ''' focus. Deactivate uses it to pick the re-show delay.
    ''' </summary>
    Private ManualHide As Boolean

    Public Event RequestShowAppointment(ByVal AppID As InTheHand.WindowsMobile.PocketOutlook.ItemId, ByVal OccurrenceStart As Date)


    Public Event done()

    ''' <summary>
    ''' Counts Tmr_Timeout ticks since the last activation; Tmr_Timeout_Tick uses it to decide when
    ''' to play a sound or hide.
    ''' </summary>
    Private TimeoutCnt As Integer = 0
    ''' <summary>
    ''' Minute of the last list refresh; -1 means the window was just shown and no minute has been
    ''' recorded yet.
    ''' </summary>
    Private UpdListbox_lastUpdateMinute As Integer

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        MyNew()
    End Sub

    Private Sub MyNew()
        str = New AlarmReminder_Strings
        ' The settings must be loaded before TB_RemindAgainTime takes its saved default text
        ' below.
        sett = New AlarmReminderSettings

        AppManager = New Pronto.AppManager(Me)

        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Calendar.xml", Nothing)
            .SetCancelButton(BT_Cancel)
            .LocalizeStrings(str, "Calendar.xml", "")
            Pronto.FormReader.ReadUserData(sett, "Calendar.xml", "")
        End With

        TB_RemindAgainTime.Text = sett.TB_RemindAgainTime_DefaultText

        AllReminders = New ArrayList
        ShownReminders = New ArrayList
        AddHandler Deactivate, AddressOf AlarmReminder_Deactivate
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' The window is now on screen, so pending show-again alarms are dropped and the
    ''' unattended-timeout count starts over.
    ''' </summary>
    Private Sub AlarmReminder_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        AlarmManager.ClearAlarms(AddressOf OnAlarmShowAgain)
        TimeoutCnt = 0
        Tmr_Timeout.Enabled = True
        ManualHide = False
    End Sub

    ''' <summary>
    ''' If the window is still visible and was not hidden on purpose, another window took focus, so
    ''' the reminders come back after 30 seconds. Otherwise they come back after
    ''' sett.AutoReminderTime minutes.
    ''' </summary>
    Private Sub AlarmReminder_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs)
        Tmr_Timeout.Enabled = False
        If Me.Visible And ManualHide = False Then
            If ShownReminders.Count > 0 Then
                AlarmAgain(30)
            End If
        Else
            If ShownReminders.Count > 0 Then
                AlarmAgain()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Each new item gets NextAlarmTime = LastAlarmTime, so check_alarms(LastAlarmTime) finds it
    ''' due at once (CompareTo &lt;= 0) and shows it. Nothing is stored while RemindMe is off.
    ''' </summary>
    Public Sub add(ByVal Appointments() As mCalendar.clsAlarmListItem, ByVal LastAlarmTime As Date)
        If sett.RemindMe Then
            Dim ar As mCalendar.clsAlarmListItem
            For Each ar In Appointments
                Dim ri As New clsRemindItem(ar.appointment.ItemId, ar.StartDateTime, ar.GetSubject())
                ri.NextAlarmTime = LastAlarmTime
                AllReminders.Add(ri)
            Next
            check_alarms(LastAlarmTime)
        End If
    End Sub

    ''' <summary>
    ''' Walks both lists backwards, so a Remove does not shift the items not yet visited. Drops
    ''' reminders whose appointment mCalendar.GetApp no longer finds. The list box is not refreshed
    ''' here.
    ''' </summary>
    Public Sub cleanup_reminderlist()
        Dim i As Integer
        i = AllReminders.Count - 1
        Do While i >= 0
            Dim a As clsRemindItem
            a = AllReminders(i)
            If mCalendar.GetApp(a.ID) Is Nothing Then
                AllReminders.Remove(a)
            End If
            i = i - 1
        Loop

        i = ShownReminders.Count - 1
        Do While i >= 0
            Dim a As clsRemindItem
            a = ShownReminders(i)
            If mCalendar.GetApp(a.ID) Is Nothing Then
                ShownReminders.Remove(a)
            End If
            i = i - 1
        Loop

    End Sub


    ''' <summary>
    ''' Removes every entry with this ID, since duplicates are possible. The list box is redrawn
    ''' only when at least one shown entry went away.
    ''' </summary>
    Public Sub del(ByVal id As InTheHand.WindowsMobile.PocketOutlook.ItemId)
        Dim iNo As Integer

        Dim i As Integer
        i = AllReminders.Count - 1
        Do While i >= 0
            Dim a As clsRemindItem
            a = AllReminders(i)
            If a.ID.Equals(id) Then
                AllReminders.Remove(a)
            End If
            i = i - 1
        Loop

        iNo = 0
        i = ShownReminders.Count - 1
        Do While i >= 0
            Dim a As clsRemindItem
            a = ShownReminders(i)
            If a.ID.Equals(id) Then
                ShownReminders.Remove(a)
                iNo = iNo + 1
            End If
            i = i - 1
        Loop
        If iNo > 0 Then
            UpdateListBox(Pronto.DateTime.GetLocalTime)
        End If
    End Sub

    ''' <summary>
    ''' The timeout timer is turned off last, so a window opened on request is not hidden
    ''' automatically.
    ''' </summary>
    Public Sub ShowWindow()
        If Not Me.Visible Then
            ShowMe()
        End If
        Me.BringToFront()
        LB_Reminders.Focus()
        UpdateListBox(Pronto.DateTime.GetLocalTime)
        Tmr_Timeout.Enabled = False
    End Sub

    ''' <summary>
    ''' Removing the item from both lists means it will not alarm again. The window hides once
    ''' nothing is left to show.
    ''' </summary>
    Private Sub Bt_closeThis_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_CloseThis.Click
        If Not LB_Reminders.SelectedItem Is Nothing Then
            Dim r As clsRemindItem
            r = CType(LB_Reminders.SelectedItem, clsRemindItem)
            AllReminders.Remove(r)
            ShownReminders.Remove(r)
            If ShownReminders.Count > 0 Then
                UpdateListBox(Pronto.DateTime.GetLocalTime)
                LB_Reminders.Focus()
            Else
                HideMe()
            End If
        End If
    End Sub

    Private Sub Bt_closeAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_CloseAll.Click
        AllReminders.Clear()
        ShownReminders.Clear()
        HideMe()
    End Sub

    ''' <summary>
    ''' The item leaves ShownReminders but stays in AllReminders with a later NextAlarmTime. When
    ''' the alarm fires, OnAlarm → check_alarms finds it due and shows it again.
    ''' </summary>
    Private Sub Bt_remindThisAgain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_RemindThisAgain.Click
        If Not LB_Reminders.SelectedItem Is Nothing Then
            Dim r As clsRemindItem
            r = CType(LB_Reminders.SelectedItem, clsRemindItem)
            r.NextAlarmTime = GetRemindAgainTime()
            ShownReminders.Remove(r)
            AlarmManager.SetAlarm(r.NextAlarmTime, AddressOf OnAlarm, Nothing)
            If ShownReminders.Count > 0 Then
                UpdateListBox(Pronto.DateTime.GetLocalTime())
                LB_Reminders.Focus()
            Else
                HideMe()
            End If
        End If

    End Sub
    Private Sub Bt_remindAllAgain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_RemindAllAgain.Click
        Do_RemindAllAgain()
    End Sub

    Private Sub Bt_openThis_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OpenThis.Click
        If Not LB_Reminders.SelectedItem Is Nothing Then
            Dim r As clsRemindItem
            r = CType(LB_Reminders.SelectedItem, clsRemindItem)
            ' Set before the event is raised, so a Deactivate caused by the appointment view
            ' taking focus uses the longer delay.
            ManualHide = True
            RaiseEvent RequestShowAppointment(r.ID, r.starttime.Date)
            HideMe()
        End If
    End Sub

    Private Sub Bt_cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        HideMe()
    End Sub

    ''' <summary>
    ''' Example: t = 10:00 with items due at 9:55 (not shown) and 10:05. Only the 9:55 item is new,
    ''' so one sound plays and that item becomes selected.
    ''' </summary>
    Private Sub check_alarms(ByVal t As Date)
        Dim r As clsRemindItem
        Dim sel_r As clsRemindItem
        Dim newReminders As ArrayList
        sel_r = Nothing
        newReminders = New ArrayList

        For Each r In AllReminders
            If r.NextAlarmTime.CompareTo(t) <= 0 Then
                If ShownReminders.IndexOf(r) < 0 Then
                    PlayReminderSound()
                    newReminders.Add(r)
                End If
            End If
        Next

        If newReminders.Count > 0 Then
            ' The order comes from clsRemindItem's own comparison; the first new item after
            ' sorting is the one selected.
            newReminders.Sort()
            sel_r = CType(newReminders(0), clsRemindItem)

            ShownReminders.AddRange(newReminders)
            ShownReminders.Sort()
            If Not Me.Visible Then
                ShowMe()
            Else
                Me.BringToFront()
                LB_Reminders.Focus()
            End If
        End If

        If Me.Visible Then
            UpdateListBox(t, sel_r)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the current selection index unless sel_item is given and found in ShownReminders. Then
    ''' it rebinds the list and sets which buttons are usable: the "all" buttons need at least two
    ''' items.
    ''' </summary>
    Private Sub UpdateListBox(ByVal t As Date, Optional ByVal sel_item As clsRemindItem = Nothing)
        Dim sel_index As Integer
        Dim iIndex As Integer

        sel_index = LB_Reminders.SelectedIndex
        If Not sel_item Is Nothing Then
            iIndex = ShownReminders.IndexOf(sel_item)
            If iIndex >= 0 Then
                sel_index = iIndex
            End If
        End If

        clsRemindItem.str = str
        LB_Reminders.DataSource = Nothing
        LB_Reminders.Items.Clear()
        ' A new binding context, because Mono keeps the list's old position, past the end of a shorter list.
        LB_Reminders.BindingContext = New BindingContext
        LB_Reminders.DataSource = ShownReminders
        ' Example: 3 items with index 2 selected, and one is removed. 2 >= 2, so the selection
        ' moves to index 1, the new last item.
        If sel_index >= LB_Reminders.Items.Count Then
            sel_index = LB_Reminders.Items.Count - 1
        End If
        If sel_index >= 0 Then
            ' A failed selection is ignored; the list stays bound without a selection.
            Try
                LB_Reminders.SelectedItem = LB_Reminders.Items(sel_index)
            Catch ex As Exception

            End Try

        End If
        If LB_Reminders.Items.Count < 1 Then
            Me.BT_CloseThis.Enabled = False
            Me.BT_CloseAll.Enabled = False
            Me.TB_RemindAgainTime.Enabled = False
            Me.BT_RemindThisAgain.Enabled = False
            Me.BT_RemindAllAgain.Enabled = False
            Me.BT_OpenThis.Enabled = False
        ElseIf LB_Reminders.Items.Count = 1 Then
            Me.BT_CloseThis.Enabled = True
            Me.BT_CloseAll.Enabled = False
            Me.TB_RemindAgainTime.Enabled = True
            Me.BT_RemindThisAgain.Enabled = True
            Me.BT_RemindAllAgain.Enabled = False
            Me.BT_OpenThis.Enabled = True
        Else
            Me.BT_CloseThis.Enabled = True
            Me.BT_CloseAll.Enabled = True
            Me.TB_RemindAgainTime.Enabled = True
            Me.BT_RemindThisAgain.Enabled = True
            Me.BT_RemindAllAgain.Enabled = True
            Me.BT_OpenThis.Enabled = True
        End If
    End Sub

    Private Sub ShowMe()
        Tmr_UpdListbox.Enabled = True
        ' -1 makes the first Tmr_UpdListbox tick only record the minute instead of redrawing.
        UpdListbox_lastUpdateMinute = -1
        Me.Focus()
        LB_Reminders.Focus()
        ActiveControl = LB_Reminders
        Me.Visible = True
        Me.Show()
    End Sub

    Private Sub HideMe()
        Tmr_UpdListbox.Enabled = False
        ' done is raised before the window hides. ManualHide makes the Deactivate that follows use
        ' sett.AutoReminderTime instead of 30 seconds.
        RaiseEvent done()
        ManualHide = True
        Me.Visible = False
        Me.Hide()
    End Sub

    Private Sub PlayReminderSound()
        If sett.RemindWithSound Then
            Pronto.Audio.play_wav_or_mp3(Pronto.Strings.Pathes.Beep & "\" & "notify.wav", True)
        End If
    End Sub
    Private Sub PlayTimeoutSound()
        If sett.RemindWithSound Then
            Pronto.Audio.play_wav_or_mp3(Pronto.Strings.Pathes.Beep & "\" & "calalarm.wav", True)
        End If
    End Sub

    ''' <summary>
    ''' Parses the snooze text, raises it to at least one minute, stores the normalized text as the
    ''' new default and saves it. The result is the current time rounded to minutes plus that span.
    ''' </summary>
    Private Function GetRemindAgainTime() As Date
        Dim t As Date
        Dim ts As TimeSpan

        t = Pronto.DateTime.GetLocalTime()
        Pronto.DateTime.TimeRoundToMinutes(t)
        ts = Pronto.DateTime.TimeSpanFn.DHMstr2ts(TB_RemindAgainTime.Text)
        If ts.CompareTo(New TimeSpan(0, 1, 0)) < 0 Then
            ts = New TimeSpan(0, 1, 0)
        End If

        sett.TB_RemindAgainTime_DefaultText = Pronto.DateTime.TimeSpanFn.ts2DHMstr(ts, True, True)
        SaveSettings()
        t = t + ts

        Return t
    End Function

    ''' <summary>
    ''' All shown items get the same time and share a single alarm. The window hides even when
    ''' nothing was shown.
    ''' </summary>
    Private Sub Do_RemindAllAgain()
        Dim r As clsRemindItem
        Dim t As Date

        t = GetRemindAgainTime()
        For Each r In ShownReminders
            r.NextAlarmTime = t
        Next
        If ShownReminders.Count > 0 Then
            ShownReminders.Clear()
            AlarmManager.SetAlarm(t, AddressOf OnAlarm, Nothing)
        End If
        HideMe()
    End Sub

    Private Sub AlarmAgain(Optional ByVal InSeconds As Integer = -1)
        Dim t As Date
        ' Zero or a negative value means "use the configured minutes". No alarm is set when
        ' nothing is shown.
        If InSeconds <= 0 Then
            t = Pronto.DateTime.GetLocalTime().AddMinutes(sett.AutoReminderTime)
        Else
            t = Pronto.DateTime.GetLocalTime().AddSeconds(InSeconds)
        End If
        If ShownReminders.Count > 0 Then
            AlarmManager.SetAlarm(t, AddressOf OnAlarmShowAgain, Nothing)
        End If
    End Sub

    Public Sub SaveSettings()

        Pronto.FormReader.WriteUserData(sett, "Calendar.xml", "")
    End Sub

    Private Sub FormReader_ON_DeviceKey(ByVal c As Pronto.FormReader.clsControl, _
                                        ByVal ie As Pronto.Keyboard.clsDeviceKeys, _
                                        ByRef Consumed As Boolean) Handles FormReader.ON_DeviceKey
        Dim ks As String
        ks = ie.DeviceKeyString()
        ' These device key strings count as user activity and stop the automatic hide.
        If ks.IndexOfAny("DWS".ToCharArray) >= 0 OrElse ks.IndexOf("B9") >= 0 Then
            Tmr_Timeout.Enabled = False
        End If
    End Sub


    Private Sub FormReader_ON_Key(ByVal C As Pronto.FormReader.clsControl, ByVal e As Pronto.Keyboard.clsPS2Keys) Handles FormReader.ON_Key
        ' Any PS/2 key counts as user activity, so the automatic hide is cancelled.
        Tmr_Timeout.Enabled = False
        If e.Handled Then
            Exit Sub
        End If

    End Sub

    Private Sub AppManager_On_RequestSuspend(ByRef deny As Boolean) Handles AppManager.On_RequestSuspend
        If Me.Visible Then
            ' Treated as a deliberate hide, so the Deactivate that follows uses the longer re-show
            ' delay.
            ManualHide = True
        End If
    End Sub

    Private Sub Tmr_Timeout_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tmr_Timeout.Tick
        ' With the count starting at 0, the first two ticks are silent, ticks 3 to 7 play the
        ' timeout sound, and the 8th tick hides the window.
        If TimeoutCnt >= 7 Then
            Tmr_Timeout.Enabled = False
            HideMe()
        ElseIf TimeoutCnt >= 2 Then
            PlayTimeoutSound()
        End If
        TimeoutCnt = TimeoutCnt + 1
    End Sub


    Private Sub Tmr_UpdListbox_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Tmr_UpdListbox.Tick
        Dim t As Date
        t = Pronto.DateTime.GetLocalTime()
        ' Redraws only when the minute changes, so time-relative text in the list stays current
        ' without rebuilding on every tick.
        If UpdListbox_lastUpdateMinute = -1 Then
            UpdListbox_lastUpdateMinute = t.Minute
        Else
            If t.Minute <> UpdListbox_lastUpdateMinute Then
                UpdateListBox(t)
                UpdListbox_lastUpdateMinute = t.Minute
            End If
        End If
    End Sub

    Private Sub OnAlarm(ByVal AlarmItems() As Pronto.AlarmManager.clsAlarmItem)
        If sett.RemindMe Then
            Dim upb As Integer
            ' The item that sorts last supplies the reference time, and check_alarms shows every
            ' reminder due by then. When reminders are switched off, both lists are emptied
            ' instead.
            Array.Sort(Of Pronto.AlarmManager.clsAlarmItem)(AlarmItems)
            upb = AlarmItems.GetUpperBound(0)
            If upb >= 0 Then
                check_alarms(AlarmItems(upb).time)
            End If
        Else
            ShownReminders.Clear()
            AllReminders.Clear()
        End If

    End Sub

    Private Sub OnAlarmShowAgain(ByVal AlarmItems() As Pronto.AlarmManager.clsAlarmItem)
        If sett.RemindMe Then
            If AlarmItems.GetUpperBound(0) >= 0 Then
                ' Clearing the shown list makes check_alarms treat every due item as new again.
                ' The sound replays and the window reappears.
                ShownReminders.Clear()
                check_alarms(AlarmItems(0).time)
            End If
        Else
            ShownReminders.Clear()
            AllReminders.Clear()
        End If

    End Sub


End Class
