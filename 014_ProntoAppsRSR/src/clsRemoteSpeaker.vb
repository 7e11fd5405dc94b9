' Bridges a remote speech protocol to the local speaker. Incoming buffers are decoded by
' clsSpeechProtocol, whose Speak, ShutUp, VolumeSet, RateSet and PitchSet events are handled here.
' Start, completion, stop and word-marker callbacks from the local speaker are encoded back and
' raised as OnSpeechCommandToSend for the owner to send. A three-value State gates both
' directions: decoding needs RUNNING, and sending needs anything but IDLE. Two sets of rate, pitch
' and volume are kept so the owner can switch between the notetaker's own settings and the remote
' ones.
Imports Microsoft.VisualBasic
Imports System
Imports System.Security.Cryptography
Imports Pronto
Imports Pronto.Audio
Imports Pronto.StandardDialogs

Public Class clsRemoteSpeaker
    Private Const ESC As Integer = 27
    ''' <summary>
    ''' True from a start notification until a completed or stopped one.
    ''' </summary>
    Private Speaking As Boolean = False

    Dim WithEvents oRemoteSpeakerProtocol As New clsSpeechProtocol
    Public Event OnSpeechCommandToSend(ByRef CommandBuff() As Byte)


    ''' <summary>
    ''' Snapshot of the local settings taken by SaveOriginalSpeechValues, used to undo remote
    ''' changes when remote mode ends.
    ''' </summary>
    Private NTOriginalValues As New NotetakerSpeakerValues
    ''' <summary>
    ''' Filled only by the VolumeSet, RateSet and PitchSet handlers; each field is 0 until its event
    ''' has arrived.
    ''' </summary>
    Private RemoteValues As New NotetakerSpeakerValues

    Private Structure NotetakerSpeakerValues
        Dim iRate As Integer
        Dim iPitch As Integer
        Dim iVolume As Integer
    End Structure

    ''' <summary>
    ''' Takes an initial snapshot so RestoreOriginalSpeechValues has values even if remote mode is
    ''' never entered.
    ''' </summary>
    Public Sub New()
        SaveOriginalSpeechValues()
    End Sub

    Public Sub RestoreRemoteSpeechValues()
        SpeakerContent.pitch = RemoteValues.iPitch
        SpeakerContent.rate = RemoteValues.iRate
        SpeakerContent.volume = RemoteValues.iVolume
    End Sub

    Public Sub SaveOriginalSpeechValues()
        NTOriginalValues.iPitch = SpeakerContent.pitch
        NTOriginalValues.iRate = SpeakerContent.rate
        NTOriginalValues.iVolume = SpeakerContent.volume
    End Sub

    Public Sub RestoreOriginalSpeechValues()
        SpeakerContent.pitch = NTOriginalValues.iPitch
        SpeakerContent.rate = NTOriginalValues.iRate
        SpeakerContent.volume = NTOriginalValues.iVolume
    End Sub

    ''' <summary>
    ''' Completed and stopped notifications are treated alike, so the remote side gets an end
    ''' confirmation however an utterance finishes.
    ''' </summary>
    Private Sub SpeakerCallback(ByVal NotificationType As Audio.clsSpeaker.SpeechNotifications.NotificationTypes, ByVal Cookie As Object)
        Select Case NotificationType
            Case Audio.clsSpeaker.SpeechNotifications.NotificationTypes.SENT_STARTED
                Speaker_OnSpeechStart()
            Case Audio.clsSpeaker.SpeechNotifications.NotificationTypes.SENT_COMPLETED
                Speaker_OnSpeechEnd(Cookie)
            Case Audio.clsSpeaker.SpeechNotifications.NotificationTypes.SENT_STOPPED
                Speaker_OnSpeechEnd(Cookie)
        End Select
    End Sub

    Private Sub WordMarkerCallback(ByVal Position As Integer, ByVal Cookie As Object)
        Speaker_OnWordMarker(Position, Cookie)
    End Sub

    Private Sub Speaker_OnSpeechStart()
        Speaking = True
    End Sub

    Private Sub Speaker_OnSpeechEnd(ByVal Cookie As Object)
        Speaking = False
        ' The cookie is the StringID given in oRemoteSpeakerProtocol_Speak, so the confirmation
        ' names the utterance that ended, always with voice 1.
        Dim iStringID As Integer = Cookie
        SendSpeechStopConfirmation(1, iStringID)
    End Sub

    Private Sub Speaker_OnWordMarker(ByVal Index As Integer, ByVal Cookie As Object)
        ' The cookie again carries the StringID; marker type 0 is sent with the word position.
        SendSpeechEvent(Cookie, 0, Index)
    End Sub

    Public Sub StopSpeech(ByVal VoiceID As Integer, ByVal StringID As Integer)
        ShutUp()
    End Sub


    Public Sub SetSpeakerData(ByRef DataBuff() As Byte)
        ' Data arriving while IDLE or PAUSED is discarded without being decoded.
        If State <> eRemoteSpeakerStatus.RUNNING Then Return
        oRemoteSpeakerProtocol.DecodeCommand(DataBuff)
    End Sub

    Private Sub oRemoteSpeakerProtocol_Speak(ByVal VoiceID As Integer, ByVal StringID As Integer, ByVal strText As String) Handles oRemoteSpeakerProtocol.Speak
        ' StringID is passed as the notification cookie so the callbacks above can report which
        ' utterance they belong to.
        SpeakerContent.speak(strText, New clsSpeaker.SpeechNotifications(AddressOf SpeakerCallback, AddressOf WordMarkerCallback, StringID), False)
    End Sub

    Public Sub SpeakInternal(ByVal strText As String)
        ' Goes to SpeakerSystem with no notifications, so local messages never produce
        ' confirmations or events toward the remote side.
        SpeakerSystem.speak(strText, Nothing, False)
    End Sub

    Private Sub oRemoteSpeakerProtocol_ShutUp(ByVal VoiceID As Integer, ByVal StringID As Integer) Handles oRemoteSpeakerProtocol.ShutUp
        StopSpeech(VoiceID, StringID)
    End Sub

    Private Sub SendSpeechStopConfirmation(ByVal VoiceID As Integer, ByVal StringID As Integer)
        SendPackage(oRemoteSpeakerProtocol.EncodeSpeechEndConfirmation(VoiceID, StringID))
    End Sub

    Private Sub SendSpeechEvent(ByVal iStringID As Integer, ByVal iMarkerType As Integer, ByVal iPos As Integer)
        SendPackage(oRemoteSpeakerProtocol.EncodeSpeechEvent(iStringID, iMarkerType, iPos))
    End Sub

    Private Sub SendSpeechParametersRequest(ByVal VoiceID As Integer)
        SendPackage(oRemoteSpeakerProtocol.EncodeSpeechParametersRequest(VoiceID))
    End Sub

    Private Sub oRemoteSpeakerProtocol_VolumeSet(ByVal iVoiceID As Integer, ByVal iVolume As Integer) Handles oRemoteSpeakerProtocol.VolumeSet
        RemoteValues.iVolume = iVolume
        SpeakerContent.volume = iVolume
    End Sub

    Private Sub oRemoteSpeakerProtocol_RateSet(ByVal iVoiceID As Integer, ByVal iRate As Integer) Handles oRemoteSpeakerProtocol.RateSet
        ' Maps the remote value linearly to a percentage: 0 gives 50, 10 gives 100, and -10 gives
        ' 0. It is stored in RemoteValues so remote mode can reapply it, and it is applied at
        ' once. Pitch below uses the same formula.
        Dim iPercent As Integer = 5 * iRate + 50
        RemoteValues.iRate = iPercent
        SpeakerContent.rate = iPercent
    End Sub

    Private Sub oRemoteSpeakerProtocol_PitchSet(ByVal iVoiceID As Integer, ByVal iPitch As Integer) Handles oRemoteSpeakerProtocol.PitchSet
        Dim iPercent As Integer = 5 * iPitch + 50
        RemoteValues.iPitch = iPercent
        SpeakerContent.pitch = iPercent
    End Sub

    Public Enum eRemoteSpeakerStatus
        IDLE
        RUNNING
        PAUSED
    End Enum

    ''' <summary>
    ''' IDLE blocks both receiving and sending; PAUSED blocks only receiving, so end confirmations
    ''' and markers for speech already in progress still go out.
    ''' </summary>
    Dim State As eRemoteSpeakerStatus = eRemoteSpeakerStatus.IDLE
    Public Event OnStatusChange(ByVal Status As eRemoteSpeakerStatus)

    ''' <summary>
    ''' Forces RUNNING from any state and sends a parameter request for voice 0 each time.
    ''' </summary>
    Public Sub Start()
        State = eRemoteSpeakerStatus.RUNNING
        SendSpeechParametersRequest(0)
        RaiseEvent OnStatusChange(State)
    End Sub

    ''' <summary>
    ''' Only Stopp returns to IDLE; Pause and Resumee never do.
    ''' </summary>
    Public Sub Stopp()
        If State = eRemoteSpeakerStatus.IDLE Then Return
        State = eRemoteSpeakerStatus.IDLE
        RaiseEvent OnStatusChange(State)
    End Sub

    Public Sub Pause()
        ' Pause works only from RUNNING and Resumee only from PAUSED, so neither can start a
        ' speaker that was never started.
        If State <> eRemoteSpeakerStatus.RUNNING Then Return
        State = eRemoteSpeakerStatus.PAUSED
        RaiseEvent OnStatusChange(State)
    End Sub

    Public Sub Resumee()
        If State <> eRemoteSpeakerStatus.PAUSED Then Return
        State = eRemoteSpeakerStatus.RUNNING
        SendSpeechParametersRequest(0)
        RaiseEvent OnStatusChange(State)
    End Sub

    Private Sub SendPackage(ByRef Buff() As Byte)
        If State = eRemoteSpeakerStatus.IDLE Then Return
        RaiseEvent OnSpeechCommandToSend(Buff)
    End Sub
End Class
