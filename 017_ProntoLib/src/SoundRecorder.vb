''' <summary>
''' Records from the audio capture device into a file and plays a file back through the audio
''' device.
''' </summary>
Public Class SoundRecorder
    Public Event OnPlayBegin()
    Public Event OnPaused()
    Public Event OnPlayComplete()
    Public Event OnRecordingBegin()
    Public Event OnRecordingComplete()

    Private iRate As Integer = 100
    Private iVolume As Integer = 100

    Public Sub Record(ByVal FileName As String, ByVal MaxTime As Integer, ByVal SampleRate As Integer, ByVal BitRate As Integer, ByVal Encoding As String)
    End Sub

    Public Sub Playback(ByVal FileName As String)
    End Sub

    Public Sub PausePlayback()
    End Sub

    Public Sub ResumePlayback()
    End Sub

    Public Sub Stopp()
    End Sub

    ''' <summary>
    ''' Playback speed in percent; 100 is normal.
    ''' </summary>
    Public Property PlaybackRate() As Integer
        Get
            Return iRate
        End Get
        Set(ByVal value As Integer)
            iRate = value
        End Set
    End Property

    Public Property PlaybackVolume() As Integer
        Get
            Return iVolume
        End Get
        Set(ByVal value As Integer)
            iVolume = value
        End Set
    End Property
End Class
