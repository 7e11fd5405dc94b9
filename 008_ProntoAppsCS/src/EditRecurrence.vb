' Lets the user edit the recurrence pattern of a Pocket Outlook appointment. Show binds the
' appointment and its pattern object (rp) and fills the controls while control events are
' suppressed. After that, individual control handlers write single values into rp and refresh the
' end-date fields. OK validates every enabled field through read_lines and checks the start date
' against the pattern before raising done. Error and confirmation boxes are asynchronous: the kind
' of message is kept in MB_type so that MB_done can react after the user closes it.
Imports System.Windows.Forms
Imports System.Windows.Forms.DialogResult
Imports InTheHand.WindowsMobile.PocketOutlook

Public Class EditRecurrence
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' MyNew must run after InitializeComponent because it localizes and fills controls that
    ''' InitializeComponent creates.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungscode nach dem Aufruf von InitializeComponent() hinzu
        MyNew()
    End Sub

#End Region


#Region " strings "
    ''' <summary>
    ''' Default English texts. The instance is handed to FormReader.LocalizeStrings together with
    ''' Calendar.xml in MyNew. The ranges named in the error texts match the bounds that
    ''' ReadAndTest_Int32 is called with.
    ''' </summary>
    Private Class EditRecurrence_Strings ' for now, we can't use the .net localization mechanisms in WM2003SE
        Public Type_daily As String = "daily: every (x) days"
        Public Type_weekly As String = "weekly: every (x) weeks on weekdays ..."
        Public Type_monthly As String = "monthly(1): every (x) month on day (y)"
        Public Type_month_nth As String = "monthly(2): every (x) month on the (z) of weekday(s) .."
        Public Type_yearly As String = "yearly(1): every year in month (x) on day (y)"
        Public Type_year_nth As String = "yearly(2): every year in month (x) on the (z) of weekday(s) .."
        Public Instance_first As String = "on the first"
        Public Instance_second As String = "on the second"
        Public Instance_third As String = "on the third"
        Public Instance_fourth As String = "on the fourth"
        Public Instance_last As String = "on the last"
        Public Interval_daily As String = "every (x) day:"
        Public Interval_weekly As String = "every (x) week:"
        Public Interval_monthly As String = "every (x) month:"
        Public err_InvalidInterval As String = "invalid interval (1..999)"
        Public err_InvalidMonthOfYear As String = "invalid month of year (1..12)"
        Public err_InvalidDayOfMonth As String = "invalid day of month (1..31)"
        Public err_InvalidDaysOfWeek As String = "invalid day-of-week-pattern (at least one has to be checked)"
        Public msg_CorrectStartDate As String = "Pattern doesn't match Start-date. Correct Start-Date?"

    End Class
    Private str As EditRecurrence_Strings
#End Region

    Private WithEvents FormReader As Pronto.FormReader
    ''' <summary>
    ''' str is created before Fill_Listboxes runs, because that method reads the list captions from
    ''' it.
    ''' </summary>
    Private Sub MyNew()
        str = New EditRecurrence_Strings

        ' FormReader is kept in a WithEvents field, so it lives as long as the form.
        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Calendar.xml", Nothing)      ' fill in texts of own languagefile
            .SetDefaultButton(BT_OK)                        ' default button is OK (EmptyOrNotOn)
            .SetCancelButton(BT_Cancel)                     ' default button is CLEAR (EmptyOrNotOn)
            .LocalizeStrings(str, "Calendar.xml", "")
        End With

        Fill_Listboxes()

    End Sub

    Private app As Appointment
    Private rp As AppointmentRecurrence
    ''' <summary>
    ''' Set only while Fill_EndDateFields writes the end-date boxes. This stops the TextChanged
    ''' handlers from taking program-written text for a user edit.
    ''' </summary>
    Private IgnorePatternEndChanges As Boolean
    ''' <summary>
    ''' Set when the user types in the occurrences box, so that its LostFocus handler parses only
    ''' when something actually changed.
    ''' </summary>
    Private FlagTbOccTextChanged As Boolean
    ''' <summary>
    ''' Same role as FlagTbOccTextChanged, for the end-date box.
    ''' </summary>
    Private FlagTbEndTextChanged As Boolean
    ''' <summary>
    ''' True while Show fills all controls, so that setting selections and check states does not run
    ''' the handlers that change rp.
    ''' </summary>
    Private IgnoreControlEvents As Boolean
    ''' <summary>
    ''' Remembers which message ShowMB displayed (1 to 4 are field errors, 5 is the start-date
    ''' question) for the MB_done callback.
    ''' </summary>
    Private MB_type As Integer
    ''' <summary>
    ''' Maps between the six-entry type list and RecurrenceType, skipping enum value 4. For example,
    ''' index 4 is stored as 5 and index 5 as 6, and reading back 6 gives index 5. A setter value
    ''' below 0 or above YearlyNth falls back to 0.
    ''' </summary>
    Private Property RecurrenceTypeInd() As Integer
        Get
            Dim rType As Integer = CType(rp.RecurrenceType, Integer)
            If rType > 4 Then rType -= 1

            Return rType
        End Get
        Set(ByVal Value As Integer)
            If Value >= 4 Then Value += 1
            If Value < 0 Or Value > RecurrenceType.YearlyNth Then Value = 0
            rp.RecurrenceType = CType(Value, RecurrenceType)
        End Set
    End Property
    ''' <summary>
    ''' result is OK after a successful save, Cancel for the Cancel button and None for the
    ''' delete-pattern button. The caller decides what each one means.
    ''' </summary>
    Event done(ByVal result As DialogResult, ByVal app As Appointment)

    ''' <summary>
    ''' The form expects this overload to be called before any handler that uses rp or app runs,
    ''' because most handlers use them without checking for Nothing.
    ''' </summary>
    Sub Show(ByVal a As Appointment)
        app = a
        rp = app.RecurrencePattern
        IgnorePatternEndChanges = False
        FlagTbEndTextChanged = False
        FlagTbOccTextChanged = False
        IgnoreControlEvents = False

        ' fill_lines sets LB_Type.SelectedIndex. Without this guard, the type handler would run
        ' SetDefaultRecValues and overwrite the loaded pattern.
        IgnoreControlEvents = True
        fill_lines()
        IgnoreControlEvents = False

        Me.Focus()
        Me.LB_Type.Focus()
        Me.ActiveControl = Me.LB_Type
        MyBase.Show()
    End Sub

    Private Sub Bt_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        SaveAndExit()
    End Sub

    Private Sub BtCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        RaiseEvent done(Windows.Forms.DialogResult.Cancel, app)
    End Sub
    Private Sub Bt_Delete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_DeleteRecurrencePattern.Click
        RaiseEvent done(Windows.Forms.DialogResult.None, app)
    End Sub

    ''' <summary>
    ''' The Nothing check covers check-state changes that happen before Show has bound a pattern.
    ''' </summary>
    Private Sub Cb_NoEndDate_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_NoEndDate.CheckStateChanged
        If IgnoreControlEvents Then Exit Sub

        If rp IsNot Nothing Then ChangeEndDateSettings(CB_NoEndDate.Checked)
    End Sub

    ''' <summary>
    ''' Each weekday box rebuilds the whole mask from all seven boxes. If no box is checked,
    ''' read_DaysOfWeek leaves the previous mask in rp, and only OK reports error 4.
    ''' </summary>
    Private Sub CbMo_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Mo.CheckStateChanged
        If IgnoreControlEvents Then Exit Sub

        read_DaysOfWeek()
        Fill_EndDateFields()
    End Sub
    Private Sub CbTu_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Tu.CheckStateChanged
        If IgnoreControlEvents Then Exit Sub

        read_DaysOfWeek()
        Fill_EndDateFields()
    End Sub
    Private Sub CbWe_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_We.CheckStateChanged
        If IgnoreControlEvents Then Exit Sub

        read_DaysOfWeek()
        Fill_EndDateFields()
    End Sub
    Private Sub CbTh_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Th.CheckStateChanged
        If IgnoreControlEvents Then Exit Sub

        read_DaysOfWeek()
        Fill_EndDateFields()
    End Sub
    Private Sub CbFr_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Fr.CheckStateChanged
        If IgnoreControlEvents Then Exit Sub

        read_DaysOfWeek()
        Fill_EndDateFields()
    End Sub
    Private Sub CbSa_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Sa.CheckStateChanged
        If IgnoreControlEvents Then Exit Sub

        read_DaysOfWeek()
        Fill_EndDateFields()
    End Sub
    Private Sub CbSu_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CB_Su.CheckStateChanged
        If IgnoreControlEvents Then Exit Sub

        read_DaysOfWeek()
        Fill_EndDateFields()
    End Sub

    ''' <summary>
    ''' Choosing a new type changes the enum through the index mapping, resets the type's defaults
    ''' for the current start date, and then redraws the type fields and end-date fields.
    ''' </summary>
    Private Sub LB_Type_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LB_Type.SelectedIndexChanged
        If IgnoreControlEvents Then Exit Sub

        If rp IsNot Nothing Then
            RecurrenceTypeInd = LB_Type.SelectedIndex

            ' reset start-date
            MyAppointment.SetDefaultRecValues(app, rp.PatternStartDate, True)

            Fill_TypeDependentFields()
            Fill_EndDateFields()
        End If
    End Sub

    ''' <summary>
    ''' Accepts 1 to 999 only when focus leaves the box, so partial typing is never rejected. On bad
    ''' input such as "0" or "abc", the old interval is shown again, an error beep sounds and focus
    ''' returns to the box.
    ''' </summary>
    Private Sub Tb_Interval_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TB_Interval.LostFocus
        Dim i As Int32

        If ReadAndTest_Int32(i, TB_Interval.Text, 1, 999) Then
            rp.Interval = i
            Fill_EndDateFields()
        Else
            TB_Interval.Text = rp.Interval.ToString
            Pronto.Audio.beep(Pronto.Audio.enBeep.err, False)
            TB_Interval.Focus()
        End If
    End Sub
    ''' <summary>
    ''' The month number 1 to 12 is converted to the pattern's month value through GetMonth. On
    ''' error, GetMonthNum converts the stored value back to a number for display.
    ''' </summary>
    Private Sub Tb_MonthOfYear_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TB_MonthOfYear.LostFocus
        Dim i As Int32

        If ReadAndTest_Int32(i, TB_MonthOfYear.Text, 1, 12) Then
            rp.MonthOfYear = MyAppointment.GetMonth(i)
            Fill_EndDateFields()
        Else
            TB_MonthOfYear.Text = (MyAppointment.GetMonthNum(rp.MonthOfYear)).ToString
            Pronto.Audio.beep(Pronto.Audio.enBeep.err, False)
            TB_MonthOfYear.Focus()
        End If
    End Sub
    ''' <summary>
    ''' The range 1 to 31 is checked without regard to the month, so for example 31 is accepted for
    ''' any month here.
    ''' </summary>
    Private Sub Tb_DayOfMonth_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TB_DayOfMonth.LostFocus
        Dim i As Int32

        If ReadAndTest_Int32(i, TB_DayOfMonth.Text, 1, 31) Then
            rp.DayOfMonth = i
            Fill_EndDateFields()
        Else
            TB_DayOfMonth.Text = rp.DayOfMonth.ToString
            Pronto.Audio.beep(Pronto.Audio.enBeep.err, False)
            TB_DayOfMonth.Focus()
        End If
    End Sub
    ''' <summary>
    ''' The list index is zero-based, so adding 1 gives 1 (first) to 5 (last) for GetInstanceValue.
    ''' Fill_TypeDependentFields applies the reverse step.
    ''' </summary>
    Private Sub LB_Instances_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LB_Instances.LostFocus
        rp.Instance = MyAppointment.GetInstanceValue(LB_Instances.SelectedIndex + 1)
        Fill_EndDateFields()
    End Sub

    ''' <summary>
    ''' Only user typing sets the flag. Text written by Fill_EndDateFields is ignored because
    ''' IgnorePatternEndChanges is set at that time.
    ''' </summary>
    Private Sub Tb_Occurrences_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TB_Occurrences.TextChanged
        If IgnoreControlEvents Then Exit Sub

        If Not IgnorePatternEndChanges Then
            FlagTbOccTextChanged = True
        End If
    End Sub
    ''' <summary>
    ''' Values above 999 are clamped to 999 (for example, "1500" becomes 999). Zero, negative or
    ''' non-numeric text leaves the stored count as it was. The refill at the end then shows the
    ''' count read back from the pattern.
    ''' </summary>
    Private Sub Tb_Occurrences_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TB_Occurrences.LostFocus
        If Not FlagTbOccTextChanged Then Exit Sub

        Dim i As Int32

        Try
            i = Convert.ToInt32(TB_Occurrences.Text)
            If i > 999 Then i = 999
            If i > 0 Then
                ' if an invalid value shgould be entered, we don't overwrite the old value
                app.RecurrencePattern.Occurrences = i
            End If
        Catch ex As Exception
        End Try
        FlagTbOccTextChanged = False
        Fill_EndDateFields()
    End Sub
    Private Sub Tb_PatternEnd_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TB_PatternEnd.TextChanged
        If IgnoreControlEvents Then Exit Sub

        If Not IgnorePatternEndChanges Then
            FlagTbEndTextChanged = True
        End If
    End Sub
    ''' <summary>
    ''' The date is taken only when Str2Date reports a recognised format. A date earlier than the
    ''' pattern start is ignored but the fields are still refilled. Unrecognised text is left as
    ''' typed and is not refilled.
    ''' </summary>
    Private Sub Tb_PatternEnd_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TB_PatternEnd.LostFocus
        If Not FlagTbEndTextChanged Then Exit Sub

        Dim d As DateTime
        Dim RawDateFormat As Boolean

        d = Pronto.DateTime.Str2Date(TB_PatternEnd.Text, RawDateFormat)
        If RawDateFormat Then
            If d.Date.CompareTo(rp.PatternStartDate.Date) >= 0 Then
                rp.PatternEndDate = d
                ' After a new end date is set, the occurrence count read back from the pattern is
                ' capped at 999, the same upper limit the occurrences box uses.
                If rp.Occurrences > 999 Then rp.Occurrences = 999
            End If
            Fill_EndDateFields()
        End If

        FlagTbEndTextChanged = False
    End Sub

    ''' <summary>where do we get this from?</summary>
    ''' <remarks></remarks>
    Private Sub Fill_Listboxes()
        ' The items are assigned by index, so the designer lists must already hold six and five
        ' entries. The type order has to match the RecurrenceTypeInd mapping, and the instance
        ' order has to match the index+1 step used for instances.
        LB_Type.Items.Item(0) = str.Type_daily
        LB_Type.Items.Item(1) = str.Type_weekly
        LB_Type.Items.Item(2) = str.Type_monthly
        LB_Type.Items.Item(3) = str.Type_month_nth
        LB_Type.Items.Item(4) = str.Type_yearly
        LB_Type.Items.Item(5) = str.Type_year_nth

        LB_Instances.Items.Item(0) = str.Instance_first
        LB_Instances.Items.Item(1) = str.Instance_second
        LB_Instances.Items.Item(2) = str.Instance_third
        LB_Instances.Items.Item(3) = str.Instance_fourth
        LB_Instances.Items.Item(4) = str.Instance_last
    End Sub
    ''' <summary>
    ''' Runs only from Show under IgnoreControlEvents. Setting the list index therefore just
    ''' displays the type and does not reset defaults.
    ''' </summary>
    Private Sub fill_lines()
        Dim rt As RecurrenceType = rp.RecurrenceType

        LB_Type.SelectedIndex = RecurrenceTypeInd

        Fill_TypeDependentFields()

        Fill_EndDateFields()
    End Sub
    ''' <summary>
    ''' daily             interval
    ''' weekly            interval, daysOfWeekMask
    ''' monthly           interval, dayOfMonth
    ''' month-nth         interval, instance, daysOfWeekMask
    ''' yearly            monthOfYear, dayOfMonth
    ''' year-nth          monthOfYear, instance, daysOfWeekMask
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Fill_TypeDependentFields()
        ' The Enabled state set here is also what read_lines uses to decide which fields to
        ' validate and write back, so the two methods must agree on which fields belong to each
        ' type.
        Dim rt As RecurrenceType = rp.RecurrenceType

        ' Interval
        If rt = RecurrenceType.Yearly OrElse rt = RecurrenceType.YearlyNth Then
            TB_Interval.Enabled = False
        Else
            TB_Interval.Enabled = True
            Select Case rt
                Case RecurrenceType.Daily : L_Interval.Text = str.Interval_daily
                Case RecurrenceType.Weekly : L_Interval.Text = str.Interval_weekly
                Case RecurrenceType.Monthly, RecurrenceType.MonthNth : L_Interval.Text = str.Interval_monthly
            End Select
            TB_Interval.Text = rp.Interval.ToString
        End If

        ' MonthOfYear
        If rt = RecurrenceType.Yearly OrElse rt = RecurrenceType.YearlyNth Then
            TB_MonthOfYear.Enabled = True
            TB_MonthOfYear.Text = (MyAppointment.GetMonthNum(rp.MonthOfYear)).ToString
        Else
            TB_MonthOfYear.Enabled = False
        End If

        ' DayOfMonth
        If rt = RecurrenceType.Monthly OrElse rt = RecurrenceType.Yearly Then
            TB_DayOfMonth.Enabled = True
            TB_DayOfMonth.Text = rp.DayOfMonth.ToString
        Else
            TB_DayOfMonth.Enabled = False
        End If

        ' Instance
        If rt = RecurrenceType.MonthNth OrElse rt = RecurrenceType.YearlyNth Then
            LB_Instances.Enabled = True
            ' Inverse of the index+1 mapping: an instance value of 1 selects the first list entry.
            LB_Instances.SelectedIndex = CType(rp.Instance, Int32) - 1
        Else
            LB_Instances.Enabled = False
        End If

        ' DaysOfWeek
        If rt = RecurrenceType.Weekly OrElse rt = RecurrenceType.MonthNth OrElse rt = RecurrenceType.YearlyNth Then
            Fill_DayOfWeek(True)
        Else
            Fill_DayOfWeek(False)
        End If
    End Sub
    ''' <summary>
    ''' The parameter controls Enabled only. When the boxes are disabled, their check states are
    ''' kept and not cleared. The seven boxes are always switched together, which lets read_lines
    ''' test CB_Su alone.
    ''' </summary>
    Private Sub Fill_DayOfWeek(ByVal visible As Boolean)
        CB_Mo.Enabled = visible
        CB_Tu.Enabled = visible
        CB_We.Enabled = visible
        CB_Th.Enabled = visible
        CB_Fr.Enabled = visible
        CB_Sa.Enabled = visible
        CB_Su.Enabled = visible

        If Not visible Then Exit Sub

        Dim dow As DaysOfWeek = rp.DaysOfWeekMask

        ' Each box reflects one bit of the mask. For example, a mask holding only the Monday and
        ' Friday bits checks CB_Mo and CB_Fr and clears the other five.
        CB_Su.Checked = Not (CType(dow, Int32) And CType(DaysOfWeek.Sunday, Int32)) = 0
        CB_Mo.Checked = Not (CType(dow, Int32) And CType(DaysOfWeek.Monday, Int32)) = 0
        CB_Tu.Checked = Not (CType(dow, Int32) And CType(DaysOfWeek.Tuesday, Int32)) = 0
        CB_We.Checked = Not (CType(dow, Int32) And CType(DaysOfWeek.Wednesday, Int32)) = 0
        CB_Th.Checked = Not (CType(dow, Int32) And CType(DaysOfWeek.Thursday, Int32)) = 0
        CB_Fr.Checked = Not (CType(dow, Int32) And CType(DaysOfWeek.Friday, Int32)) = 0
        CB_Sa.Checked = Not (CType(dow, Int32) And CType(DaysOfWeek.Saturday, Int32)) = 0
    End Sub
    ''' <summary>
    ''' The guard flag is set around the text writes so that the TextChanged handlers do not mark
    ''' them as user edits. With no end date, both boxes are disabled and their old text is left
    ''' unchanged.
    ''' </summary>
    Private Sub Fill_EndDateFields()
        IgnorePatternEndChanges = True
        CB_NoEndDate.Checked = rp.NoEndDate
        If rp.NoEndDate Then
            TB_PatternEnd.Enabled = False
            TB_Occurrences.Enabled = False
        Else
            TB_PatternEnd.Enabled = True
            TB_Occurrences.Enabled = True
            TB_PatternEnd.Text = Pronto.DateTime.Date2Str(rp.PatternEndDate)
            TB_Occurrences.Text = rp.Occurrences.ToString
        End If
        IgnorePatternEndChanges = False
    End Sub

    ''' <summary>
    ''' Checking the box sets NoEndDate. Unchecking gives the pattern a concrete end by setting 10
    ''' occurrences. The refill then shows whatever end date and count the pattern reports.
    ''' </summary>
    Private Sub ChangeEndDateSettings(ByVal NoEndDate As Boolean)
        If NoEndDate Then
            rp.NoEndDate = True
        Else
            rp.Occurrences = 10
        End If

        Fill_EndDateFields()
    End Sub
    ''' <summary>
    ''' done with OK is raised only if every enabled field is valid and TestPatternStartDate(app,
    ''' False) succeeds. Otherwise a message opens, and MB_done may still raise done after a Yes
    ''' answer.
    ''' </summary>
    Private Sub SaveAndExit()
        Dim err_code As Integer

        err_code = read_lines()
        Select Case err_code
            Case 0 ' success
                If MyAppointment.TestPatternStartDate(app, False) Then
                    RaiseEvent done(Windows.Forms.DialogResult.OK, app)
                Else
                    ShowMB(5)
                End If
            Case 1, 2, 3, 4
                ShowMB(err_code)
        End Select
    End Sub
    ''' <summary>
    ''' Fields are checked in a fixed order and the code of the first failure is returned. Fields
    ''' that passed earlier are already written into rp. For example, interval "5" and month "13"
    ''' store 5 and then return 2.
    ''' </summary>
    Private Function read_lines() As Integer
        ' This is an ugly programming style, but it reduces the nesting depth.
        ' better make sure, that the recurrence type matches the start date
        Dim i As Integer

        ' check and set TB_Interval
        If TB_Interval.Enabled Then
            If ReadAndTest_Int32(i, TB_Interval.Text, 1, 999) Then
                rp.Interval = i
            Else
                Return 1
            End If
        End If

        ' check and set TB_MonthOfYear
        If TB_MonthOfYear.Enabled Then
            If ReadAndTest_Int32(i, TB_MonthOfYear.Text, 1, 12) Then
                rp.MonthOfYear = MyAppointment.GetMonth(i)
            Else
                Return 2
            End If
        End If

        ' check and set TB_DayOfMonth
        If TB_DayOfMonth.Enabled Then
            If ReadAndTest_Int32(i, TB_DayOfMonth.Text, 1, 31) Then
                rp.DayOfMonth = i
            Else
                Return 3
            End If
        End If

        ' check and set LB_Instances
        If LB_Instances.Enabled Then
            rp.Instance = MyAppointment.GetInstanceValue(LB_Instances.SelectedIndex + 1)
        End If

        ' check and set DaysOfWeek
        If CB_Su.Enabled AndAlso Not read_DaysOfWeek() Then Return 4

        Return 0
    End Function

    ''' <summary>
    ''' ORs the flag of each checked box, so Monday and Wednesday give Monday Or Wednesday. rp is
    ''' written only when at least one day is set. The return value says whether a day was set.
    ''' </summary>
    Private Function read_DaysOfWeek() As Boolean
        Dim dow As DaysOfWeek = 0

        If CB_Su.Checked Then dow = dow Or DaysOfWeek.Sunday
        If CB_Mo.Checked Then dow = dow Or DaysOfWeek.Monday
        If CB_Tu.Checked Then dow = dow Or DaysOfWeek.Tuesday
        If CB_We.Checked Then dow = dow Or DaysOfWeek.Wednesday
        If CB_Th.Checked Then dow = dow Or DaysOfWeek.Thursday
        If CB_Fr.Checked Then dow = dow Or DaysOfWeek.Friday
        If CB_Sa.Checked Then dow = dow Or DaysOfWeek.Saturday

        If dow <> 0 Then
            rp.DaysOfWeekMask = dow
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Both bounds are inclusive, so with 1 to 999 the text "999" passes and "1000" fails.
    ''' Non-numeric or overflowing text makes Convert.ToInt32 throw, which is reported as False.
    ''' Callers use i only when the result is True.
    ''' </summary>
    Private Function ReadAndTest_Int32(ByRef i As Int32, ByVal str As String, ByVal min As Int32, ByVal max As Int32) As Boolean
        Try
            i = Convert.ToInt32(str)
        Catch ex As Exception
            Return False
        End Try

        If i < min OrElse i > max Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' MsgBox.Show returns before the user answers, so the message type is stored in MB_type for
    ''' the callback. The start-date question offers Yes/No, and the field errors offer only OK.
    ''' </summary>
    Private Sub ShowMB(ByVal type As Integer)
        Dim text As String = ""

        MB_type = type

        Select Case type
            Case 1 : text = str.err_InvalidInterval
            Case 2 : text = str.err_InvalidMonthOfYear
            Case 3 : text = str.err_InvalidDayOfMonth
            Case 4 : text = str.err_InvalidDaysOfWeek
            Case 5 : text = str.msg_CorrectStartDate
        End Select

        If type = 5 Then
            Pronto.StandardDialogs.MsgBox.Show(text, Pronto.StandardDialogs.MsgBox.enButtons.YesNo, Pronto.StandardDialogs.MsgBox.enDefaultBt.bt1, AddressOf MB_done)
        Else
            Pronto.StandardDialogs.MsgBox.Show(text, Pronto.StandardDialogs.MsgBox.enButtons.OK, Pronto.StandardDialogs.MsgBox.enDefaultBt.bt2, AddressOf MB_done)
        End If
    End Sub
    ''' <summary>
    ''' For field errors, focus goes back to the offending control (CB_Mo for the weekday mask). For
    ''' the start-date question, Yes runs TestPatternStartDate with True and closes with OK, while
    ''' No keeps the form open on the type list.
    ''' </summary>
    Private Sub MB_done(ByVal result As DialogResult)
        Select Case MB_type
            Case 1 : TB_Interval.Focus()
            Case 2 : TB_MonthOfYear.Focus()
            Case 3 : TB_DayOfMonth.Focus()
            Case 4 : CB_Mo.Focus()
        End Select

        ' Brings the form back in front after the separate message box has closed.
        Me.BringToFront()

        If MB_type = 5 Then
            Select Case result
                Case DialogResult.Yes
                    MyAppointment.TestPatternStartDate(app, True)
                    RaiseEvent done(Windows.Forms.DialogResult.OK, app)
                Case DialogResult.No
                    LB_Type.Focus()
            End Select
        End If
    End Sub

End Class
