''' <summary>
''' Translates the speech link's binary messages. Outgoing events are built by passing an empty byte
''' array through modUtils.EncodeGenericInt once per field, and incoming commands are read with
''' modUtils.DecodeGenericInt at fixed 4-byte offsets. DecodeCommand reads the action code at offset
''' 0 and dispatches to one decoder for each handled action, and that decoder pulls the arguments
''' and raises the matching event. In each encoder, the order of the calls is the order of the
''' fields in the message.
''' </summary>
Public Class clsSpeechProtocol

    ''' <summary>
    ''' Every member has an explicit value, so reordering the members does not change the codes; for
    ''' example SHUTUP is 1 and SPEAK is 2.
    ''' </summary>
    Enum eTTSActions

        '/* 0 reserved   */
        SPEAK = 2
        SHUTUP = 1
        VOLUME_SET = 3 ' Args:    int iCurrentVoice, int iVoiceID, int iVolume
        RATE_SET = 5 ' Args:    int iCurrentVoice, int iVoiceID, int iSetsPerSecond
        PITCH_SET = 7 ' Args:    int iCurrentVoice, int iVoiceID, int iPitch
        NO_WORDMARKERS = 9 ' Args:    void
        WORDMARKERS = 10 ' Args:    void

    End Enum

    ''' <summary>
    ''' Each of these codes is written as the first integer of one of the outgoing messages built
    ''' below.
    ''' </summary>
    Enum eTTSEvents
        SPEECHEND = 1
        VOLUME = 2
        WORDMARKER = 3
        SPEECH_PARAMS_REQUEST = 4
    End Enum

    Function EncodeSpeechEndConfirmation(ByVal VoiceID As Integer, ByVal StringID As Integer) As Byte()
        ' An upper bound of -1 makes a zero-length array, so the first EncodeGenericInt call
        ' places the event code at the start of the message.
        Dim retarray(-1) As Byte
        modUtils.EncodeGenericInt(eTTSEvents.SPEECHEND, retarray)
        modUtils.EncodeGenericInt(VoiceID, retarray)
        modUtils.EncodeGenericInt(StringID, retarray)
        Return retarray
    End Function

    Function EncodeSpeechParametersRequest(ByVal VoiceID As Integer) As Byte()
        Dim retArray(-1) As Byte
        modUtils.EncodeGenericInt(eTTSEvents.SPEECH_PARAMS_REQUEST, retArray)
        modUtils.EncodeGenericInt(VoiceID, retArray)
        Return retArray
    End Function

    ''' <summary>
    ''' The fields are written in the order event code, string id, marker type and position, with no
    ''' voice id, unlike the speech-end confirmation.
    ''' </summary>
    Function EncodeSpeechEvent(ByVal iStringID As Integer, ByVal iMarkerType As Integer, ByVal iPos As Integer) As Byte()
        Dim retarray(-1) As Byte
        modUtils.EncodeGenericInt(eTTSEvents.WORDMARKER, retarray)
        modUtils.EncodeGenericInt(iStringID, retarray)
        modUtils.EncodeGenericInt(iMarkerType, retarray)
        modUtils.EncodeGenericInt(iPos, retarray)
        Return retarray
    End Function

    ''' <summary>
    ''' Codes that have no Case here, including NO_WORDMARKERS, WORDMARKERS and any unknown value,
    ''' are ignored and raise no event.
    ''' </summary>
    Sub DecodeCommand(ByRef CommandDataBuff() As Byte)
        Select Case modUtils.DecodeGenericInt(CommandDataBuff, 0)
            Case eTTSActions.SPEAK
                DecodeSpeakCommand(CommandDataBuff)
            Case eTTSActions.SHUTUP
                DecodeShutUpCommand(CommandDataBuff)
            Case eTTSActions.VOLUME_SET
                DecodeSetVolumeCommand(CommandDataBuff)
            Case eTTSActions.RATE_SET
                DecodeSetRateCommand(CommandDataBuff)
            Case eTTSActions.PITCH_SET
                DecodeSetPitchCommand(CommandDataBuff)
        End Select
    End Sub

    Private Sub DecodeSpeakCommand(ByRef CommandBuff() As Byte)
        Dim iVoiceID As Integer
        Dim istringID As Integer
        Dim iStrLen As Integer
        Dim strText As String

        iVoiceID = modUtils.DecodeGenericInt(CommandBuff, 4)
        istringID = modUtils.DecodeGenericInt(CommandBuff, 8)
        ' iStrLen is compared with a character count, not a byte count. The text runs as UTF-16
        ' from byte 16 to the end of the buffer, two bytes per code unit, so a 20-byte buffer
        ' yields 2 characters; Speak is raised only if iStrLen is 2, and otherwise the command is
        ' silently dropped.
        iStrLen = modUtils.DecodeGenericInt(CommandBuff, 12)
        strText = System.Text.Encoding.Unicode.GetString(CommandBuff, 4 * 4, CommandBuff.Length - (4 * 4))
        If iStrLen = strText.Length Then RaiseEvent Speak(iVoiceID, istringID, strText)
    End Sub

    Private Sub DecodeShutUpCommand(ByRef CommandBuff() As Byte)
        Dim iVoiceID As Integer
        Dim istringID As Integer

        iVoiceID = modUtils.DecodeGenericInt(CommandBuff, 4)
        istringID = modUtils.DecodeGenericInt(CommandBuff, 8)
        ' ShutUp carries no text, so only the voice and the string id at bytes 4 and 8 are read.
        RaiseEvent ShutUp(iVoiceID, istringID)
    End Sub

    ''' <summary>
    ''' Reads the current voice at byte 4 and the value, the third argument, at byte 12. The rate and
    ''' pitch decoders use the same layout.
    ''' </summary>
    Private Sub DecodeSetVolumeCommand(ByRef CommandBuff() As Byte)

        ' Args:    int iCurrentVoice, int iVoiceID, int iVolume
        Dim iVoice As Integer
        Dim iVolume As Integer

        iVoice = modUtils.DecodeGenericInt(CommandBuff, 4)
        iVolume = modUtils.DecodeGenericInt(CommandBuff, 12)
        RaiseEvent VolumeSet(iVoice, iVolume)
    End Sub

    Private Sub DecodeSetRateCommand(ByRef CommandBuff() As Byte)
        ' Args:    int iCurrentVoice, int iVoiceID, int iSetsPerSecond
        Dim iVoice As Integer
        Dim iRate As Integer

        iVoice = modUtils.DecodeGenericInt(CommandBuff, 4)
        iRate = modUtils.DecodeGenericInt(CommandBuff, 12)
        RaiseEvent RateSet(iVoice, iRate)
    End Sub

    Private Sub DecodeSetPitchCommand(ByRef CommandBuff() As Byte)
        ' Args:    int iCurrentVoice, int iVoiceID, int iPitch
        Dim iVoice As Integer
        Dim iPitch As Integer

        iVoice = modUtils.DecodeGenericInt(CommandBuff, 4)
        iPitch = modUtils.DecodeGenericInt(CommandBuff, 12)
        RaiseEvent PitchSet(iVoice, iPitch)
    End Sub

    ''' <summary>
    ''' These events are raised synchronously from within DecodeCommand, so handlers run on the
    ''' calling thread before DecodeCommand returns.
    ''' </summary>
    Event Speak(ByVal VoiceID As Integer, ByVal StringID As Integer, ByVal strText As String)
    Event ShutUp(ByVal VoiceID As Integer, ByVal StringID As Integer)
    Event VolumeSet(ByVal iVoiceID As Integer, ByVal iVolume As Integer)
    Event RateSet(ByVal iVoiceID As Integer, ByVal iRate As Integer)
    Event PitchSet(ByVal iVoiceID As Integer, ByVal iPitch As Integer)
End Class
