' Lets the user delete appointments and series that ended before a chosen date. CleanUp_Settings
' holds that date and the filter choice, and it is read from and written to Calendar.xml user
' data. On OK the date is parsed and saved, the matching IDs are collected, and a Yes/No box shows
' their counts. Yes runs the deletion inside a status box, which waits until Outlook is no longer
' busy and then raises done with the counts. Any other answer raises done with zeros, and Cancel
' only hides the form.
Imports Pronto

Public Class CleanUp_Settings
    ''' <summary>
    ''' The cut-off is kept as three integers rather than a Date. OlderThan joins and splits them,
    ''' so together they must form a real calendar day.
    ''' </summary>
    Public OlderThan_Year As Integer
    Public OlderThan_Month As Integer
    Public OlderThan_Day As Integer
    Public UseFilter As Boolean
    Sub New()
        UseFilter = True
        Dim now As Date = Pronto.DateTime.GetLocalTime()
        ' The default cut-off is twenty days before today's local date, for example 24 February
        ' when today is 15 March.
        Dim dt As Date = now.Date.AddDays(-20)
        OlderThan_Year = dt.Year
        OlderThan_Month = dt.Month
        OlderThan_Day = dt.Day
    End Sub
    Public Property OlderThan() As Date
        Get
            Return New Date(OlderThan_Year, OlderThan_Month, OlderThan_Day)
        End Get
        Set(ByVal Value As Date)
            OlderThan_Year = Value.Year
            OlderThan_Month = Value.Month
            OlderThan_Day = Value.Day
        End Set
    End Property

End Class

Public Class CleanUp


    Private WithEvents FormReader As Pronto.FormReader
    Dim sett As CleanUp_Settings
    'Objects to store results
    Dim IDsToBeDeleted As ArrayList
    Dim AppCnt, SerCnt As Integer

    ''' <summary>
    '''  done event
    ''' </summary>
    ''' <param name="result">As DialogResult</param>
    ''' <param name="AppCnt">As Integer</param>
    ''' <param name="SerCnt">As Integer</param>
    ''' <remarks></remarks>
    Event done(ByVal result As DialogResult, ByVal AppCnt As Integer, ByVal SerCnt As Integer)

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        MyNew()
    End Sub


    Private Sub MyNew()
        'Read
        sett = New CleanUp_Settings
        ' Runs after the defaults are set, so any values it supplies replace them before
        ' fillcontrols shows them.
        Pronto.FormReader.ReadUserData(sett, "Calendar.xml", "")
        'Mask
        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Calendar.xml", Nothing)
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With
    End Sub


    Public Overloads Sub Show()
        fillcontrols()
        TB_Date.Focus()
        ActiveControl = TB_Date
        MyBase.Show()
    End Sub

    Private Sub Bt_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        ' Saved because ShowAll may be forced on below; it is restored before the question is
        ' asked.
        Dim bShowAll As Boolean = MyFilter.ShowAll


        ' readcontrols returns 1 when the text is not a date, which takes this branch. It refills
        ' the box with the last valid date and reports the error.
        If (readcontrols()) Then
            fillcontrols()
            TB_Date.Focus()
            StandardDialogs.MsgBox.Show(Calendar.strings.err_InvalidDate, StandardDialogs.MsgBox.enButtons.btOK, StandardDialogs.MsgBox.enDefaultBt.bt2, Nothing)
        Else
            'Write
            Pronto.FormReader.WriteUserData(sett, "Calendar.xml", "")

            'Delete
            If sett.UseFilter = False Then
                ' With the filter unchecked, ShowAll is forced on so the filter does not narrow
                ' the search for old items.
                MyFilter.ShowAll = True
            End If
            Dim ended_before As Date = sett.OlderThan
            Audio.BusyBeep_Start(Threading.ThreadPriority.Highest, "Progress.wav", False)
            Dim ods_apps As ArrayList = SortedApps.CheckOldApps(ended_before, MyFilter)
            Dim ods_rapps As ArrayList = SortedApps.CheckOldRApps(ended_before, MyFilter)
            Audio.BusyBeep_Stop(False)
            ' Single appointments go first, then series, and DoWork later deletes this whole list.
            IDsToBeDeleted = New ArrayList
            IDsToBeDeleted.AddRange(ods_apps)
            IDsToBeDeleted.AddRange(ods_rapps)

            'Ask
            MyFilter.ShowAll = bShowAll
            Dim msg As String = Calendar.strings.Msg_Delete_APP_AppointmentsAnd_SER_SeriesOlderThan_DATE_
            msg = msg.Replace("_APP_", ods_apps.Count.ToString)
            msg = msg.Replace("_SER_", ods_rapps.Count.ToString)
            msg = msg.Replace("_DATE_", Pronto.DateTime.Date2Str(sett.OlderThan))
            StandardDialogs.MsgBox.Show(msg, StandardDialogs.MsgBox.enButtons.btYesNo, StandardDialogs.MsgBox.enDefaultBt.bt2, AddressOf MsgBoxDone)
        End If
    End Sub


    Private Sub BtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        Me.Hide()
    End Sub


    Private Sub MsgBoxDone(ByVal result As DialogResult)
        Select Case result
            Case DialogResult.Yes
                ' DoWork performs the deletion, IsWorkDone is polled to decide when it has
                ' finished, and StatusBox_Callback then reports the counts.
                StandardDialogs.StatusBox.Show(Calendar.strings.Msg_CleaningUp, Calendar.strings.Msg_CleaningUp, New StandardDialogs.StatusBox.fnDoWork(AddressOf DoWork), Nothing, New StandardDialogs.StatusBox.fnStatusBox_WorkDone(AddressOf IsWorkDone), AddressOf StatusBox_Callback, 1500, 0, 500)
            ' Any answer other than Yes reports zero counts.
            Case Else
                RaiseEvent done(DialogResult.Cancel, 0, 0)
                Me.Hide()
        End Select
    End Sub


    Private Sub DoWork(ByVal cookie As Object)
        Audio.BusyBeep_Start(Threading.ThreadPriority.Highest, "Progress.wav", False)
        ' The counters passed here are the ones StatusBox_Callback reports in done.
        SortedApps.DeleteApps(IDsToBeDeleted, AppCnt, SerCnt)
        ' Marking Outlook busy makes IsWorkDone return False until IsBusy clears.
        Applications.Outlook.SetBusy()
    End Sub


    Private Function IsWorkDone() As Boolean
        If (Applications.Outlook.IsBusy()) Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Sub StatusBox_Callback(ByVal result As DialogResult)
        Audio.BusyBeep_Stop(False)
        RaiseEvent done(DialogResult.OK, AppCnt, SerCnt)
        Me.Hide()
    End Sub


    Private Sub fillcontrols()
        TB_Date.Text = Pronto.DateTime.Date2Str(sett.OlderThan)
        CB_UseFilter.Checked = sett.UseFilter
    End Sub

    ''' <summary>
    ''' Returns 0 on success and 1 when the text is not a date. UseFilter is stored either way, but
    ''' OlderThan keeps its old value when parsing fails.
    ''' </summary>
    Private Function readcontrols() As Integer
        sett.UseFilter = CB_UseFilter.Checked
        Dim db As Date
        Dim b As Boolean
        db = Pronto.DateTime.Str2Date(TB_Date.Text, b)
        If b = False Then
            Return 1  'conversion failure
        Else
            sett.OlderThan = db
            Return 0
        End If
    End Function

End Class
