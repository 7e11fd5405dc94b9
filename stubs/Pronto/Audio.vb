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
        pr_normal
        pr_high
        PT_0_NOTIFY
    End Enum

    Public Class clsSpeaker

        Public Delegate Sub SpeechCallback(ByVal notification As SpeechNotifications)

        ''' <summary>What a speaker reports back on an utterance (completed, stopped, word markers).</summary>
        Public Class SpeechNotifications
            Public Enum enNotification
                SENT_COMPLETED
                SENT_STOPPED
                WORD_MARKER
            End Enum
            Public ReadOnly Callback As [Delegate]
            Public ReadOnly WindowMessage As Object
            Public ReadOnly ID As Integer
            Public Notification As enNotification
            Public Sub New(ByVal callback As [Delegate], ByVal windowMessage As Object, ByVal id As Integer)
                Me.Callback = callback
                Me.WindowMessage = windowMessage
                Me.ID = id
            End Sub
        End Class

        Public volume As Integer = 50
        Public rate As Integer = 50
        Public pitch As Integer = 50

        Public Sub speak(ByVal text As String, Optional ByVal notifications As SpeechNotifications = Nothing, Optional ByVal queued As Boolean = False)
            Output.Speech(text)
        End Sub

        Public Sub ShutUp()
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
