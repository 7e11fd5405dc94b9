''' <summary>
''' One entry per queued playback or recording job; num stays 0 until the audio interface assigns a
''' number.
''' </summary>
Public Class SrData
    Public num As Integer       ' audio number
    Public fname As String      ' file to record/play
    Public paused As Boolean    ' true if playback was paused
    Public rec As Boolean       ' true if recording
    Public rec_maxtime As Integer   ' max duration in msec
    ' recording SampleRate, BitRate, Encoding
    Public nSampleRate As Integer = 0
    Public nBitRate As Integer = 0
    Public sEncoding As String = "WAV"

    Public Sub New(ByVal fname As String, ByVal num As Integer)
        Me.fname = fname : Me.num = num : paused = False
        rec = False : rec_maxtime = 0
    End Sub
End Class

Public Class SoundRecorder
    ' recording/playing
    Public WithEvents sr As ProntoLib.SoundRecorder
    ' audio interface
    Private WithEvents ifc As Pronto.Audio.clsAudioIfc
    ' audio level
    Private _vol As Integer
    ' list of audio tasks from clsAudioIfc (active or pending)
    Private dataList As ArrayList

    ' audio number that is currently playing
    Private _is_playing_num As Integer
    ' property to access it with triggering procedure
    Private Property is_playing_num() As Integer
        Get
            Return _is_playing_num
        End Get
        Set(ByVal value As Integer)
            _is_playing_num = value
        End Set
    End Property

    ' true if it is really
    Friend IsRecording As Boolean = False
    Friend IsPlaying As Boolean = False
    ' register asnychron discontinued recording
    Private StopPending As Boolean = False

    Private Shared instantiated As Boolean = False
    Public Sub New()
        ' ??? allow only single copy ???
        If (instantiated) Then
            ' A second instance stops in an attached debugger; construction still continues.
            System.Diagnostics.Debugger.Break()
        End If
        instantiated = True

        ' allocate objects
        sr = New ProntoLib.SoundRecorder()
        ifc = New Pronto.Audio.clsAudioIfc()
        dataList = New ArrayList()

        is_playing_num = 0
        _vol = 95

        ' Timeout-event to update some properties after playback is completed
        Timeout = New Timer()
        Timeout.Enabled = False
        Timeout.Interval = 5000
    End Sub

    ' start playback
    Public Sub playback(ByVal fname As String, Optional ByVal unerasable As Boolean = False)
        If IO.File.Exists(fname) = False Then Exit Sub
        ' create and register for playback
        Dim d As New SrData(fname, 0)
        ' The entry is listed before request returns, so get_data can match it to an event for the
        ' new number while num is still 0.
        dataList.Add(d)
        d.num = ifc.request(Pronto.Audio.enPriority.pr_low, unerasable, False, d)
    End Sub

    ' start recording
    Public Sub record(ByVal fname As String, ByVal maxtime As Integer,
    ByVal SampleRate As Integer, ByVal BitRate As Integer, ByVal sEncoding As String)

        ' create and register for recording
        Dim d As New SrData(fname, 0)
        d.rec = True : d.rec_maxtime = maxtime
        d.nBitRate = BitRate : d.nSampleRate = SampleRate : d.sEncoding = sEncoding

        dataList.Add(d)
        d.num = ifc.request(Pronto.Audio.enPriority.pr_low, False, False, d)
    End Sub

    ' stop recording
    Public Sub stop_recording()
        ' With no current job, or a playback, nothing is stopped; if the recording has not begun
        ' yet, StopPending makes the begin handler stop it at once.
        If is_playing_num = 0 Then Exit Sub
        ' stop recording immedeatly
        If IsRecording Then
            sr.Stopp()
        ElseIf get_data(is_playing_num).rec Then
            ' recording not yet started: register some to unregister later
            StopPending = True : Exit Sub
        End If
    End Sub

    ' true, if recording-tasks markt as active in dataList
    Private Function pending_rec_task() As Boolean
        For Each d As SrData In dataList
            If d.rec Then Return True
        Next d
        Return False
    End Function

    ' find unused entry for ifc.request()
    Private Function get_data(ByVal num As Integer) As SrData
        ' An exact number match wins; otherwise the first unnumbered entry is claimed and stamped.
        ' Nothing means the number is unknown, and callers release it.
        For Each d As SrData In dataList
            If d.num = num Then Return d
        Next
        For Each d As SrData In dataList
            If d.num = 0 Then d.num = num : Return d
        Next
        Return Nothing
    End Function

    ' release all recording tasks and remove them from dataList
    Private Sub del_rec_tasks()
        ' The scan restarts after each removal because removing inside a For Each would break the
        ' enumeration.
        While True
            Dim d As SrData = find_rec_tasks()
            If d Is Nothing Then
                ' no more recording-task
                Exit Sub
            Else
                ifc.released(d.num, True)
                dataList.Remove(d)
            End If
        End While
    End Sub

    ' first record-task in dataList, Nothing if none
    Private Function find_rec_tasks() As SrData
        For Each d As SrData In dataList
            If d.rec Then Return d
        Next
        Return Nothing
    End Function

#Region "ifc events"
    ' playback/recording priority is the highest
    Private Sub ifc_StartAud(ByVal num As Integer) Handles ifc.StartAud
        Dim d As SrData = get_data(num)
        If d Is Nothing Then ifc.released(num, True) : Exit Sub

        ' if there are other tasks before: forget about them
        Dim pos As Integer = dataList.IndexOf(d)
        ' Earlier entries are dropped without being released; for example, with pos 2, entries 0
        ' and 1 are removed.
        dataList.RemoveRange(0, pos)
        is_playing_num = d.num

        If d.rec Then
            sr.Record(d.fname, d.rec_maxtime, d.nSampleRate, d.nBitRate, d.sEncoding)
        Else
            ' Volume is applied only when a job starts; a SetVolume during playback takes effect
            ' on the next start.
            sr.PlaybackRate = 100 : sr.PlaybackVolume = _vol
            If d.paused Then
                sr.ResumePlayback() : d.paused = False
            Else
                sr.Playback(d.fname)
                ' The watchdog is armed only for fresh playback, not for resume or recording.
                Timeout.Enabled = True
            End If
        End If
    End Sub

    Private Sub ifc_PauseAud(ByVal num As Integer) Handles ifc.PauseAud
        Dim d As SrData = get_data(num)
        If d Is Nothing Then ifc.released(num, True) : Exit Sub

        If num = is_playing_num Then
            sr.PausePlayback() : d.paused = True
        Else
            ' A job that is not current is handed back but stays in dataList.
            ifc.released(num, False)
        End If
    End Sub

    Private Sub ifc_StopAud(ByVal num As Integer) Handles ifc.StopAud
        Dim d As SrData = get_data(num)
        If d Is Nothing Then ifc.released(num, True) : Exit Sub

        If num = is_playing_num Then
            If (d.rec = False And IsPlaying) Or (d.rec And IsRecording) Then
                ' playing or recording already: just stop it
                sr.Stopp()
            Else
                ' not started yet: register for stopping pending state
                StopPending = True
            End If
        Else
            ifc.released(num, False)
        End If
    End Sub

    Private Sub ifc_SetVolume(ByVal num As Integer, ByVal vol As Integer) Handles ifc.SetVolume
        _vol = vol
    End Sub

#End Region

#Region "sr events"
    ' playback is paused
    Private Sub sr_OnPaused() Handles sr.OnPaused
        If is_playing_num <> 0 Then
            ' Released without deletion, so a later StartAud can resume this entry through its
            ' paused flag.
            Dim d As SrData = get_data(is_playing_num)
            If d IsNot Nothing Then d.paused = True
            ifc.released(is_playing_num, False)
        End If
    End Sub

    'playback or recording completed
    Private Sub sr_OnPlayRecComplete() Handles sr.OnPlayComplete, sr.OnRecordingComplete
        IsRecording = False : IsPlaying = False
        Dim num As Integer = is_playing_num
        If num <> 0 Then
            Dim d As SrData = get_data(num)
            If d IsNot Nothing Then dataList.Remove(d)
            ' This is cleared before the release, so if the release starts the next job at once,
            ' that job's number is not overwritten.
            is_playing_num = 0
            ifc.released(num, True)
        End If
    End Sub

    Private Sub sr_OnPlayBegin() Handles sr.OnPlayBegin
        Timeout.Enabled = False
        IsPlaying = True
        If StopPending Then StopPending = False : sr.Stopp()
    End Sub

    Private Sub sr_OnRecordingBegin() Handles sr.OnRecordingBegin
        IsRecording = True
        If StopPending Then StopPending = False : sr.Stopp()
    End Sub

    ' for unknown reasons sometimes the OnPlaybackComplete is not fired.
    Private WithEvents Timeout As Timer
    Private Sub Timeout_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timeout.Tick
        Timeout.Enabled = False
        ' This only fires 5000 ms after Playback if OnPlayBegin never arrived, since that handler
        ' disables the timer. Running begin then complete repeats the normal event order and frees
        ' the channel.
        sr_OnPlayBegin()
        sr_OnPlayRecComplete()
    End Sub

#End Region

End Class
