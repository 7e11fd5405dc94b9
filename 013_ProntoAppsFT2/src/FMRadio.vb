' Drives the FM radio: it switches the tuner on and off, holds an audio channel between Start and
' Stop, seeks stations through clsFMScanner, and plays or saves numbered presets kept by
' clsPresetRadioStations. Scanner and preset-store events come back here and are turned into
' OnRadioStationInfo and OnNotification for the caller. An automatic preset is a chain:
' StartAutomaticStationsPreset starts one upward seek, and each found frequency is collected and
' triggers the next seek until a frequency repeats. The list then goes to the preset store, whose
' completion event reports the count and plays preset 1. bPresetStationMode records whether the
' last tuning came from a preset or from a seek.
Imports ProntoLib
Imports Pronto
Imports Pronto.Audio

Public Class FMRadio
    ''' <summary>
    ''' Sentinel meaning no audio channel is held, so AudioRequest and AudioRelease each act only in
    ''' the matching state.
    ''' </summary>
    Private Const CH_EMPTY As Integer = -999

    ''' <summary>
    ''' Channel number returned by DRAudio.request, or CH_EMPTY; guarding on it keeps a second
    ''' request or a double release from reaching the interface.
    ''' </summary>
    Private nChNum As Integer = CH_EMPTY

    Private WithEvents DRAudio As clsAudioIfc

    Private Sub AudioInit()
        ' A channel still held (taken by New when Start calls this) is released on the old
        ' interface, so the following AudioRequest asks the new interface for a channel.
        AudioRelease()
        DRAudio = New clsAudioIfc()
        AudioRequest()
    End Sub
    Private Sub AudioRequest()
        If nChNum = CH_EMPTY Then
            ' Keeps the channel granted by the current DRAudio, and AudioRelease later hands this
            ' number back to that same interface.
            nChNum = DRAudio.request(enPriority.PT_0_NOTIFY, False, False, Nothing)
        End If
    End Sub
    Private Sub AudioRelease()
        If nChNum <> CH_EMPTY Then
            ' Releases the channel before DRAudio can be replaced, then resets to CH_EMPTY so that
            ' later calls do nothing until a new request is made.
            DRAudio.released(nChNum, True)
            nChNum = CH_EMPTY
        End If
    End Sub

    Public oFMRadioMessages As clsFMRadioMessages

    Public bFMOn As Boolean = False
    Public WithEvents oFMScanner As clsFMScanner
    Public Event OnRadioStationInfo(ByVal Info As String)
    Public Event OnNotification(ByVal Message As String)

    ''' <summary>
    ''' Options and the preset store below are both built from the same FMROptions.xml name.
    ''' </summary>
    Dim CurrentFMRadioOptions As New clsFMRadioOptions("FMROptions.xml")
    Public CurrentPresetRadioStation As clsPresetFMRadioStation

    Public CurrentRadioStation As clsPresetFMRadioStation
    ''' <summary>
    ''' Number of stations the last automatic preset collected; the completion handler reads it for
    ''' its notification.
    ''' </summary>
    Dim iNrOfRadioStationsFound As Integer = 0

    Public bPresetStationMode As Boolean = False
    ''' <summary>
    ''' When True, the completion of a save or of an automatic preset leaves the radio muted;
    ''' SavePresetRadioStation resets it to False.
    ''' </summary>
    Public bNoResume As Boolean = False

    ''' <summary>
    ''' One-based number of the preset last played, 0 until one plays;
    ''' Next/PreviousStoredRadioStation step from it and SavePresetRadioStation passes it to the
    ''' store.
    ''' </summary>
    Private CurrentPresetRadioStationNumber As Integer = 0

    ''' <summary>
    ''' Frequencies collected during an automatic preset, kept in the order the scanner found them.
    ''' </summary>
    Private TempFoundRadioStations As ArrayList

    Private WithEvents PresetRadioStations As New clsPresetRadioStations("FMROptions.xml")

#Region "Automatic Preset"
    ''' <summary>
    ''' True while an automatic preset is collecting; it routes OnFMRadioStationFound to the
    ''' collector instead of the display, and is cleared once a frequency repeats.
    ''' </summary>
    Dim bAutomaticPresetOperation As Boolean = False
#End Region

    ''' <summary>
    ''' The scanner and TempFoundRadioStations are created before AudioInit and before any scanner
    ''' event can arrive.
    ''' </summary>
    Sub New(ByVal oMessages As clsFMRadioMessages)
        oFMRadioMessages = oMessages
        bPresetStationMode = False

        TempFoundRadioStations = New ArrayList

        oFMScanner = New clsFMScanner
        AudioInit()
        CurrentRadioStation = New clsPresetFMRadioStation
    End Sub

    Property FMRadioOptions() As clsFMRadioOptions
        Get
            Return CurrentFMRadioOptions
        End Get
        Set(ByVal Value As clsFMRadioOptions)
            CurrentFMRadioOptions = Value
        End Set
    End Property

    Public Function CheckIfTunned() As Boolean
        If Radio.Tuned Then
            Return True
        End If
        Return False
    End Function
    Public Sub SavePresetRadioStation(ByVal nbrOfPresetRadioStation As Integer, ByRef radiostation As clsPresetFMRadioStation)
        bNoResume = False
        ' Mutes before handing the station to the store; PresetRadioStations_StationsSaveCompleted
        ' unmutes again because bNoResume was just cleared.
        Mute(True)
        PresetRadioStations.SavePresetRadioStation(nbrOfPresetRadioStation, radiostation, CurrentPresetRadioStationNumber)
    End Sub

#Region "Manual and Automatic Preset"
    ''' <summary>
    ''' One handler serves both uses of the scanner: collecting during an automatic preset, or
    ''' showing the result of a manual seek.
    ''' </summary>
    Private Sub oFMScanner_OnFMRadioStationFound(ByVal Freq As Double) Handles oFMScanner.OnFMRadioStationFound
        If bAutomaticPresetOperation Then
            AddToTempRadioStationsArray(Freq)
            ' Collecting stops once AddToTempRadioStationsArray meets a frequency it already holds
            ' and clears bAutomaticPresetOperation; then no further seek starts.
            If bAutomaticPresetOperation Then SeekUP(Nothing)
        Else
            ' A seek gives no station name, so the frequency text serves as the name. A new station
            ' object, so that a preset slot holding the previous one keeps it.
            CurrentRadioStation = New clsPresetFMRadioStation
            CurrentRadioStation.Name = oFMScanner.CurrentFrequency.ToString
            CurrentRadioStation.Frequency = oFMScanner.CurrentFrequency.ToString
            RaiseEvent OnRadioStationInfo(DisplayFMRadioStationInfo)
        End If
    End Sub

    Public Function CheckIfAutomaticPresetIsDone() As Boolean
        If bAutomaticPresetOperation = False Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Runs after the store has taken the list passed from AddToTempRadioStationsArray.
    ''' </summary>
    Private Sub PresetRadioStations_StationsAutomaticPresetCompeted() Handles PresetRadioStations.StationsAutomaticPresetCompeted
        If iNrOfRadioStationsFound > 10 Then
            ' Possible if .10 range is chosen
            RaiseEvent OnNotification(iNrOfRadioStationsFound & " " & oFMRadioMessages.msg_StationsFound & ". " & oFMRadioMessages.msg_10RadioStationsAreStored)

        Else
            RaiseEvent OnNotification(iNrOfRadioStationsFound & " " & oFMRadioMessages.msg_StationsFound)
        End If

        ' Tunes preset 1 after the run, so CurrentPresetRadioStationNumber becomes 1 if that slot
        ' holds a name.
        PlayPresetRadioStation(1)
        If bNoResume = False Then
            Mute(False)
        End If
    End Sub

    Private Sub PresetRadioStations_StationsPresetError() Handles PresetRadioStations.StationsPresetError
        Pronto.StandardDialogs.MsgBox.Show(oFMRadioMessages.msg_Error & " " & oFMRadioMessages.msg_UnableToSaveRadioStations, oFMRadioMessages.msg_Error & " " & oFMRadioMessages.msg_UnableToSaveRadioStations, 0, 2, Nothing)
    End Sub

    Public Sub StartAutomaticStationsPreset(ByVal cookie As Object)
        ' a problem can be encountered here because at this moment clsFMPlayer audio isn't started with dsp.start.
        ' sometimes after a reset the dsp isn't yet active, so an error occurs when he tries to change the frequency. 
        ' solution: use default frequency (88 MHz)
        Radio.SetFrequency(Val(clsFMScanner.MIN_FMFREQ))
        ' Clears the previous run so the repeat test compares only this sweep's frequencies.
        TempFoundRadioStations.Clear()
        bAutomaticPresetOperation = True
        oFMScanner.SeekUP()
        iNrOfRadioStationsFound = 0

    End Sub

    Public Sub AddToTempRadioStationsArray(ByVal TunePosition As Double)
        Dim oRadioStation As New clsPresetFMRadioStation
        oRadioStation.Name = TunePosition.ToString
        oRadioStation.Genre = ""
        oRadioStation.Frequency = TunePosition.ToString
        ' Example: seeks find 88.5, 95.0 and 101.2, then wrap to 88.5; the first three are added,
        ' the fourth matches, so the count becomes 3 and the list goes to the store.
        If TempFoundRadioStations.Count > 0 Then
            Dim bFoundRadioStationCompare As Boolean = False
            For i As Integer = 0 To TempFoundRadioStations.Count - 1
                ' Frequencies are compared as the text from Double.ToString, so a station counts
                ' as repeated only if its text matches exactly.
                If oRadioStation.Frequency = TryCast(TempFoundRadioStations(i), clsPresetFMRadioStation).Frequency Then
                    bFoundRadioStationCompare = True
                End If
            Next
            ' Stop our method when we reach the first station again
            If bFoundRadioStationCompare Then
                iNrOfRadioStationsFound = TempFoundRadioStations.Count
                PresetRadioStations.AutomaticStationsPreset(TempFoundRadioStations)
                bAutomaticPresetOperation = False
            Else
                TempFoundRadioStations.Add(oRadioStation)
            End If
        Else
            TempFoundRadioStations.Add(oRadioStation)
        End If
    End Sub
#End Region
    Public Sub SeekUP(ByVal cookie As Object)
        ' Leaves preset mode; the seeks chained during an automatic preset also pass through here.
        bPresetStationMode = False
        oFMScanner.SeekUP()
    End Sub
    Public Sub SeekDN(ByVal cookie As Object)
        bPresetStationMode = False
        oFMScanner.SeekDown()
    End Sub

    Public Function DisplayFMRadioStationInfo() As String
        Dim station As String
        ' Tune position, stereo flag and field strength are read from Radio at call time, so the
        ' text reflects the live tuning, not CurrentRadioStation.
        station = String.Format("{0}: {1} {2} {3}, {4}; {5}, {6} {7} {8}", oFMRadioMessages.msg_Station, oFMRadioMessages.msg_Frequency, Radio.TunePosition.ToString, oFMRadioMessages.msg_FrequencyUM, oFMRadioMessages.msg_Stereo, Radio.Stereo.ToString, oFMRadioMessages.msg_SignalStrength, Radio.FieldStrength, oFMRadioMessages.msg_SignalStrengthUM)
        Return station
    End Function

    Public Sub PlayPresetRadioStation(ByVal presetstationnumber As Integer)
        bPresetStationMode = True
        If Not PresetRadioStations Is Nothing Then
            ' presetstationnumber is one-based while PRS is indexed from zero, so preset 1 is
            ' PRS(0).
            CurrentPresetRadioStation = PresetRadioStations.PRS(presetstationnumber - 1)

            ' An empty name marks an unused slot: the slot is reported, but
            ' CurrentPresetRadioStation already points at it while the tuning and current number
            ' stay unchanged.
            If PresetRadioStations.PRS(presetstationnumber - 1).Name = "" Then
                RaiseEvent OnNotification(oFMRadioMessages.msg_NoPresetRadioAtThisPosition)
            Else
                CurrentPresetRadioStationNumber = presetstationnumber
                CurrentRadioStation = CurrentPresetRadioStation
                RaiseEvent OnRadioStationInfo(presetstationnumber & " " & PresetRadioStations.PRS(presetstationnumber - 1).Name)
                ' Tunes after raising the info event, so listeners get the preset number and name
                ' before the frequency changes.
                Radio.SetFrequency(PresetRadioStations.PRS(presetstationnumber - 1).Frequency.ToString)
            End If
        Else
            RaiseEvent OnNotification(oFMRadioMessages.msg_NoPresetRadioStations)
        End If
    End Sub
    Public Sub NextStoredRadioStation()
        ' only values between 1 and 10 are accepted 
        If CurrentPresetRadioStationNumber >= 0 And CurrentPresetRadioStationNumber < 10 Then
            PlayPresetRadioStation(CurrentPresetRadioStationNumber + 1)
        End If
    End Sub

    Public Sub PreviousStoredRadioStation()
        ' Steps down one from 2..10 and stops at preset 1.
        If CurrentPresetRadioStationNumber > 1 And CurrentPresetRadioStationNumber <= 10 Then
            PlayPresetRadioStation(CurrentPresetRadioStationNumber - 1)
        End If
    End Sub

    Public Sub Start()
        bPresetStationMode = False
        ' The audio channel is taken before the radio is switched on, and each Start sets the
        ' scanner back to the minimum frequency.
        AudioInit()
        Radio.On()
        bFMOn = True
        oFMScanner.CurrentFrequency = Val(clsFMScanner.MIN_FMFREQ)
    End Sub

    Public Sub [Stop]()
        ' Switches off before releasing the channel, the reverse of Start.
        Radio.Off()
        bFMOn = False
        AudioRelease()
    End Sub

    Public Sub Mute(ByVal bMute As Boolean, Optional ByVal bManualMuted As Boolean = False)
        Dim mute As Byte
        Dim muted As Byte
        ' Radio control register 13: 1 = unmute, 0 = mute
        muted = I2C.ReadRadio(13)
        If bMute = True Then
            ' Read-modify-write: &HFB clears only bit 2 (value 4) and &H4 sets it, so the other
            ' bits of register 13 are written back unchanged; for example, a read of &H0F is
            ' written as &H0B when muting.
            mute = muted And &HFB
            ' The muted text is shown only for a mute the user asked for, not for the internal
            ' mutes around saves.
            If bManualMuted Then RaiseEvent OnRadioStationInfo(oFMRadioMessages.msg_Muted)
        Else
            mute = muted Or &H4
        End If
        I2C.WriteRadio(13, mute)
    End Sub

    Private Sub oFMScanner_OnNoRadioStationFound() Handles oFMScanner.OnNoRadioStationFound
        RaiseEvent OnRadioStationInfo(oFMRadioMessages.msg_NoFMRadioStationFound)
    End Sub

    Private Sub oFMScanner_OnSeekStart() Handles oFMScanner.OnSeekStart
        RaiseEvent OnRadioStationInfo(oFMRadioMessages.msg_Seeking)
    End Sub

    Private Sub PresetRadioStations_StationsSaveCompleted() Handles PresetRadioStations.StationsSaveCompleted
        ' Resumes sound after the mute in SavePresetRadioStation unless bNoResume was set in the
        ' meantime.
        If bNoResume = False Then
            Mute(False)
        End If
    End Sub

End Class
