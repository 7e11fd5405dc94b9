' Exports the calendar's appointments and recurring series within a date range to an XML file.
' Show fills the controls from persisted settings. The OK handler validates and saves them, then
' collects matching items, with the filter optionally bypassed, and asks for confirmation showing
' the counts. On OK, MsgBoxDone starts a StatusBox that runs DoWork to write the file, and
' StatusBox_Callback reports the outcome. The two item lists carry data from the OK click to the
' write, and each path that hides the form raises done first.
Imports System.IO
Imports System.Threading
Imports Pronto
Imports Pronto.StandardDialogs
Imports Pronto.DateTime
Imports Pronto.Applications.Outlook
Imports Pronto.Audio

Partial Public Class Export
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Persisted settings for this form; the dates are held as separate year, month and day
    ''' integers that the Date properties rebuild and split, defaulting to a range from 1900 to
    ''' 2100.
    ''' </summary>
    Private Class Export_Settings
        Public Date1_Y As Integer = 1900
        Public Date1_M As Integer = 1
        Public Date1_D As Integer = 1
        Public Date2_Y As Integer = 2100
        Public Date2_M As Integer = 1
        Public Date2_D As Integer = 1
        Public UseFilter As Boolean = True
        Public Filename As String = "Storage Card\CalendarData.xml"

        Public Property Date1() As Date
            Get
                ' Constructing the Date throws if the stored fields do not form a valid calendar
                ' date.
                Return New Date(Date1_Y, Date1_M, Date1_D)
            End Get
            Set(ByVal value As Date)
                Date1_Y = value.Year
                Date1_M = value.Month
                Date1_D = value.Day
            End Set
        End Property

        Public Property Date2() As Date
            Get
                Return New Date(Date2_Y, Date2_M, Date2_D)
            End Get
            Set(ByVal value As Date)
                Date2_Y = value.Year
                Date2_M = value.Month
                Date2_D = value.Day
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Loaded once in MyNew and updated by readcontrols on each OK click.
    ''' </summary>
    Private sett As Export_Settings

    Private WithEvents FormReader As FormReader
    Private WithEvents SaveAs As SaveAsDlg
    ''' <summary>
    ''' Reports the result plus the appointment and series counts; cancel and failure paths pass
    ''' zero for both.
    ''' </summary>
    Public Event done(ByVal result As DialogResult, _
                       ByVal AppCnt As Integer, _
                       ByVal SerCnt As Integer)

    ''' <summary>
    ''' Filled on OK, written by DoWork, and cleared after the callback or on cancel.
    ''' </summary>
    Private ExportedApps As New ArrayList
    Private ExportedRApps As New ArrayList
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        MyNew()
    End Sub
    Private Sub MyNew()
        sett = New Export_Settings
        ' Stored values overwrite the defaults before any control is filled.
        Pronto.FormReader.ReadUserData(sett, "Calendar.xml", "")

        Me.FormReader = New FormReader(Me, False)
        With FormReader
            .LocalizeControls("Calendar.xml", Nothing)
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With
        Me.SaveAs = New StandardDialogs.SaveAsDlg
    End Sub
    Overloads Sub Show()
        ' Refilling on every Show makes the form display the last saved settings rather than
        ' leftover text.
        fillcontrols()
        TB_Date1.Focus()
        ActiveControl = TB_Date1
        MyBase.Show()
    End Sub
    Private Sub Bt_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_OK.Click

        ' readcontrols returns 0 for valid input, 1 for a bad first date, 2 for a bad second date,
        ' and 3 when the second date is not after the first.
        Dim Err As Integer = readcontrols()

        ' save new settings 
        Pronto.FormReader.WriteUserData(sett, "Calendar.xml", "")

        Select Case Err
            Case 0
            Case 1
                ' fillcontrols replaces the invalid text with the last valid date held in sett.
                fillcontrols()
                TB_Date1.Focus()
                StandardDialogs.MsgBox.Show(Calendar.strings.err_InvalidDate, _
                                            MsgBox.enButtons.Ok, _
                                            MsgBox.enDefaultBt.bt1, _
                                            Nothing)
                Exit Sub
            Case 2, 3
                fillcontrols()
                TB_Date2.Focus()
                StandardDialogs.MsgBox.Show(Calendar.strings.err_InvalidDate, _
                                            MsgBox.enButtons.Ok, _
                                            MsgBox.enDefaultBt.bt1, _
                                            Nothing)

                Exit Sub
        End Select

        ' ShowAll is saved and restored so that bypassing the filter for the export does not
        ' change the calendar's own filter state.
        Dim PrevFilterSetting As Boolean = mCalendar.MyFilter.ShowAll

        If sett.UseFilter = False Then
            mCalendar.MyFilter.ShowAll = True
        End If
        BusyBeep_Start(ThreadPriority.Highest, "Progress.wav", False)
        ExportedApps = mCalendar.SortedApps.GetApps(sett.Date1, sett.Date2, mCalendar.MyFilter)
        ExportedRApps = mCalendar.SortedApps.GetRApps(sett.Date1, sett.Date2, mCalendar.MyFilter)

        mCalendar.MyFilter.ShowAll = PrevFilterSetting ' set back the filter
        BusyBeep_Stop(False)

        Dim Msg As String
        If File.Exists(sett.Filename) Then
            Msg = Calendar.strings.Msg_OverwriteFile_FILE_With_APP_AppointmentsAnd_SER_Series
        Else
            Msg = Calendar.strings.Msg_Export_APP_AppointmentsAnd_SER_SeriesToFile_FILE_
        End If
        ' The placeholders are replaced with the counts, so 12 appointments turn "_APP_" into
        ' "12". "_FILE_" receives only the bare name, so "Storage Card\CalendarData.xml" shows as
        ' "CalendarData".
        Msg = Msg.Replace("_APP_", ExportedApps.Count.ToString)
        Msg = Msg.Replace("_SER_", ExportedRApps.Count.ToString)
        Msg = Msg.Replace("_FILE_", Path.GetFileNameWithoutExtension(sett.Filename))
        StandardDialogs.MsgBox.Show(Msg, _
                                    MsgBox.enButtons.OkCancel, _
                                    MsgBox.enDefaultBt.bt1, _
                                    AddressOf MsgBoxDone)

    End Sub

    Private Sub BT_Browse_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Browse.Click
        ' The dialog opens in the folder of whatever path is currently typed.
        SaveAs.Directory = System.IO.Path.GetDirectoryName(TB_Filename.Text)
        SaveAs.Show(System.IO.Path.GetFileNameWithoutExtension(TB_Filename.Text))
    End Sub
    Private Sub BtCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        RaiseEvent done(Windows.Forms.DialogResult.Cancel, 0, 0)
        Me.Hide()
    End Sub

    Private Sub MsgBoxDone(ByVal result As Windows.Forms.DialogResult)
        Dim success As Boolean = False

        Select Case result
            Case Windows.Forms.DialogResult.OK
                ' StatusBox is given DoWork as the work, IsWorkDone as the completion check and
                ' StatusBox_Callback as the completion handler.
                StatusBox.Show(Calendar.strings.Msg_Exporting, _
                               Calendar.strings.Msg_Exporting, _
                               AddressOf DoWork, _
                               Nothing, _
                               AddressOf IsWorkDone, _
                               AddressOf StatusBox_Callback, _
                               1500, _
                               0, _
                               500)

            Case Else
                ExportedApps.Clear()
                ExportedRApps.Clear()
                RaiseEvent done(Windows.Forms.DialogResult.Cancel, 0, 0)
                Me.Hide()

        End Select
    End Sub

    ''' <summary>
    ''' Set by DoWork and read by StatusBox_Callback; the local of the same name in readcontrols
    ''' shadows it.
    ''' </summary>
    Private success As Boolean
    Private Sub DoWork(ByVal cookie As Object)
        success = True
        ' This beep is stopped in StatusBox_Callback, not here.
        BusyBeep_Start(ThreadPriority.Highest, "Progress.wav", False)
        Try
            ' An exception is treated the same as a False return from the writer.
            success = StreamAppointments.WriteToFile(ExportedApps, ExportedRApps, sett.Filename)
        Catch ex As Exception
            success = False
        End Try
    End Sub
    Private Function IsWorkDone() As Boolean
        ' Returns True unconditionally.
        Return True
    End Function
    Private Sub StatusBox_Callback(ByVal result As Windows.Forms.DialogResult)
        BusyBeep_Stop(False)

        If success Then
            RaiseEvent done(Windows.Forms.DialogResult.OK, _
                             ExportedApps.Count, _
                             ExportedRApps.Count)
            Me.Hide()
        Else
            ' Unlike the confirmation, the error text shows the full path.
            StandardDialogs.MsgBox.Show(Calendar.strings.err_ExportToFile_FILE_failed.Replace("_FILE_", sett.Filename), _
                                          MsgBox.enButtons.Ok, _
                                          MsgBox.enDefaultBt.bt1, _
                                          AddressOf MsgBoxErr_Done)
        End If
        ' The counts were already passed by value to done, so clearing the lists here does not
        ' affect handlers.
        ExportedApps.Clear()
        ExportedRApps.Clear()
    End Sub
    Private Sub MsgBoxErr_Done(ByVal result As Windows.Forms.DialogResult)
        RaiseEvent done(Windows.Forms.DialogResult.Cancel, 0, 0)
        Me.Hide()
    End Sub

    Private Sub SaveAs_done(ByVal result As SaveAsDlg.enButton, ByVal fullname As String) Handles SaveAs.done
        Select Case result
            Case SaveAsDlg.enButton.OK
                ' The check ignores case, so "data.XML" is kept as it is. "data.txt" becomes
                ' "data.xml", and "data" gains ".xml".
                If Path.GetExtension(fullname).ToLower <> ".xml" Then
                    fullname = Path.ChangeExtension(fullname, ".xml")
                End If
                TB_Filename.Text = fullname
            Case Else
                ' On cancel the filename text is left unchanged.
                SpeakerSystem.speak(Calendar.strings.Canceled, Nothing, False)
        End Select
        TB_Filename.Focus()


    End Sub

    Private Sub fillcontrols()
        TB_Date1.Text = Date2Str(sett.Date1)
        TB_Date2.Text = Date2Str(sett.Date2)
        CB_UseFilter.Checked = sett.UseFilter
        TB_Filename.Text = sett.Filename
    End Sub

    Private Function readcontrols() As Integer
        Dim tmpDate1 As Date
        Dim tmpDate2 As Date
        Dim result As Integer = 0
        Dim success As Boolean

        tmpDate1 = Str2Date(TB_Date1.Text, success)
        If success Then
            sett.Date1 = tmpDate1
        Else
            result = 1
        End If
        ' The same success flag is reused for the second parse.
        tmpDate2 = Str2Date(TB_Date2.Text, success)
        If success Then
            sett.Date2 = tmpDate2
        Else
            ' The first error wins, so if both dates fail the result stays 1 and focus goes to the
            ' first box.
            If result = 0 Then result = 2
        End If

        ' The comparison runs only when both dates parsed, so sett holds both new values; equal
        ' dates also give 3.
        If (sett.Date2 <= sett.Date1) AndAlso (result = 0) Then result = 3

        ' filter setting
        sett.UseFilter = CB_UseFilter.Checked

        ' filename
        sett.Filename = TB_Filename.Text

        Return result
    End Function

End Class
