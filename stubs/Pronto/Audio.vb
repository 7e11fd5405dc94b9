' Stand-in for the notetaker shell's audio and speech API (namespace Pronto.Audio). Speech is printed
' as "speech: <text>"; beeps and sound files are not played.
Namespace Pronto.Audio

    Public Enum enBeep
        ding
        err
        ready
        einval
        neg1
        BEEP_INFO_MESSAGE
        BEEP_KEY_NOT_ASSIGNED
    End Enum

    Public Enum enPriority
        pr_low
        PT_0_NOTIFY
    End Enum

    Public Class clsSpeaker

        ''' <summary>What a speaker reports back on an utterance: started, completed or stopped.</summary>
        Public Class SpeechNotifications
            Public Enum NotificationTypes
                SENT_STARTED
                SENT_COMPLETED
                SENT_STOPPED
            End Enum

            Public Delegate Sub fnNotification(ByVal NotificationType As NotificationTypes, ByVal Cookie As Object)
            Public Delegate Sub fnWordMarker(ByVal Position As Integer, ByVal Cookie As Object)

            Private ReadOnly m_Callback As fnNotification
            Private ReadOnly m_Cookie As Object

            Public Sub New(ByVal callback As fnNotification, ByVal wordMarker As fnWordMarker, ByVal cookie As Object)
                m_Callback = callback
                m_Cookie = cookie
            End Sub

            ''' <summary>
            ''' The stand-in speaks (prints) an utterance at once, so it has started and completed when
            ''' the speak call returns: both are reported then, through the caller's context. No word
            ''' markers are reported.
            ''' </summary>
            Friend Sub Spoken()
                Dim ctx As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
                If ctx Is Nothing Then ctx = New Threading.SynchronizationContext
                ctx.Post(Sub(c)
                             m_Callback(NotificationTypes.SENT_STARTED, c)
                             m_Callback(NotificationTypes.SENT_COMPLETED, c)
                         End Sub, m_Cookie)
            End Sub
        End Class

        Public volume As Integer = 50
        Public rate As Integer = 50
        Public pitch As Integer = 50

        Public Sub speak(ByVal text As String, Optional ByVal notifications As SpeechNotifications = Nothing, Optional ByVal queued As Boolean = False)
            Output.Speech(text)
            If notifications IsNot Nothing Then notifications.Spoken()
        End Sub

    End Class

    Public Module AudioFunctions

        Public ReadOnly SpeakerSystem As New clsSpeaker
        Public ReadOnly SpeakerContent As New clsSpeaker

        Public Sub ShutUp()
        End Sub

        Public Sub beep(Optional ByVal kind As enBeep = enBeep.ding, Optional ByVal wait As Boolean = False)
        End Sub

        Public Sub BusyBeep_Start(ByVal priority As Threading.ThreadPriority, ByVal file As String, ByVal wait As Boolean)
        End Sub

        Public Sub BusyBeep_Stop(ByVal wait As Boolean)
        End Sub

    End Module

End Namespace
