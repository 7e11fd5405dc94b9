' Lets the user pick an XML calendar file, reads its appointments and recurring series into
' memory, asks for confirmation with counts, and then writes them to the device calendar,
' optionally after clearing all existing appointments. Control passes from the OK click to a
' confirmation box, then to MsgBoxDone, which starts a status box that runs DoWork, polls
' IsWorkDone and ends in StatusBox_Callback. The two ArrayLists and the time zone string are
' filled by the file read and emptied after saving or on cancel. The done event reports the
' outcome and the saved counts to the caller.
Imports Pronto
Imports Pronto.Audio
Imports Pronto.StandardDialogs
Imports InTheHand.WindowsMobile.PocketOutlook
Imports Pronto.Applications.Outlook

Public Class Import

    ' events ////////////////////////////////////////////
    Public Event done(ByVal result As DialogResult, ByVal AppCnt As Integer, ByVal SerCnt As Integer)

    ' Forms //////////////////////////////////
    Private WithEvents FormReader As FormReader
    Private WithEvents OpenFile As OpenFileDlg

    ''' <summary>
    ''' Options shown in the form; loaded from and saved to "Calendar.xml" as user data.
    ''' </summary>
    Private sett As Import_Settings

    ''' <summary>
    ''' Filled by the file read and passed back unchanged when saving, so both calls use the same
    ''' time zone.
    ''' </summary>
    Private ImportedTimeZone As String = ""

    Private Class Import_Settings
        Public ClearActualAppointmentsBefore As Boolean = False
        Public Filename As String = "Storage Card\CalendarData.xml"
    End Class

    ''' <summary>
    ''' Single and recurring appointments read from the file, held between the confirmation and the
    ''' save.
    ''' </summary>
    Private ImportedApps, ImportedRApps As ArrayList
    ''' <summary>
    ''' Set by SaveToPOOM and reported through done once the status box finishes.
    ''' </summary>
    Private ImportedAppsCnt, ImportedRappsCnt As Integer


    ' Subs /////////////////////////////////////

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        MyNew()
    End Sub

    ''' <summary>
    ''' The settings object must exist before ReadUserData fills it, and fillcontrols later copies
    ''' it into the controls.
    ''' </summary>
    Private Sub MyNew()
        sett = New Import_Settings
        FormReader.ReadUserData(sett, "Calendar.xml")

        'The FormReader handles all read- and writes for this form
        FormReader = New Pronto.FormReader(Me)

        With FormReader
            .LocalizeControls("Calendar.xml")
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With

        OpenFile = New OpenFileDlg

        ImportedApps = New ArrayList
        ImportedRApps = New ArrayList

    End Sub

    Public Shadows Sub Show()
        fillcontrols()
        CB_Delete.Focus()
        ActiveControl = CB_Delete
        MyBase.Show()
    End Sub

    Private Sub Bt_OK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BT_OK.Click
        Dim res As StreamAppointments.importCalendarDataResult


        ' Control values are copied into sett first, so the saved user data and the file read both
        ' use what the user just entered.
        readcontrols()
        FormReader.WriteUserData(sett, "Calendar.xml")

        BusyBeep_Start()

        ' Fills ImportedApps and ImportedRApps and sets ImportedTimeZone; only the two error
        ' results below stop the import.
        res = StreamAppointments.ReadAppointmentsFromFile(sett.Filename, ImportedTimeZone, ImportedApps, ImportedRApps)

        Select Case res
            Case StreamAppointments.importCalendarDataResult.success
                ' continue

            Case StreamAppointments.importCalendarDataResult.fileNotFound
                TB_File.Focus()
                BusyBeep_Stop()
                MsgBox.Show(Calendar.strings.err_FileNotFound)
                Exit Sub

            Case StreamAppointments.importCalendarDataResult.errXmlFormat

                TB_File.Focus()
                BusyBeep_Stop()

                MsgBox.Show(Calendar.strings.err_XMLError)

                Exit Sub
        End Select

        Dim msg As String

        ' When clearing is chosen, existing items are counted so the prompt can say how many will
        ' be lost.
        If sett.ClearActualAppointmentsBefore Then

            Dim AppCnt As Integer = 0
            Dim SerCnt As Integer = 0

            For Each Apt As Appointment In Applications.Outlook.OutlookSession.Appointments.Items
                If Apt.IsRecurring Then
                    SerCnt += 1
                Else
                    AppCnt += 1
                End If

            Next

            ' Placeholders are swapped for numbers, e.g. 12 single items and 3 series give
            ' "_DAPP_" → "12" and "_DSER_" → "3".
            msg = Calendar.strings.Msg_Delete_DAPP_AppsAnd_DSER_SerAndImport_IAPP_AppsAnd_ISER_Ser
            msg = msg.Replace("_DAPP_", AppCnt.ToString)
            msg = msg.Replace("_DSER_", SerCnt.ToString)

        Else
            msg = Calendar.strings.Msg_Import_IAPP_AppsAnd_ISER_Ser

        End If


        ' Both message variants share the imported-count placeholders, so these replacements run
        ' in either branch.
        msg = msg.Replace("_IAPP_", ImportedApps.Count.ToString)
        msg = msg.Replace("_ISER_", ImportedRApps.Count.ToString)


        BusyBeep_Stop()

        ' Cancel is the default button; the answer arrives later in MsgBoxDone rather than here.
        MsgBox.Show(msg, MsgBox.enButtons.OKCancel, MsgBox.enDefaultBt.SecondBt, AddressOf MsgBoxDone)


    End Sub

    Private Sub BT_Browse_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BT_Browse.Click
        ' The browse dialog starts in the folder of the current path, e.g. "Storage Card" for the
        ' default filename.
        OpenFile.Directory = IO.Path.GetDirectoryName(TB_File.Text)
        OpenFile.FileFilter.FileSearchPattern = "*.xml"
        OpenFile.Show()
    End Sub

    Private Sub BtCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BT_Cancel.Click
        RaiseEvent done(DialogResult.Cancel, 0, 0)
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Only OK goes on to the save; any other answer drops the read data so a later import starts
    ''' with empty lists.
    ''' </summary>
    Private Sub MsgBoxDone(ByVal result As DialogResult)
        Select Case result
            Case DialogResult.OK

                StatusBox.Show(Calendar.strings.Msg_Importing, Calendar.strings.Msg_Importing, _
                                AddressOf DoWork, Nothing, AddressOf IsWorkDone, AddressOf StatusBox_Callback, 1500, 0, 500)
            Case Else
                ' cancel
                ImportedApps.Clear()
                ImportedRApps.Clear()
                RaiseEvent done(DialogResult.Cancel, 0, 0)
        End Select

    End Sub

    ''' <summary>
    ''' Runs under the status box; the partnership and SortedApps are cleared before the calendar
    ''' changes.
    ''' </summary>
    Private Sub DoWork(ByVal cookie As Object)
        BusyBeep_Start()

        DeletePartnership()

        SortedApps.Clear()

        If sett.ClearActualAppointmentsBefore Then
            Try
                ' A failure while clearing is ignored and the import still goes ahead.
                Applications.Outlook.OutlookSession.Appointments.Items.Clear()
            Catch ex As Exception
            End Try

        End If

        StreamAppointments.SaveToPOOM(ImportedTimeZone, ImportedApps, ImportedRApps, ImportedAppsCnt, ImportedRappsCnt)

        ' The lists are emptied only after SaveToPOOM has written them and set the counts.
        ImportedApps.Clear()
        ImportedRApps.Clear()

        Applications.Outlook.SetBusy()

    End Sub
    ''' <summary>
    ''' Polled by the status box; the work counts as finished once IsBusy reports False.
    ''' </summary>
    Private Function IsWorkDone() As Boolean
        If IsBusy() = True Then
            Return False
        Else
            Return True
        End If
    End Function
    Private Sub StatusBox_Callback(ByVal result As DialogResult)
        BusyBeep_Stop()
        RaiseEvent done(DialogResult.OK, ImportedAppsCnt, ImportedRappsCnt)


    End Sub

    ''' <summary>
    ''' A chosen file replaces the path text; a cancel is only announced by speech, leaving the old
    ''' path.
    ''' </summary>
    Private Sub OpenFile_done(ByVal result As OpenFileDlg.enButton, ByVal fullname As String) Handles OpenFile.done
        Select Case result
            Case OpenFileDlg.enButton.OK
                TB_File.Text = fullname
            Case Else
                SpeakerSystem.speak(Calendar.strings.Canceled)
        End Select
        TB_File.Focus()

    End Sub

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' little helpers
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub fillcontrols()

        CB_Delete.Checked = sett.ClearActualAppointmentsBefore
        TB_File.Text = sett.Filename

    End Sub
    ''' <summary>
    ''' Always returns 0; callers use it only for the copy into sett.
    ''' </summary>
    Private Function readcontrols() As Integer

        sett.ClearActualAppointmentsBefore = CB_Delete.Checked
        sett.Filename = TB_File.Text

        Return 0

    End Function


End Class
