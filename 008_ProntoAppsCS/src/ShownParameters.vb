Imports InTheHand.WindowsMobile.PocketOutlook

''' <summary>
''' The view settings: which data, in which order, the calendar shows in braille and speaks, for an
''' appointment and for a day without one. BrlString and SpeechString build the main screen's texts. The
''' dialog edits one list (init, Show): an entry is shown or hidden and moved up or down; OK saves the
''' lists in Calendar.xml, section ShownParameters.
''' </summary>
Public Class ShownParameters

    Public Enum enListType
        Appointments_braille
        Appointments_speech
        Date_braille
        Date_speech
    End Enum

    ''' <summary>
    ''' Defaults only; LocalizeStrings overwrites them from Calendar.xml. _X_ and _Y_ are replaced by
    ''' numbers, so a translation has to keep them.
    ''' </summary>
    Private Class ShownParameters_Strings
        Public Title_Appointments_braille As String = "appointments in braille"
        Public Title_Appointments_speech As String = "appointments in speech"
        Public Title_Date_braille As String = "date in braille"
        Public Title_Date_speech As String = "date in speech"
        Public Caption_ShownDayOfWeek As String = "day of week"
        Public Caption_ShownDate As String = "date"
        Public Caption_ShownTime As String = "time"
        Public Caption_ShownWeek As String = "week number"
        Public Caption_Subject As String = "subject"
        Public Caption_StartTimeDate As String = "start"
        Public Caption_EndTimeDate As String = "end"
        Public Caption_Location As String = "location"
        Public Caption_BusyStatus As String = "busy status"
        Public Caption_IsRecurring As String = "recurring"
        Public Caption_IsContinuation As String = "continuation"
        Public Caption_IsException As String = "exception"
        Public Caption_AlarmSet As String = "alarm"
        Public Caption_NumOfDay As String = "day of a long appointment"
        Public Caption_HasNote As String = "note"
        Public Caption_HasCategory As String = "categories"
        Public Caption_IsPrivate As String = "private"
        Public Week_X_ As String = "week _X_"
        Public Until_X_ As String = "until _X_"
        Public Recurring As String = "recurring"
        Public Continuation As String = "continued"
        Public Exception As String = "changed"
        Public Alarm As String = "alarm"
        Public Day_X_of_Y_ As String = "day _X_ of _Y_"
        Public Note As String = "note"
        Public PrivateAppointment As String = "private"
        Public BusyStatus_Free As String = "free"
        Public BusyStatus_Tentative As String = "tentative"
        Public BusyStatus_Busy As String = "busy"
        Public BusyStatus_OutOfOffice As String = "out of office"
    End Class

    ''' <summary>
    ''' One text per list: the types (enCalOutType numbers) in their order, each followed by + (shown) or
    ''' - (hidden). An empty text stands for the default list.
    ''' </summary>
    Private Class ShownParameters_Settings
        Public Appointments_braille As String = ""
        Public Appointments_speech As String = ""
        Public Date_braille As String = ""
        Public Date_speech As String = ""
    End Class

    Private Const DefaultAppointmentList As String = "0+ 1+ 5+ 6+ 4+ 7+ 9+ 11+ 10+ 12+ 2- 3- 8- 13- 14- 15- 16-"
    Private Const DefaultDateList As String = "0+ 1+ 3+ 2-"

    ''' <summary>
    ''' The list the dialog edits; clsViewItem numbers its entries by their place in it.
    ''' </summary>
    Public Shared List As ArrayList

    Public Event done(ByVal result As DialogResult)

    Private WithEvents FormReader As Pronto.FormReader
    Private str As ShownParameters_Strings
    Private sett As ShownParameters_Settings
    Private Captions() As String
    Private Lists(3) As ArrayList
    Private ListType As enListType

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        MyNew()
    End Sub

    Private Sub MyNew()
        str = New ShownParameters_Strings
        sett = New ShownParameters_Settings
        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Calendar.xml", Nothing)
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
            .LocalizeStrings(str, "Calendar.xml", "")
        End With
        Pronto.FormReader.ReadUserData(sett, "Calendar.xml", "ShownParameters")

        ' In the order of enCalOutType.
        Captions = New String() {str.Caption_ShownDayOfWeek, str.Caption_ShownDate, str.Caption_ShownTime, str.Caption_ShownWeek, _
            str.Caption_Subject, str.Caption_StartTimeDate, str.Caption_EndTimeDate, str.Caption_Location, str.Caption_BusyStatus, _
            str.Caption_IsRecurring, str.Caption_IsContinuation, str.Caption_IsException, str.Caption_AlarmSet, str.Caption_NumOfDay, _
            str.Caption_HasNote, str.Caption_HasCategory, str.Caption_IsPrivate}
        LoadLists()
    End Sub

    Private Sub LoadLists()
        Dim texts() As String = {sett.Appointments_braille, sett.Appointments_speech, sett.Date_braille, sett.Date_speech}
        For i As Integer = 0 To 3
            Dim s As String = texts(i)
            If s = "" Then s = If(i < enListType.Date_braille, DefaultAppointmentList, DefaultDateList)
            Lists(i) = New ArrayList
            For Each entry As String In s.Split(" "c)
                Dim t As enCalOutType = CType(CInt(entry.Substring(0, entry.Length - 1)), enCalOutType)
                Lists(i).Add(New clsViewItem(t, Captions(t), entry.EndsWith("+")))
            Next
        Next
    End Sub

    Private Sub SaveLists()
        Dim texts(3) As String
        For i As Integer = 0 To 3
            Dim entries As New List(Of String)
            For Each item As clsViewItem In Lists(i)
                entries.Add(CInt(item.type).ToString & If(item.visible, "+", "-"))
            Next
            texts(i) = String.Join(" ", entries.ToArray())
        Next
        sett.Appointments_braille = texts(0)
        sett.Appointments_speech = texts(1)
        sett.Date_braille = texts(2)
        sett.Date_speech = texts(3)
        Pronto.FormReader.WriteUserData(sett, "Calendar.xml", "ShownParameters")
    End Sub

    Public Sub SetAllToDefaults()
        sett = New ShownParameters_Settings
        LoadLists()
        SaveLists()
    End Sub

    ''' <summary>
    ''' Prepares the dialog for one list. It edits copies, so Cancel keeps the saved list.
    ''' </summary>
    Public Sub init(ByVal type As enListType)
        ListType = type
        List = New ArrayList
        For Each item As clsViewItem In Lists(type)
            List.Add(New clsViewItem(item.type, item.text, item.visible))
        Next
        Me.Text = New String() {str.Title_Appointments_braille, str.Title_Appointments_speech, str.Title_Date_braille, str.Title_Date_speech}(type)
        FillListBox(0)
    End Sub

    Public Overloads Sub Show()
        LB_Items.Focus()
        ActiveControl = LB_Items
        MyBase.Show()
    End Sub

    Private Sub FillListBox(ByVal index As Integer)
        LB_Items.Items.Clear()
        LB_Items.Items.AddRange(List.ToArray())
        LB_Items.SelectedIndex = index
        LB_Items.Focus()
    End Sub

    Private Sub BT_ShowHide_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_ShowHide.Click
        Dim item As clsViewItem = CType(List(LB_Items.SelectedIndex), clsViewItem)
        item.visible = Not item.visible
        FillListBox(LB_Items.SelectedIndex)
    End Sub

    Private Sub BT_Up_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Up.Click, BT_Down.Click
        Dim i As Integer = LB_Items.SelectedIndex
        Dim j As Integer = If(sender Is BT_Up, i - 1, i + 1)
        If j < 0 OrElse j >= List.Count Then Exit Sub
        Dim item As Object = List(i)
        List(i) = List(j)
        List(j) = item
        FillListBox(j)
    End Sub

    Private Sub Bt_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        Lists(ListType) = New ArrayList(List)
        SaveLists()
        RaiseEvent done(DialogResult.OK)
        Me.Hide()
    End Sub

    Private Sub BtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        RaiseEvent done(DialogResult.Cancel)
        Me.Hide()
    End Sub

    ''' <summary>
    ''' The braille line for the shown date and entry; with no entry the date list is used.
    ''' </summary>
    Public Function BrlString(ByVal ShownDate As Date, ByVal entry As mCalendar.MyApp) As String
        Return Compose(ShownDate, entry, If(entry Is Nothing, enListType.Date_braille, enListType.Appointments_braille), True)
    End Function

    Public Function SpeechString(ByVal ShownDate As Date, ByVal entry As mCalendar.MyApp) As String
        Return Compose(ShownDate, entry, If(entry Is Nothing, enListType.Date_speech, enListType.Appointments_speech), False)
    End Function

    Private Function Compose(ByVal d As Date, ByVal entry As mCalendar.MyApp, ByVal type As enListType, ByVal braille As Boolean) As String
        Dim parts As New List(Of String)
        For Each item As clsViewItem In Lists(type)
            If item.visible Then
                Dim s As String = Part(item.type, d, entry, braille)
                If s <> "" Then parts.Add(s)
            End If
        Next
        Return String.Join(" ", parts.ToArray())
    End Function

    ''' <summary>
    ''' One field as text; a flag that is not set gives "". An exception shows its own texts.
    ''' </summary>
    Private Function Part(ByVal t As enCalOutType, ByVal d As Date, ByVal entry As mCalendar.MyApp, ByVal braille As Boolean) As String
        Dim fmt As Globalization.DateTimeFormatInfo = Pronto.Strings.MyCultureInfo.DateTimeFormat
        Select Case t
            Case enCalOutType.ShownDayOfWeek : Return If(braille, fmt.AbbreviatedDayNames(d.DayOfWeek), fmt.DayNames(d.DayOfWeek))
            Case enCalOutType.ShownDate : Return Pronto.DateTime.Date2Str(d)
            Case enCalOutType.ShownTime : Return Pronto.DateTime.Time2HMStr(d)
            Case enCalOutType.ShownWeek : Return str.Week_X_.Replace("_X_", mCalendar.GetWeekOfYear(d).ToString)
        End Select
        If entry Is Nothing Then Return ""

        Dim a As Appointment = If(entry.IsException, entry.exception.AppointmentItem, entry.app)
        Select Case t
            Case enCalOutType.Subject : Return a.Subject
            Case enCalOutType.StartTimeDate : Return TimeDate(entry.OccStart, d)
            Case enCalOutType.EndTimeDate : Return str.Until_X_.Replace("_X_", TimeDate(entry.OccEnd, entry.OccStart))
            Case enCalOutType.Location : Return a.Location
            Case enCalOutType.BusyStatus
                Return New String() {str.BusyStatus_Free, str.BusyStatus_Tentative, str.BusyStatus_Busy, str.BusyStatus_OutOfOffice}(a.BusyStatus)
            Case enCalOutType.IsRecurring : Return If(entry.IsRecurring, str.Recurring, "")
            Case enCalOutType.IsContinuation : Return If(entry.IsContinuation, str.Continuation, "")
            Case enCalOutType.IsException : Return If(entry.IsException, str.Exception, "")
            Case enCalOutType.AlarmSet : Return If(a.ReminderSet, str.Alarm, "")
            Case enCalOutType.NumOfDay
                ' Only for an entry over several days, e.g. "day 2 of 3".
                Dim days As Integer = (entry.OccEnd.AddTicks(-1).Date - entry.OccStart.Date).Days + 1
                If days < 2 Then Return ""
                Return str.Day_X_of_Y_.Replace("_X_", ((entry.InstStart.Date - entry.OccStart.Date).Days + 1).ToString).Replace("_Y_", days.ToString)
            Case enCalOutType.HasNote : Return If(Pronto.Applications.Outlook.GetBodyInkString(a) <> "", str.Note, "")
            Case enCalOutType.HasCategory : Return a.Categories
            Case enCalOutType.IsPrivate : Return If(a.Sensitivity = Sensitivity.Private, str.PrivateAppointment, "")
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The time, followed by the date when it is not on the day of ref.
    ''' </summary>
    Private Function TimeDate(ByVal t As Date, ByVal ref As Date) As String
        Dim s As String = Pronto.DateTime.Time2HMStr(t)
        If t.Date <> ref.Date Then s &= " " & Pronto.DateTime.Date2Str(t)
        Return s
    End Function

End Class
