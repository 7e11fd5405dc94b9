''' <summary>
''' Drives the FM tuner through ProntoLib.Radio and turns its state into events. Seek and frequency
''' calls only set flags, and a 100 ms timer then polls the tune position and tuned flag on each
''' tick to decide which event to raise.
''' </summary>
Public Class clsFMScanner
    Public Const MIN_FMFREQ As String = "88"
    Public Const MAX_FMFREQ As String = "108"

    Private bSeeking As Boolean = False
    ''' <summary>
    ''' Val("88") gives 88.0, the starting value until the first timer tick reads the real tune
    ''' position.
    ''' </summary>
    Private currentFMFrequency As Double = Val(MIN_FMFREQ)
    Private settingCurrentFreq As Boolean = False
    Public Event OnSeekStart()
    Public Event OnFMRadioStationFound(ByVal Freq As Double)
    Public Event OnNoRadioStationFound()

    Private iSeekCount As Integer = 0

    Private WithEvents t_TunedIn As New Timer()

    Public Sub CancelSeek()
        bSeeking = False
        ' Retunes to the last frequency the timer polled, which is where the tuner was before any
        ' later seek movement was sampled.
        ProntoLib.Radio.SetFrequency(currentFMFrequency)
    End Sub
    Public Property CurrentFrequency() As Double
        Get
            Return currentFMFrequency
        End Get
        Set(ByVal value As Double)
            ProntoLib.Radio.SetFrequency(value)
            ' The value is not stored here; the next tick reads TunePosition and reports it
            ' through OnFMRadioStationFound.
            settingCurrentFreq = True
        End Set
    End Property
    Public Sub SeekUP()
        ProntoLib.Radio.Seek(True)
        bSeeking = True
        iSeekCount = 0
        RaiseEvent OnSeekStart()
    End Sub
    Public Sub SeekDown()
        ProntoLib.Radio.Seek(False)
        bSeeking = True
        iSeekCount = 0
        RaiseEvent OnSeekStart()
    End Sub

    Public Sub New()

        t_TunedIn.Interval = 100
        t_TunedIn.Enabled = True
    End Sub
    Private Sub t_TunedIn_Tick(sender As Object, e As System.EventArgs) Handles t_TunedIn.Tick
        currentFMFrequency = ProntoLib.Radio.TunePosition
        If bSeeking Then
            ' Each tick without a tuned signal adds one, so about 51 ticks, roughly five seconds
            ' at 100 ms, pass before the seek is given up.
            If iSeekCount > 50 Then
                bSeeking = False
                iSeekCount = 0
                RaiseEvent OnNoRadioStationFound()
            End If
            If ProntoLib.Radio.Tuned Then
                bSeeking = False
                RaiseEvent OnFMRadioStationFound(currentFMFrequency)
            Else
                iSeekCount = iSeekCount + 1
            End If
        End If
        If settingCurrentFreq Then
            settingCurrentFreq = False
            RaiseEvent OnFMRadioStationFound(currentFMFrequency)
        End If
    End Sub

End Class
