Imports System.Reflection
Imports InTheHand.WindowsMobile.PocketOutlook
Imports ProntoAppsCS

''' <summary>
''' Reaches the calendar as the shell built it: its form, its dialogs and controls (by name), and the
''' appointment store. Call these on the interface thread (Ui.Run).
''' </summary>
Public Module Cal

    Public Function Form() As Calendar
        For Each m As Pronto.AppManager In Pronto.AppManager.Registered
            If TypeOf m.Owner Is Calendar Then Return DirectCast(m.Owner, Calendar)
        Next
        Throw New InvalidOperationException("no calendar registered")
    End Function

    ''' <summary>A control, menu item or dialog of obj by its name in the code.</summary>
    Public Function Member(ByVal obj As Object, ByVal name As String) As Object
        Const flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
        Dim p As PropertyInfo = obj.GetType().GetProperty(name, flags)
        If p IsNot Nothing Then Return p.GetValue(obj, Nothing)
        Return obj.GetType().GetField(name, flags).GetValue(obj)
    End Function

    Public Sub Click(ByVal obj As Object, ByVal name As String)
        Dim target As Object = Member(obj, name)
        If TypeOf target Is MenuItem Then DirectCast(target, MenuItem).PerformClick() Else DirectCast(target, Button).PerformClick()
    End Sub

    ''' <summary>Jumps to the day as the user does: jump to, the date, OK.</summary>
    Public Sub JumpTo(ByVal d As Date)
        Click(Form(), "MI_JumpTo")
        SetText(Member(Form(), "frmInputDate"), "TB_Date", Pronto.DateTime.Date2Str(d))
        Click(Member(Form(), "frmInputDate"), "BT_OK")
    End Sub

    Public Sub SetText(ByVal obj As Object, ByVal name As String, ByVal text As String)
        DirectCast(Member(obj, name), Control).Text = text
    End Sub

    Public Sub Check(ByVal obj As Object, ByVal name As String, ByVal value As Boolean)
        DirectCast(Member(obj, name), CheckBox).Checked = value
    End Sub

    ''' <summary>What the braille display shows.</summary>
    Public Function Shown() As String
        Return DirectCast(Member(Form(), "TB_Calendar"), Control).Text
    End Function

    Public Function Items() As AppointmentCollection
        Return Pronto.Applications.Outlook.OutlookSession.Appointments.Items
    End Function

    ''' <summary>An empty store and filter, and the view's default lists.</summary>
    Public Sub Reset()
        Items.Clear()
        mCalendar.SortedApps.Clear()
        mCalendar.MyFilter.ShowAll = True
        Pronto.FormReader.WriteUserData(mCalendar.MyFilter, "Calendar.xml", "Calendar_Filter")
        mCalendar.ShownMyApp = Nothing
        DirectCast(Member(Form(), "View"), ShownParameters).SetAllToDefaults()
    End Sub

    Public Function Add(ByVal subject As String, ByVal start As Date, ByVal minutes As Integer) As Appointment
        Dim a As Appointment = Items.AddNew()
        a.Subject = subject
        a.Start = start
        a.End = start.AddMinutes(minutes)
        a.Update()
        Return a
    End Function

    ''' <summary>The starts of the (at most n) entries the calendar steps through from the given time on.</summary>
    Public Function Steps(ByVal from As Date, ByVal n As Integer) As String
        Dim found As New List(Of String)
        mCalendar.JumpToTime(from)
        Do While mCalendar.ShownMyApp IsNot Nothing AndAlso found.Count < n
            found.Add(mCalendar.ShownMyApp.InstStart.ToString("yyyy-MM-dd HH:mm"))
            If Not mCalendar.nextApp(False, Nothing, mCalendar.MyFilter) Then Exit Do
        Loop
        Return String.Join(" ", found.ToArray())
    End Function

End Module
