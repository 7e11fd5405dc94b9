' Keeps ten preset FM stations in PRS, loaded slot by slot from a user data file and written back
' the same way. Saving runs on worker threads: they fill PRS and then post private messages to
' this MessageWindow's handle. WndProc handles those messages on the window's thread, where it
' beeps, writes all ten slots and raises the completion or error events. A single save goes
' SavePresetRadioStation, SavePRS, FillPRSData, then the saved message and Save. An automatic
' preset fills slots 1 to n from a list before posting that same message.
Imports Microsoft.WindowsCE.Forms
Imports System.Threading
Imports Pronto
Public Class clsPresetRadioStations
    Inherits MessageWindow

    Private sPresetRadioStationsFile As String
    Const C_RADIO_STATION_ As String = "RadioStation"
    Public PRS(9) As clsPresetFMRadioStation
    ''' <summary>
    ''' Loop counter shared by the constructor, AutomaticPreset and Save, so a worker loop and Save
    ''' running together use the same variable.
    ''' </summary>
    Private i As Integer
    Private Rstation As clsPresetFMRadioStation
    Private NrofPresetRadioStation As Integer
    Private FMRStationsForAutomaticPreset As System.Collections.ArrayList = New ArrayList()
    Private CurrentPresetRadioStationNr As Integer
    Private bAutomaticPresetMode As Boolean = False
    Public Event StationsPresetError()
    Public thStationSave As Thread
    Public thAutomaticPreset As Thread
    Private bStopAutomaticPresetThread As Boolean = False
    Private bStopStationPresetThread As Boolean = False
    Public Event StationsSaveCompleted()
    Public Event StationsAutomaticPresetCompeted()
    ''' <summary>
    ''' These ids sit in the WM_APP range, which is reserved for an application's private window
    ''' messages.
    ''' </summary>
    Private Const C_STATION_SAVEDOK As Integer = &H8005
    Private Const C_STATION_SAVEERROR As Integer = &H8006
    Private Const C_STATION_SAVING As Integer = &H8007
    ''' <summary>
    ''' Captured at construction so the worker threads can post to this window.
    ''' </summary>
    Private WHandle As IntPtr = Me.Hwnd

    Protected Overrides Sub WndProc(ByRef m As Message)
        Select Case m.Msg
            Case C_STATION_SAVEDOK
                Save()
            Case C_STATION_SAVEERROR
                ' AutomaticPreset checks this flag before each slot, so an error stops the
                ' remaining slots and skips the final save.
                bStopAutomaticPresetThread = True
                bStopStationPresetThread = True

                Pronto.Audio.beep(Pronto.Audio.enBeep.BEEP_KEY_NOT_ASSIGNED, False)
                RaiseEvent StationsPresetError()

            Case C_STATION_SAVING
                Pronto.Audio.beep(Pronto.Audio.enBeep.BEEP_INFO_MESSAGE, False)

        End Select
    End Sub

    ''' <summary>
    ''' nbrofPresetRadioStation is the 1-based target slot; CurrentPresetRadioStationNumber is the
    ''' 1-based slot to copy from when radiostation is Nothing.
    ''' </summary>
    Public Sub SavePresetRadioStation(ByVal nbrofPresetRadioStation As Integer, ByVal radiostation As clsPresetFMRadioStation, ByVal CurrentPresetRadioStationNumber As Integer)
        Me.NrofPresetRadioStation = nbrofPresetRadioStation
        Me.Rstation = radiostation
        CurrentPresetRadioStationNr = CurrentPresetRadioStationNumber
        bStopStationPresetThread = False
        thStationSave = New Thread(AddressOf SavePRS)
        thStationSave.Start()
    End Sub
    Private Sub SavePRS()
        FillPRSData()
        Dim m As Message
        m = New Message()
        m.HWnd = WHandle
        m.Msg = C_STATION_SAVEDOK
        MessageWindow.PostMessage(m)
    End Sub
    Public Sub FillPRSData()
        ' Slot 3 maps to PRS(2); slot 0 or 11 posts the error message and leaves PRS unchanged.
        If (NrofPresetRadioStation >= 1) And (NrofPresetRadioStation <= 10) Then

            If Not Rstation Is Nothing Then
                PRS(NrofPresetRadioStation - 1) = Rstation
            Else
                'se è andata storta la ricerca freq copio dalla precedente
                If (CurrentPresetRadioStationNr > 0) AndAlso (PRS(CurrentPresetRadioStationNr - 1).Name <> "") Then
                    ' This copies the reference, so both slots then point to the same station
                    ' object.
                    PRS(NrofPresetRadioStation - 1) = PRS(CurrentPresetRadioStationNr - 1)
                End If
            End If

            Dim m As Message
            m = New Message()
            m.HWnd = WHandle
            m.Msg = C_STATION_SAVING
            ' A Nothing station with no source slot still ends here, leaving the target slot as it
            ' was.
            MessageWindow.PostMessage(m)

        Else

            Dim m As Message
            m = New Message()
            m.HWnd = WHandle
            m.Msg = C_STATION_SAVEERROR
            MessageWindow.PostMessage(m)
        End If
    End Sub
    Public Sub New(sPresetRadioStationsFile As String)
        Me.sPresetRadioStationsFile = sPresetRadioStationsFile

        For i = 0 To 9
            PRS(i) = New clsPresetFMRadioStation()
            ' Because & binds more loosely than +, i + 1 is computed first; i = 0 gives the key
            ' "RadioStation1".
            FormReader.ReadUserData(PRS(i), sPresetRadioStationsFile, C_RADIO_STATION_ & i + 1)
        Next

    End Sub
    Private Sub AutomaticPreset()
        For i = 1 To FMRStationsForAutomaticPreset.Count
            If Not bStopAutomaticPresetThread Then
                NrofPresetRadioStation = i
                ' An item that is not a clsPresetFMRadioStation becomes Nothing, and with
                ' CurrentPresetRadioStationNr at 0 its slot keeps its old contents.
                Rstation = TryCast(FMRStationsForAutomaticPreset.Item(i - 1), clsPresetFMRadioStation)
                CurrentPresetRadioStationNr = 0
                FillPRSData()
            Else
                ' Returns without posting the saved message, so nothing is written to the file.
                Exit Sub
            End If
        Next
        ' Slots beyond the list's count are not touched and keep their earlier stations.
        Dim m As Message
        m = New Message()
        m.HWnd = WHandle
        m.Msg = C_STATION_SAVEDOK
        MessageWindow.PostMessage(m)
    End Sub
    Public Sub AutomaticStationsPreset(ByVal AutoFMRadioStations As System.Collections.ArrayList)

        'se sono più di 10 prendo i primi 10 senza ordinarli.
        If AutoFMRadioStations.Count > 10 Then
            Dim i As Integer = 0
            ' A new list each run: the one of an earlier run may hold its stations or be that
            ' run's caller's list.
            FMRStationsForAutomaticPreset = New ArrayList()
            For i = 0 To 9
                FMRStationsForAutomaticPreset.Add(AutoFMRadioStations.Item(i))
            Next

        Else
            ' Ten or fewer stations: the caller's list is used directly and is read later by the
            ' worker thread.
            FMRStationsForAutomaticPreset = AutoFMRadioStations
        End If

        ' Tells Save to raise StationsAutomaticPresetCompeted instead of StationsSaveCompleted,
        ' and Save clears it again.
        bAutomaticPresetMode = True
        bStopAutomaticPresetThread = False
        thAutomaticPreset = New Thread(AddressOf AutomaticPreset)
        thAutomaticPreset.Start()

    End Sub
    ''' <summary>
    ''' Runs from WndProc on the window's thread after a saved message, so both events are raised on
    ''' that thread.
    ''' </summary>
    Public Sub Save()
        For i = 0 To 9
            FormReader.WriteUserData(PRS(i), sPresetRadioStationsFile, C_RADIO_STATION_ & i + 1)
        Next
        If bAutomaticPresetMode Then
            bAutomaticPresetMode = False
            RaiseEvent StationsAutomaticPresetCompeted()
        Else
            RaiseEvent StationsSaveCompleted()
        End If
    End Sub

End Class
