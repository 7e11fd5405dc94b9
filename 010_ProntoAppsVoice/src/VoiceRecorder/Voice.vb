' Implements a voice recorder form that lists recordings in one voice folder, records new MP3
' files under date-and-counter names, plays WAV and MP3 files, and records WAV files for a
' storage-card ID clip and numbered alarm sounds. Menu clicks, the global "R" device key and files
' offered by other apps all lead into start_recording, record_file or start_playback. Those set
' the status property, and the Audio completion callbacks set it back to free. Each status change
' re-enables or disables the menu and keeps a timer running that postpones auto power-off while
' audio is busy. Quality and record-time settings are read from and written back to Voice.xml
' through FormReader.
#Region "Imports"
Imports Pronto
Imports Pronto.Audio
Imports Pronto.Keyboard
Imports Pronto.nsIFileList
Imports Pronto.StandardDialogs



#End Region

Namespace VoiceRecorder
Public Class Voice

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.

        InitializeComponent()


        ' Must run after InitializeComponent, because MyNew sets the Checked state of the quality
        ' menu items and binds clsFiles to LB_Files.
        MyNew()
        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " Class Members "


    Private WithEvents FormReader As FormReader
    Private WithEvents AppManager As AppManager
    Private SoundRecorder As SoundRecorder
    Private Codec As ProntoLib.Codec
    Private WithEvents MyFiles As clsFiles
    Private WithEvents RecTimeDlg As RecordTime
    Private oSet As Voice_Settings
    Private str As Voice_Strings
    ''' <summary>
    ''' True when the form was brought up by the global "R" key while not active; once playback or
    ''' recording finishes, HideTimer then hides the form again.
    ''' </summary>
    Private AutoHide As Boolean = False
    Private SpeakFileName As Boolean = False
    ''' <summary>
    ''' Set by navigation keys (W1/W3/W4 or PS/2 Up/Down) so that the next speech-out for the file
    ''' list plays the newly selected audio file instead of only announcing it.
    ''' </summary>
    Private PlayWavFile As Boolean = False
    ''' <summary>
    ''' Write through the status property rather than this field, so the menu and shutdown updates
    ''' are not skipped.
    ''' </summary>
    Private _status As enStatus = enStatus.free
    ''' <summary>
    ''' Fixed path on the storage card for the card ID clip, recorded as WAV by miRecCardID_Click.
    ''' </summary>
    Private sCardID As String = Pronto.Strings.Pathes.StorageCard & "\CardID.wav"
#End Region

    Private Enum enQuality
        Normal
        Good
        VeryGood
    End Enum

    Private Enum enStatus
        free
        playing
        recording
        special_playback
    End Enum

    ''' <summary>
    ''' Probes writability by creating and deleting a scratch file in the storage-card root; an
    ''' IOException on create is taken as write protection.
    ''' </summary>
    Private Function IsCardWriteProtected() As Boolean
        Dim stream As IO.FileStream

        Dim sFile = System.IO.Path.Combine(Pronto.Strings.Pathes.StorageCard, "testcardfile.file")
        Try
            stream = System.IO.File.Create(sFile)
        Catch e As IO.IOException
            Return True
        End Try
        stream.Close()
        System.IO.File.Delete(sFile)
        Return False
    End Function


    ''' <summary>
    ''' The setter acts only on a real change, and then refreshes menu enablement and the power-off
    ''' guard timer.
    ''' </summary>
    Private Property status() As enStatus
        Get
            Return _status
        End Get
        Set(ByVal Value As enStatus)
            If (Value <> _status) Then
                _status = Value
                SetMenuAndButtonStatus()
                SetShutDownStatus(_status)
            End If
        End Set
    End Property


    Private Sub MyNew()
        str = New Voice_Strings
        oSet = New Voice_Settings()

        AppManager = New AppManager(Me)
        AppManager.AddMenuItem("Voicerecorder", AppManager.MenuSection.Program, 1000)

        FormReader = New FormReader(Me, False)
        With FormReader
            .LocalizeControls("Voice.xml", Nothing)
            .LocalizeStrings(str, "Voice.xml", "")
        End With
        ' Loads the saved quality and record time before the quality menu is checked below; a
        ' Quality value outside the three enum cases leaves all three items unchecked.
        FormReader.ReadUserData(oSet, "Voice.xml", "")

        Select Case oSet.Quality
            Case enQuality.Normal
                miQualNormal.Checked = True
            Case enQuality.Good
                miQualGood.Checked = True
            Case enQuality.VeryGood
                miQualVeryGood.Checked = True
        End Select

        ' clsFiles must exist before JumpLastRecordedFile, which sets its directory and selects a
        ' file.
        MyFiles = New clsFiles(FormReader, LB_Files)
        JumpLastRecordedFile()
        Codec = New ProntoLib.Codec
        SoundRecorder = New SoundRecorder()

        RecTimeDlg = New RecordTime(str)
    End Sub


    Private Sub ShowMe()
        If (Not Me.Visible) Then
            Me.Show()
        End If
        Me.BringToFront()
        LB_Files.Focus()
        SetMenuAndButtonStatus()
    End Sub

    Private Sub MI_Delete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_Delete.Click
        Dim s As String

        ' The path is read before the dialog, but DoDeleteFile reads ActualFile() again when the
        ' user confirms, so it deletes whatever is selected at that moment.
        s = ActualFile()

        ' The write-protect check comes first, so a protected card reports that even when nothing
        ' is selected.
        If IsCardWriteProtected() Then
            StandardDialogs.MsgBox.Show(str.Msg_CardWriteProtected, StandardDialogs.MsgBox.enButtons.OK, StandardDialogs.MsgBox.enDefaultBt.Button2, Nothing)
            Return
        End If

        If (s <> "") Then
            If IO.File.Exists(s) Then
                StandardDialogs.MsgBox.Show(str.MB_DeleteFile.Replace("_FILE_", IO.Path.GetFileName(s)), StandardDialogs.MsgBox.enButtons.OKCancel, StandardDialogs.MsgBox.enDefaultBt.Button2, AddressOf DoDeleteFile)
            End If
        Else
            SpeakerSystem.speak(str.Msg_CouldntDeleteFile, Nothing, False)
        End If
    End Sub

    ''' <summary>
    ''' Callback of the overwrite question; only Yes re-records the card ID, and No does nothing.
    ''' </summary>
    Private Sub OverrideCardID(ByVal res As System.Windows.Forms.DialogResult)
        Select Case res
            Case Windows.Forms.DialogResult.Yes
                record_file(sCardID, True)
        End Select
    End Sub


    Private Sub miRecCardID_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miRecCardID.Click
        ' The card ID is only recorded when the storage-card folder exists; otherwise the missing
        ' card is announced by speech.
        If IO.Directory.Exists(Pronto.Strings.Pathes.StorageCard) Then
            If IO.File.Exists(sCardID) Then
                StandardDialogs.MsgBox.Show(str.Msg_CardIDOverride, str.Msg_CardIDOverride, StandardDialogs.MsgBox.enButtons.YesNo, StandardDialogs.MsgBox.enDefaultBt.Button1, AddressOf OverrideCardID)
            Else
                record_file(sCardID, True)
            End If
        Else
            SpeakerSystem.speak(str.Msg_CouldntFindStorageCard, Nothing, False)
        End If
    End Sub

    ''' <summary>
    ''' If no timalarm file exists, count stays -1 and the result is "timalarm_00.wav". The number
    ''' is zero-padded to two digits. The count is the highest number among the files found.
    ''' </summary>
    Private Function GetTimAlarmFile() As String
        Dim alarms(), alarm As String
        Dim res As String = Nothing
        Dim count, iStart, iEnd As Integer
        'find a file name for a tim-Alarm with higher number
        alarms = IO.Directory.GetFiles(Pronto.Strings.Pathes.Beep & "\", "timalarm*")
        count = -1
        For Each alarm In alarms
            iStart = alarm.LastIndexOf("_"c)
            If iStart >= 0 Then
                iEnd = alarm.LastIndexOf("."c)
                If iEnd >= 0 AndAlso iEnd >= iStart Then
                    ' The number is parsed from the text between the last "_" and the last "." of
                    ' each path.
                    count = Math.Max(count, CInt(alarm.Substring(iStart + 1, iEnd - iStart)))
                End If
            End If
        Next
        count += 1
        Return (Pronto.Strings.Pathes.Beep & "\" & "timalarm" & "_" & count.ToString("00") & ".wav")
    End Function

    Private Sub miRecAlarm_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miRecAlarm.Click
        record_file(GetTimAlarmFile(), True)
    End Sub

    Private Sub MI_Record_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_Record.Click
        start_recording()
    End Sub

    Private Sub mi_Time_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles mi_Time.Click
        RecTimeDlg.Show(oSet.RecordTime)
    End Sub


    Private Sub MI_PlayShownFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_PlayShownFile.Click
        PlaySelectedFile()
    End Sub

    ''' <summary>
    ''' Each of the three quality handlers checks only its own item, so exactly one stays checked,
    ''' and it saves the choice to Voice.xml at once.
    ''' </summary>
    Private Sub miQualNormal_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miQualNormal.Click
        miQualGood.Checked = False
        miQualVeryGood.Checked = False
        miQualNormal.Checked = True
        oSet.Quality = enQuality.Normal
        FormReader.WriteUserData(oSet, "Voice.xml", "")
    End Sub

    Private Sub miQualGood_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miQualGood.Click
        miQualGood.Checked = True
        miQualVeryGood.Checked = False
        miQualNormal.Checked = False
        oSet.Quality = enQuality.Good
        FormReader.WriteUserData(oSet, "Voice.xml", "")
    End Sub

    Private Sub miQualVeryGood_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles miQualVeryGood.Click
        miQualGood.Checked = False
        miQualVeryGood.Checked = True
        miQualNormal.Checked = False
        oSet.Quality = enQuality.VeryGood
        FormReader.WriteUserData(oSet, "Voice.xml", "")
    End Sub

    ''' <summary>
    ''' Signals an error beep when the selection is empty or a folder, since ActualFile then returns
    ''' "".
    ''' </summary>
    Private Sub ShowSelectedFile()
        If (ActualFile() <> "") Then
            SpeakFileName = True
            FormReader.GotInfo()
        Else
            beep(enBeep.err, False)
        End If
    End Sub

    Private Sub PlaySelectedFile()
        Dim s As String

        s = ActualFile()
        If (s <> "") Then
            ' Starts playback in special mode, so status becomes special_playback until
            ' On_PlayComplete.
            start_playback(s, True)
        Else
            beep(enBeep.err, False)
        End If
    End Sub

    ''' <summary>
    ''' special_playback has no case here, so the menu items keep their current enabled state when
    ''' that status is entered.
    ''' </summary>
    Private Sub SetMenuAndButtonStatus()
        Select Case status
            Case enStatus.free
                MI_PlayShownFile.Enabled = True
                MI_Record.Enabled = True
            Case enStatus.playing
                MI_PlayShownFile.Enabled = False
                MI_Record.Enabled = False
            Case enStatus.recording
                MI_PlayShownFile.Enabled = False
                MI_Record.Enabled = False
        End Select
    End Sub

    ''' <summary>
    ''' Returns "" for no selection, an index out of range, or a folder entry, so callers can test
    ''' for "" alone.
    ''' </summary>
    Private Function ActualFile() As String
        Dim fp As Pronto.FormReader.clsFileListBox.clsFileProps
        Dim i As Integer
        Dim res = ""

        If MyFiles Is Nothing Then Return ""

        i = MyFiles.FileList.SelectedIndex
        ' The range check also guards against a SelectedIndex of -1 when nothing is selected.
        If (i >= 0 And i < MyFiles.FileList.Items.Count) Then
            fp = MyFiles.FileList.Items(i)
            If Not fp.isFolder Then
                Return (fp.fi.FullName)
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Points the list at VoicePath\VoiceFoldername, refreshes it without keeping the old
    ''' selection, then selects the last non-folder entry in list order; returns "" when the folder
    ''' holds only subfolders or nothing.
    ''' </summary>
    Private Function JumpLastRecordedFile() As String
        Dim fp As Pronto.FormReader.clsFileListBox.clsFileProps
        Dim i As Integer
        Dim res = ""

        MyFiles.Directory = str.VoicePath.TrimEnd("\"c) & "\" & str.VoiceFoldername
        MyFiles.RefreshFileList(False)

        i = MyFiles.FileList.Items.Count
        While i > 0
            i -= 1
            fp = MyFiles.FileList.Items(i)
            If Not fp.isFolder Then
                Try
                    MyFiles.FileList.SelectedItem = fp
                Catch e As Exception
                    'possible exception in XP tablet
                End Try
                Return (fp.fi.FullName)
            End If
        End While
        Return ""
    End Function

    ''' <summary>
    ''' Switches the list to the file's own folder and selects the entry whose full path matches
    ''' case-insensitively; returns False when nothing matches or selection throws.
    ''' </summary>
    Private Function JumpToFile(ByVal fullname As String) As Boolean
        Dim fp As Pronto.FormReader.clsFileListBox.clsFileProps

        MyFiles.Directory = IO.Path.GetDirectoryName(fullname)
        MyFiles.RefreshFileList(False)

        Try
            For Each fp In MyFiles.FileList.Items
                If Not fp.isFolder Then
                    If fp.fi.FullName.ToLower = fullname.ToLower Then
                        MyFiles.FileList.SelectedItem = fp
                        Return True
                    End If
                End If
            Next
        Catch e As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Only OK deletes; any exception from the delete or refresh is swallowed, so no message is
    ''' spoken on failure.
    ''' </summary>
    Private Sub DoDeleteFile(ByVal DlgResult As DialogResult)
        Select Case DlgResult
            Case DialogResult.OK
                Try
                    IO.File.Delete(ActualFile())
                    SpeakerSystem.speak(str.Msg_FileDeleted, Nothing, False)
                    MyFiles.RefreshFileList()
                Catch e As Exception

                End Try
        End Select
    End Sub

#Region " App Manager Events "

    ''' <summary>
    ''' Opening from the program menu shows the form, selects the newest recording and plays it;
    ''' AutoHide is cleared so the form stays open afterwards.
    ''' </summary>
    Private Sub AppManager_On_MenuItemClick(ByVal mi As MenuItem) Handles AppManager.On_MenuItemClick
        ShowMe()
        JumpLastRecordedFile()
        PlaySelectedFile()
        AutoHide = False
    End Sub


    ''' <summary>
    ''' Only .wav files are claimed; setting consumed stops other handlers from taking the same
    ''' file.
    ''' </summary>
    Private Sub AppManager_On_FileOffered(ByVal SelectedFile As System.String, ByVal MarkedFiles As System.Collections.ArrayList, ByRef consumed As System.Boolean) Handles AppManager.On_FileOffered
        If SelectedFile.ToLower.EndsWith(".wav") Then
            ShowMe()
            JumpToFile(SelectedFile)
            PlaySelectedFile()
            consumed = True
            AutoHide = False
        End If
    End Sub

    Private Sub AppManager_On_GlobalKeys(ByVal ie As Pronto.Keyboard.clsDeviceKeys, ByRef consumed As Boolean) Handles AppManager.On_GlobalKeys
        Dim devkey As String

        devkey = ie.DeviceKeyString
        ' Remembered for the next speech-out event, where it decides whether moving the selection
        ' plays the file.
        If (devkey = "W1") Or (devkey = "W3") Or (devkey = "W4") Then
            PlayWavFile = True
        Else
            PlayWavFile = False
        End If

        ' "R" short press replays the last recording. A long press starts recording only if it is
        ' not very long, nothing is busy, and the intermediate event is being reported, so
        ' recording starts once per press.
        If (devkey = "R") Then
            consumed = True
            ' AutoHide is set only when the form was not already in front, so a form the user
            ' opened is not hidden after playback.
            If Not FormReader.Active Then
                AutoHide = True
            End If
            ShowMe()
            If ie.IsPressedLong Then
                If Not ie.IsPressedVeryLong And status = enStatus.free And ie.IsIntermed Then
                    start_recording()
                End If
            Else
                JumpLastRecordedFile()
                PlaySelectedFile()
            End If
        Else
            AutoHide = False
        End If
        ' Restarts the hide countdown on every global key while it is running, keeping the form
        ' visible during key activity.
        ResetHideTimer()

    End Sub


    Private Sub AppManager_On_GlobalPS2Keys(ByVal e As Pronto.Keyboard.clsPS2Keys) Handles AppManager.On_GlobalPS2Keys
        ' Only make codes count, so key releases do not clear the flags.
        If (e.IsMakeCode) Then
            AutoHide = False
            If ((e.KeyCode = Keys.Up) Or (e.KeyCode = Keys.Down)) Then
                PlayWavFile = True
            Else
                PlayWavFile = False
            End If

        End If
    End Sub

#End Region

#Region " Form Reader Events "

    ''' <summary>
    ''' For the file list, a focus message is silenced while audio is busy, and otherwise is
    ''' prefixed with the app name. Any other list speech plays the selected WAV or MP3 when the
    ''' last key was a navigation key.
    ''' </summary>
    Private Sub FormReader_ON_SpeechOut(ByVal C As FormReader.clsControl, ByRef content As String, ByRef label As String, ByRef ContentSpeechControl As ParserControl) Handles FormReader.ON_SpeechOut
        If C.C Is LB_Files Then
            If (FormReader.IsFocusedElementMessage) Then
                If (status <> enStatus.free) Then
                    label = "" : content = ""
                Else
                    label = "" : content = str.Sp_Voicerecorder & ": " & content
                End If
            Else
                If PlayWavFile Then
                    Dim f As String = ActualFile()
                    If f.ToLower.EndsWith(".wav") OrElse f.ToLower.EndsWith(".mp3") Then
                        PlaySelectedFile()
                    End If
                End If
            End If
        End If

    End Sub

#End Region


#Region " File Events "

    Private Sub FL_ifc_File_Activated(ByVal fp As Pronto.FormReader.clsFileListBox.clsFileProps, ByRef consumed As Boolean) Handles MyFiles.File_Activated
        'No Special playback?
        If (status <> enStatus.special_playback) Then
            PlaySelectedFile()
        End If
        consumed = True
    End Sub

#End Region

#Region " Record / Play "

    ''' <summary>
    ''' Quality selects the sample and bit rate pair, with Normal as the default for any other
    ''' value. Encoding defaults to "MP3", and clb replaces On_RecordComplete as the completion
    ''' callback, which receives File as its cookie.
    ''' </summary>
    Private Sub Record(ByVal File As String, Optional ByVal Encoding As String = Nothing, Optional ByVal clb As Pronto.Audio.Callback = Nothing)
        Dim SampleRate As Integer = oSet.NormalSampleRate
        Dim BitRate As Integer = oSet.NormalBitRate
        Select Case oSet.Quality
            Case enQuality.Good
                SampleRate = oSet.GoodSampleRate
                BitRate = oSet.GoodBitRate
            Case enQuality.VeryGood
                SampleRate = oSet.VeryGoodSampleRate
                BitRate = oSet.VeryGoodBitRate
        End Select
        Dim enc As String = "MP3"
        If Encoding IsNot Nothing Then enc = Encoding
        SoundRecorder.record(File, oSet.RecordTime, SampleRate, BitRate, enc)
        Dim f = New Pronto.Audio.Callback(AddressOf On_RecordComplete)
        If clb IsNot Nothing Then
            f = clb
        End If
        Pronto.Audio.pause(0, f, File)

    End Sub


    ''' <summary>
    ''' The cookie is the recorded file's path from Record, so a finished WAV recording is played
    ''' back at once for checking.
    ''' </summary>
    Private Sub OnWavRecComplete(ByVal oCookie As Object)
        status = enStatus.free
        Pronto.Audio.beep(enBeep.ready, True)
        start_playback(CStr(oCookie), True)
    End Sub

    Private Sub record_file(ByVal sFile As String, Optional ByVal bSpecialWav As Boolean = False)
        Codec.RecordMute = False

        ' Fixed capture settings are applied to the codec before every recording, whatever the
        ' quality setting.
        Codec.RecordGain(0) = 15
        Codec.RecordGain(1) = 15

        Codec.MicrophoneBoost = True
        Codec.DCFilter = True
        Codec.ADCFilter = True

        Codec.WriteRegister(&H1A, 0)

        beep(enBeep.neg1, False)
        ' Status is set to recording before the recorder starts, which disables the record and
        ' play menu items.
        status = enStatus.recording
        pause(0, Nothing, sFile)

        ' Special WAV recordings use OnWavRecComplete, which plays the clip back; normal MP3
        ' recordings end in On_RecordComplete, which selects the newest file.
        If bSpecialWav Then
            Record(sFile, "WAV", AddressOf OnWavRecComplete)
        Else
            Record(sFile, Nothing, Nothing)
        End If
    End Sub

    Private Sub start_recording()
        Dim path As String = Nothing

        ' The hide timer is stopped so the form cannot disappear while recording.
        StopHideTimer()

        ' getVRpath returns 0 when the folder is usable, 1 when it could not be created, 2 when
        ' the base voice path is missing, and 3 when the card is write protected.
        Select Case getVRpath(path)
            Case 0
                'all ok
            Case 1
                SpeakerSystem.speak(str.Msg_CouldntCreateFolder, Nothing, False)
                Return
            Case 2
                SpeakerSystem.speak(str.Msg_CouldntFindStorageCard, Nothing, False)
                Return
            Case 3
                SpeakerSystem.speak(str.Msg_CardWriteProtected, Nothing, False)
                Return

            Case Else
                'programmer error: unknown result value
                Return
        End Select

        record_file(path & "\" & getRecFilename(path), False)
    End Sub

    ''' <summary>
    ''' Missing files, files of other types, and WAV or MP3 files of 10 bytes or less are skipped
    ''' silently, and status is left unchanged. Every call in this class passes True for bSpecial.
    ''' </summary>
    Private Sub start_playback(ByVal fullname As String, Optional ByVal bSpecial As Boolean = True)
        If Not IO.File.Exists(fullname) Then Return
        StopHideTimer()
        ' Any running playback or recording is stopped before the new playback starts.
        If status <> enStatus.free Then
            Pronto.Audio.ShutUp()
        End If
        If fullname.ToLower.EndsWith(".wav") Or fullname.ToLower.EndsWith(".mp3") Then
            Dim af As New IO.FileInfo(fullname)

            If af.Length > 10 Then
                SoundRecorder.playback(fullname, False)
                pause(0, AddressOf On_PlayComplete, Nothing)
                status = enStatus.playing
                If bSpecial Then
                    status = enStatus.special_playback
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' path returns the full recording folder only on 0. On 2 and 3 it holds the bare VoicePath.
    ''' The write-protect probe tests the storage-card root, not the voice path.
    ''' </summary>
    Private Function getVRpath(ByRef path As String) As Integer
        Dim voice As IO.DirectoryInfo
        path = str.VoicePath
        voice = New IO.DirectoryInfo(path)
        If Not voice.Exists Then Return 2
        If IsCardWriteProtected() Then Return 3
        path = path.TrimEnd("\"c) & "\" & str.VoiceFoldername
        voice = New IO.DirectoryInfo(path)
        If Not voice.Exists Then
            Try
                voice.Create()
            Catch e As Exception
                Return 1
            End Try
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Builds a YYMMDD_NNN name, for example month 3 and day 7 give "0307", and the third free
    ''' counter gives "003". The counter starts at 1 and rises until no file of that name exists, so
    ''' a name is never reused. From 1000 upward the first part gives more than one digit, for
    ''' example 1000 gives "1000".
    ''' </summary>
    Private Function getRecFilename(ByVal path As String) As String
        Dim i As Integer
        Dim fnCounter, fnDate As String
        Dim ext = ".mp3"
        Dim dt = ProntoLib.Clock.LocalTime

        fnDate = (dt.Year \ 10 Mod 10).ToString
        fnDate += (dt.Year Mod 10).ToString
        fnDate += (dt.Month \ 10).ToString
        fnDate += (dt.Month Mod 10).ToString
        fnDate += (dt.Day \ 10).ToString
        fnDate += (dt.Day Mod 10).ToString
        fnDate += "_"

        i = 1
        fnCounter = ""
        Do
            fnCounter = ((i \ 100).ToString & (i \ 10 Mod 10).ToString & (i Mod 10).ToString)
            If Not IO.File.Exists(path & "\" & fnDate & fnCounter & ext) Then Exit Do
            i += 1
        Loop
        Return fnDate & fnCounter & ext
    End Function

    ''' <summary>
    ''' Playback end frees the status and starts the hide countdown only when the form was shown by
    ''' the "R" key.
    ''' </summary>
    Private Sub On_PlayComplete(ByVal oCookie As Object)
        status = enStatus.free
        If AutoHide Then
            StartHideTimer()
        End If
    End Sub

    ''' <summary>
    ''' After recording, the list is refreshed and the newest file is selected, so a short "R" press
    ''' replays it.
    ''' </summary>
    Private Sub On_RecordComplete(ByVal oCookie As Object)
        status = enStatus.free
        beep(enBeep.ready, True)
        JumpLastRecordedFile()
        If AutoHide Then
            StartHideTimer()
        End If
    End Sub

    ''' <summary>
    ''' With AutoHide cleared in the meantime, the first tick just stops the timer instead of
    ''' hiding.
    ''' </summary>
    Private Sub HideTimer_Tick(ByVal sender As System.Object, _
                           ByVal e As System.EventArgs) Handles HideTimer.Tick

        If (AutoHide) Then
            Hide()
        Else
            StopHideTimer()
        End If
    End Sub

    Private Sub StartHideTimer()
        If (AutoHide) Then
            HideTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Toggling Enabled off and on restarts the interval; nothing happens while the timer is
    ''' stopped or AutoHide is off.
    ''' </summary>
    Private Sub ResetHideTimer()
        If AutoHide And HideTimer.Enabled Then
            HideTimer.Enabled = False
            HideTimer.Enabled = True
        End If
    End Sub

    Private Sub StopHideTimer()
        HideTimer.Enabled = False
    End Sub

    ''' <summary>
    ''' The timer runs while any audio is busy; each tick resets the auto power-off counter, so the
    ''' device stays on until status returns to free.
    ''' </summary>
    Private Sub SetShutDownStatus(ByVal stat As enStatus)
        Select Case status
            Case enStatus.playing, enStatus.recording, enStatus.special_playback
                PreventFromShutdown_Timer.Enabled = True
            Case Else
                PreventFromShutdown_Timer.Enabled = False
        End Select
    End Sub

    Private Sub PreventFromShutdown_Timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PreventFromShutdown_Timer.Tick
        AppManager.AutoPowerOff_ResetCounter()
    End Sub

#End Region

    ''' <summary>
    ''' Automatic refresh on folder changes is enabled only while the form is active and visible,
    ''' and Deactivate turns it off again.
    ''' </summary>
    Private Sub Voice_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        MyFiles.RefreshOnFilelistChange = False
        If Me.Visible Then
            MyFiles.RefreshOnFilelistChange = True
        End If
    End Sub

    Private Sub Voice_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        MyFiles.RefreshOnFilelistChange = False
    End Sub

    ''' <summary>
    ''' Only OK stores the new record time, which applies to the next recording.
    ''' </summary>
    Private Sub RecTimeDlg_OnDialogResult(ByVal dialogResult As System.Windows.Forms.DialogResult, ByVal value As System.Int32) Handles RecTimeDlg.OnDialogResult
        If (dialogResult = DialogResult.OK) Then
            oSet.RecordTime = value
            FormReader.WriteUserData(oSet, "Voice.xml", "")
        End If
    End Sub


    ''' <summary>
    ''' Wraps the FormReader file list box bound to the form's list, with marking and automatic
    ''' refresh off at first, and passes its File_Activated event on to the form.
    ''' </summary>
    Private Class clsFiles

        Public Sub New(ByVal FR As FormReader, ByVal LB As ListBox)
            LB_Files = LB
            FL_ifc = FR.InitFileListBox(LB)
            FL_ifc.AllowMarking = False
            FL_ifc.RefreshOnFilelistChange = False
        End Sub

        Public Event File_Activated(ByVal fp As FormReader.clsFileListBox.clsFileProps, ByRef consumed As Boolean)

        Private WithEvents LB_Files As ListBox
        Private WithEvents FL_ifc As FormReader.clsFileListBox

        Public Property RefreshOnFilelistChange() As Boolean
            Get
                Return FL_ifc.RefreshOnFilelistChange
            End Get
            Set(ByVal Value As Boolean)
                FL_ifc.RefreshOnFilelistChange = Value
            End Set
        End Property

        ''' <summary>
        ''' The stored path always ends in "\". The getter strips it except for the root "\", so
        ''' callers can append "\" plus a name.
        ''' </summary>
        Public Property Directory() As String
            Get
                Dim s As String

                s = FL_ifc.actualpath
                If s = "\" Then
                ElseIf s.EndsWith("\") Then
                    s = s.Substring(0, s.Length - 1)
                End If
                Return s
            End Get
            Set(ByVal Value As String)
                If Value.EndsWith("\") Then
                    FL_ifc.actualpath = Value
                Else
                    FL_ifc.actualpath = Value & "\"
                End If
            End Set
        End Property

        Public ReadOnly Property FileFilter() As FormReader.clsFileListBox.FilterSettings
            Get
                Return FL_ifc.FileFilter
            End Get
        End Property

        Public ReadOnly Property FileList() As ListBox
            Get
                Return FL_ifc.GetListBox
            End Get
        End Property

        ''' <summary>
        ''' By default a refresh tries to keep the current selection, while the jump methods pass
        ''' False before choosing their own.
        ''' </summary>
        Public Sub RefreshFileList(Optional ByVal TryKeepSelection As Boolean = True)
            FL_ifc.refresh(TryKeepSelection, False)
        End Sub

        Private Function SelectedFileOrFolder() As FormReader.clsFileListBox.clsFileProps
            If LB_Files.SelectedItem Is Nothing Then Return Nothing
            Return LB_Files.SelectedItem
        End Function

        Private Sub FL_ifc_File_Activated(ByVal fp As Pronto.FormReader.clsFileListBox.clsFileProps, ByRef consumed As Boolean) Handles FL_ifc.File_Activated
            RaiseEvent File_Activated(fp, consumed)
        End Sub
    End Class


End Class
End Namespace
