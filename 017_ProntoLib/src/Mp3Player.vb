' Wraps a native MP3 player library as a Windows CE message window. The constructor creates a
' native player bound to this window's handle, and the public methods send numeric command codes
' to it. The player reports back by posting window messages, which WndProc turns into .NET events.
' The cached iPlayerState changes only when those notifications arrive, and Play and Pause pick
' their commands from it, so they act on the last reported state. Equalizer bands are kept in a
' 64-byte table that is sent whenever the equalizer is switched on, or when the bands change while
' it is on.
Imports Microsoft.WindowsCE.Forms

Public Class Mp3Player
    Inherits MessageWindow

    ''' <summary>
    ''' Creates the native player and returns its handle through PlayerHandle; the window handle
    ''' passed here is where the player posts its notification messages.
    ''' </summary>
    <Runtime.InteropServices.DllImport("xaudio.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function player_new(ByRef PlayerHandle As Integer, ByRef Hwnd As IntPtr) As Integer
    End Function
    <Runtime.InteropServices.DllImport("xaudio.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function player_delete(ByVal PlayerHandle As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("xaudio.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function control_message_send_N(ByVal PlayerHandle As Integer, ByVal CmdCode As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("xaudio.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function control_message_send_S(ByVal PlayerHandle As Integer, ByVal CmdCode As Integer, ByVal Text As Byte()) As Integer
    End Function
    <Runtime.InteropServices.DllImport("xaudio.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function control_message_send_I(ByVal PlayerHandle As Integer, ByVal CmdCode As Integer, ByVal Val1 As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("xaudio.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function control_message_send_II(ByVal PlayerHandle As Integer, ByVal CmdCode As Integer, ByVal Val1 As Integer, ByVal Val2 As Integer) As Integer
    End Function
    <Runtime.InteropServices.DllImport("xaudio.dll", CharSet:=Runtime.InteropServices.CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function control_message_send_III(ByVal PlayerHandle As Integer, ByVal CmdCode As Integer, ByVal Val1 As Integer, ByVal Val2 As Integer, ByVal Val3 As Integer) As Integer
    End Function

    ''' <summary>
    ''' Members take sequential values from zero, and that position is the numeric code exchanged
    ''' with the native player. Inserting, removing or reordering an entry shifts every later code
    ''' and breaks both the commands sent and the notifications decoded in WndProc.
    ''' </summary>
    Private Enum XA_MessageCode
        XA_MSG_UNKNOWN
        XA_MSG_COMMAND_EXIT
        XA_MSG_COMMAND_SYNC
        XA_MSG_COMMAND_PING
        XA_MSG_COMMAND_PLAY
        XA_MSG_COMMAND_PAUSE
        XA_MSG_COMMAND_STOP
        XA_MSG_COMMAND_SEEK
        XA_MSG_COMMAND_INPUT_OPEN
        XA_MSG_COMMAND_INPUT_CLOSE
        XA_MSG_COMMAND_INPUT_SEND_MESSAGE
        XA_MSG_COMMAND_INPUT_ADD_FILTER
        XA_MSG_COMMAND_INPUT_REMOVE_FILTER
        XA_MSG_COMMAND_INPUT_FILTERS_LIST
        XA_MSG_COMMAND_INPUT_MODULE_REGISTER
        XA_MSG_COMMAND_INPUT_MODULE_QUERY
        XA_MSG_COMMAND_INPUT_MODULES_LIST
        XA_MSG_COMMAND_OUTPUT_OPEN
        XA_MSG_COMMAND_OUTPUT_CLOSE
        XA_MSG_COMMAND_OUTPUT_SEND_MESSAGE
        XA_MSG_COMMAND_OUTPUT_MUTE
        XA_MSG_COMMAND_OUTPUT_UNMUTE
        XA_MSG_COMMAND_OUTPUT_RESET
        XA_MSG_COMMAND_OUTPUT_DRAIN
        XA_MSG_COMMAND_OUTPUT_ADD_FILTER
        XA_MSG_COMMAND_OUTPUT_REMOVE_FILTER
        XA_MSG_COMMAND_OUTPUT_FILTERS_LIST
        XA_MSG_COMMAND_OUTPUT_MODULE_REGISTER
        XA_MSG_COMMAND_OUTPUT_MODULE_QUERY
        XA_MSG_COMMAND_OUTPUT_MODULES_LIST
        XA_MSG_COMMAND_CODEC_MODULE_REGISTER
        XA_MSG_SET_PLAYER_MODE
        XA_MSG_GET_PLAYER_MODE
        XA_MSG_SET_PLAYER_ENVIRONMENT_INTEGER
        XA_MSG_GET_PLAYER_ENVIRONMENT_INTEGER
        XA_MSG_SET_PLAYER_ENVIRONMENT_STRING
        XA_MSG_GET_PLAYER_ENVIRONMENT_STRING
        XA_MSG_UNSET_PLAYER_ENVIRONMENT
        XA_MSG_SET_INPUT_NAME
        XA_MSG_GET_INPUT_NAME
        XA_MSG_SET_INPUT_MODULE
        XA_MSG_GET_INPUT_MODULE
        XA_MSG_SET_INPUT_POSITION_RANGE
        XA_MSG_GET_INPUT_POSITION_RANGE
        XA_MSG_SET_INPUT_TIMECODE_GRANULARITY
        XA_MSG_GET_INPUT_TIMECODE_GRANULARITY
        XA_MSG_SET_OUTPUT_NAME
        XA_MSG_GET_OUTPUT_NAME
        XA_MSG_SET_OUTPUT_MODULE
        XA_MSG_GET_OUTPUT_MODULE
        XA_MSG_SET_OUTPUT_POSITION_RANGE
        XA_MSG_GET_OUTPUT_POSITION_RANGE
        XA_MSG_SET_OUTPUT_TIMECODE_GRANULARITY
        XA_MSG_GET_OUTPUT_TIMECODE_GRANULARITY
        XA_MSG_SET_OUTPUT_VOLUME
        XA_MSG_GET_OUTPUT_VOLUME
        XA_MSG_SET_OUTPUT_CHANNELS
        XA_MSG_GET_OUTPUT_CHANNELS
        XA_MSG_SET_OUTPUT_PORTS
        XA_MSG_GET_OUTPUT_PORTS
        XA_MSG_SET_CODEC_QUALITY
        XA_MSG_GET_CODEC_QUALITY
        XA_MSG_SET_CODEC_EQUALIZER
        XA_MSG_GET_CODEC_EQUALIZER
        XA_MSG_SET_NOTIFICATION_MASK
        XA_MSG_GET_NOTIFICATION_MASK
        XA_MSG_SET_DEBUG_LEVEL
        XA_MSG_GET_DEBUG_LEVEL
        XA_MSG_NOTIFY_READY
        XA_MSG_NOTIFY_ACK
        XA_MSG_NOTIFY_NACK
        XA_MSG_NOTIFY_PONG
        XA_MSG_NOTIFY_EXITED
        XA_MSG_NOTIFY_PLAYER_STATE
        XA_MSG_NOTIFY_PLAYER_MODE
        XA_MSG_NOTIFY_PLAYER_ENVIRONMENT_INTEGER
        XA_MSG_NOTIFY_PLAYER_ENVIRONMENT_STRING
        XA_MSG_NOTIFY_INPUT_STATE
        XA_MSG_NOTIFY_INPUT_NAME
        XA_MSG_NOTIFY_INPUT_CAPS
        XA_MSG_NOTIFY_INPUT_POSITION
        XA_MSG_NOTIFY_INPUT_POSITION_RANGE
        XA_MSG_NOTIFY_INPUT_TIMECODE
        XA_MSG_NOTIFY_INPUT_TIMECODE_GRANULARITY
        XA_MSG_NOTIFY_INPUT_MODULE
        XA_MSG_NOTIFY_INPUT_MODULE_INFO
        XA_MSG_NOTIFY_INPUT_DEVICE_INFO
        XA_MSG_NOTIFY_INPUT_FILTER_INFO
        XA_MSG_NOTIFY_OUTPUT_STATE
        XA_MSG_NOTIFY_OUTPUT_NAME
        XA_MSG_NOTIFY_OUTPUT_CAPS
        XA_MSG_NOTIFY_OUTPUT_POSITION
        XA_MSG_NOTIFY_OUTPUT_POSITION_RANGE
        XA_MSG_NOTIFY_OUTPUT_TIMECODE
        XA_MSG_NOTIFY_OUTPUT_TIMECODE_GRANULARITY
        XA_MSG_NOTIFY_OUTPUT_VOLUME
        XA_MSG_NOTIFY_OUTPUT_BALANCE
        XA_MSG_NOTIFY_OUTPUT_PCM_LEVEL
        XA_MSG_NOTIFY_OUTPUT_MASTER_LEVEL
        XA_MSG_NOTIFY_OUTPUT_CHANNELS
        XA_MSG_NOTIFY_OUTPUT_PORTS
        XA_MSG_NOTIFY_OUTPUT_MODULE
        XA_MSG_NOTIFY_OUTPUT_MODULE_INFO
        XA_MSG_NOTIFY_OUTPUT_DEVICE_INFO
        XA_MSG_NOTIFY_OUTPUT_FILTER_INFO
        XA_MSG_NOTIFY_STREAM_MIME_TYPE
        XA_MSG_NOTIFY_STREAM_DURATION
        XA_MSG_NOTIFY_STREAM_PARAMETERS
        XA_MSG_NOTIFY_STREAM_PROPERTIES
        XA_MSG_NOTIFY_CODEC_QUALITY
        XA_MSG_NOTIFY_CODEC_EQUALIZER
        XA_MSG_NOTIFY_NOTIFICATION_MASK
        XA_MSG_NOTIFY_DEBUG_LEVEL
        XA_MSG_NOTIFY_PROGRESS
        XA_MSG_NOTIFY_DEBUG
        XA_MSG_NOTIFY_ERROR
        XA_MSG_NOTIFY_PRIVATE_DATA
        XA_MSG_COMMAND_FEEDBACK_HANDLER_MODULE_REGISTER
        XA_MSG_COMMAND_FEEDBACK_HANDLER_MODULE_QUERY
        XA_MSG_COMMAND_FEEDBACK_HANDLER_MODULES_LIST
        XA_MSG_COMMAND_FEEDBACK_HANDLER_EXIT
        XA_MSG_COMMAND_FEEDBACK_HANDLER_START
        XA_MSG_COMMAND_FEEDBACK_HANDLER_STOP
        XA_MSG_COMMAND_FEEDBACK_HANDLER_PAUSE
        XA_MSG_COMMAND_FEEDBACK_HANDLER_RESTART
        XA_MSG_COMMAND_FEEDBACK_HANDLER_FLUSH
        XA_MSG_COMMAND_FEEDBACK_HANDLER_SEND_MESSAGE
        XA_MSG_COMMAND_FEEDBACK_HANDLER_QUEUE_AUDIO_EVENT
        XA_MSG_COMMAND_FEEDBACK_HANDLER_QUEUE_TAG_EVENT
        XA_MSG_COMMAND_FEEDBACK_HANDLER_QUEUE_TIMECODE_EVENT
        XA_MSG_COMMAND_FEEDBACK_HANDLER_QUEUE_POSITION_EVENT
        XA_MSG_SET_FEEDBACK_AUDIO_EVENT_RATE
        XA_MSG_GET_FEEDBACK_AUDIO_EVENT_RATE
        XA_MSG_SET_FEEDBACK_HANDLER_NAME
        XA_MSG_GET_FEEDBACK_HANDLER_NAME
        XA_MSG_SET_FEEDBACK_HANDLER_MODULE
        XA_MSG_GET_FEEDBACK_HANDLER_MODULE
        XA_MSG_SET_FEEDBACK_HANDLER_ENVIRONMENT_INTEGER
        XA_MSG_GET_FEEDBACK_HANDLER_ENVIRONMENT_INTEGER
        XA_MSG_SET_FEEDBACK_HANDLER_ENVIRONMENT_STRING
        XA_MSG_GET_FEEDBACK_HANDLER_ENVIRONMENT_STRING
        XA_MSG_UNSET_FEEDBACK_HANDLER_ENVIRONMENT
        XA_MSG_NOTIFY_FEEDBACK_AUDIO_EVENT_RATE
        XA_MSG_NOTIFY_FEEDBACK_HANDLER_STATE
        XA_MSG_NOTIFY_FEEDBACK_HANDLER_MODULE
        XA_MSG_NOTIFY_FEEDBACK_HANDLER_MODULE_INFO
        XA_MSG_NOTIFY_FEEDBACK_HANDLER_NAME
        XA_MSG_NOTIFY_FEEDBACK_HANDLER_INFO
        XA_MSG_NOTIFY_FEEDBACK_HANDLER_ENVIRONMENT_INTEGER
        XA_MSG_NOTIFY_FEEDBACK_HANDLER_ENVIRONMENT_STRING
        XA_MSG_NOTIFY_FEEDBACK_AUDIO_EVENT
        XA_MSG_NOTIFY_FEEDBACK_TAG_EVENT
        XA_MSG_LAST
    End Enum

    ''' <summary>
    ''' Values must stay in this order, because WndProc casts the raw WParam of a state notification
    ''' straight to this type.
    ''' </summary>
    Private Enum XA_PlayerStates
        XA_PLAYER_STATE_STOPPED
        XA_PLAYER_STATE_PLAYING
        XA_PLAYER_STATE_PAUSED
        XA_PLAYER_STATE_EOS
    End Enum

    ''' <summary>
    ''' All events are raised from WndProc, so they fire on the thread that created this object and
    ''' its message window.
    ''' </summary>
    Public Event OnPlayBegin()
    Public Event OnPaused()
    Public Event OnStopped()
    Public Event OnPlayComplete()
    Public Event OnPosition(ByVal Offset As Integer, ByVal Range As Integer)
    Public Event OnTimecode(ByVal Hours As Integer, ByVal Minutes As Integer, ByVal Seconds As Integer, ByVal Hundreds As Integer)

    ''' <summary>
    ''' Zero means no native player exists; it is set by player_new in New and reset by Dispose.
    ''' </summary>
    Private PlayerHandle As Integer
    ''' <summary>
    ''' Starts at its default, STOPPED, so the first Play call takes the open-and-play path.
    ''' </summary>
    Private iPlayerState As XA_PlayerStates

    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        ' Messages that arrive before the player exists or after Dispose are ignored.
        If PlayerHandle = 0 Then Exit Sub
        ' Notification codes are posted offset by &H9000, so subtracting it gives the enum
        ' position. Codes outside the handled cases fall through without effect.
        Select Case CType(m.Msg - &H9000, XA_MessageCode)
            Case XA_MessageCode.XA_MSG_NOTIFY_PLAYER_STATE
                iPlayerState = CType(m.WParam.ToInt32, XA_PlayerStates)
                Select Case iPlayerState
                    Case XA_PlayerStates.XA_PLAYER_STATE_PLAYING
                        RaiseEvent OnPlayBegin()
                    Case XA_PlayerStates.XA_PLAYER_STATE_PAUSED
                        RaiseEvent OnPaused()
                    Case XA_PlayerStates.XA_PLAYER_STATE_STOPPED
                        RaiseEvent OnStopped()
                    Case XA_PlayerStates.XA_PLAYER_STATE_EOS
                        ' The input is closed at end of stream so the native file is released;
                        ' Play treats EOS like STOPPED and reopens the input.
                        control_message_send_N(PlayerHandle, XA_MessageCode.XA_MSG_COMMAND_INPUT_CLOSE)
                        RaiseEvent OnPlayComplete()
                End Select
            Case XA_MessageCode.XA_MSG_NOTIFY_INPUT_POSITION
                ' WParam carries the offset and LParam the range, and both are passed through
                ' unchanged.
                RaiseEvent OnPosition(m.WParam.ToInt32, m.LParam.ToInt32)
            Case XA_MessageCode.XA_MSG_NOTIFY_INPUT_TIMECODE
                ' WParam packs one field per byte, from low to high: hours, minutes, seconds,
                ' hundredths. For example, &H32050100 gives 0 h, 1 min, 5 s and 50 hundredths.
                RaiseEvent OnTimecode(m.WParam.ToInt32 And &HFF, (m.WParam.ToInt32 >> 8) And &HFF, (m.WParam.ToInt32 >> 16) And &HFF, (m.WParam.ToInt32 >> 24) And &HFF)
        End Select
    End Sub

    ''' <summary>
    ''' From STOPPED or EOS this opens InputName and starts playing. From PAUSED it only resumes,
    ''' and InputName is ignored. While PLAYING it does nothing. Because the state updates only on
    ''' notification, two quick calls can both take the open path.
    ''' </summary>
    Public Sub Play(ByVal InputName As String)
        Select Case iPlayerState
            Case XA_PlayerStates.XA_PLAYER_STATE_STOPPED, XA_PlayerStates.XA_PLAYER_STATE_EOS
                ' The name is encoded in Windows code page 1252. Characters outside that code page
                ' cannot be represented exactly.
                Dim Buffer() As Byte = System.Text.Encoding.GetEncoding(1252).GetBytes(InputName)
                ' ReDim to the old length as upper bound adds one element, and that element
                ' becomes the terminating zero byte. For example, "a.mp3" gives 5 bytes plus 0,
                ' six in all, and an empty name gives a single 0 byte.
                ReDim Preserve Buffer(Buffer.Length)
                Buffer(Buffer.Length - 1) = 0
                control_message_send_S(PlayerHandle, XA_MessageCode.XA_MSG_COMMAND_INPUT_OPEN, Buffer)
                control_message_send_N(PlayerHandle, XA_MessageCode.XA_MSG_COMMAND_PLAY)
            Case XA_PlayerStates.XA_PLAYER_STATE_PAUSED
                control_message_send_N(PlayerHandle, XA_MessageCode.XA_MSG_COMMAND_PLAY)
        End Select
    End Sub
    ''' <summary>
    ''' Acts as a toggle: PAUSED resumes with PLAY, and every other state, including STOPPED, sends
    ''' PAUSE.
    ''' </summary>
    Public Sub Pause()
        Select Case iPlayerState
            Case XA_PlayerStates.XA_PLAYER_STATE_PAUSED
                control_message_send_N(PlayerHandle, XA_MessageCode.XA_MSG_COMMAND_PLAY)
            Case Else
                control_message_send_N(PlayerHandle, XA_MessageCode.XA_MSG_COMMAND_PAUSE)
        End Select

    End Sub
    ''' <summary>
    ''' Stops playback and then closes the input, so the next Play goes through the open path once
    ''' the STOPPED notification arrives.
    ''' </summary>
    Public Sub StopPlay()
        control_message_send_N(PlayerHandle, XA_MessageCode.XA_MSG_COMMAND_STOP)
        control_message_send_N(PlayerHandle, XA_MessageCode.XA_MSG_COMMAND_INPUT_CLOSE)
    End Sub
    ''' <summary>
    ''' Offset and Range are passed straight to the player as the two arguments of the seek command.
    ''' </summary>
    Public Sub Seek(ByVal Offset As Integer, ByVal Range As Integer)
        control_message_send_II(PlayerHandle, XA_MessageCode.XA_MSG_COMMAND_SEEK, Offset, Range)
    End Sub

    ''' <summary>
    ''' The volume command takes three fields, and this value marks a field the player should leave
    ''' unchanged.
    ''' </summary>
    Private Const XA_OUTPUT_VOLUME_IGNORE_FIELD As Integer = 255
    Public Property Volume() As Short
        Get
        End Get
        Set(ByVal Value As Short)
            ' The volume goes in the second of the three fields; the first and third are marked to
            ' be ignored.
            control_message_send_III(PlayerHandle, XA_MessageCode.XA_MSG_SET_OUTPUT_VOLUME, XA_OUTPUT_VOLUME_IGNORE_FIELD, Value, XA_OUTPUT_VOLUME_IGNORE_FIELD)
        End Set
    End Property
    Public Property Balance() As Short
        Get
        End Get
        Set(ByVal Value As Short)
            ' The balance goes in the first field of the same volume command, and the other two
            ' are ignored.
            control_message_send_III(PlayerHandle, XA_MessageCode.XA_MSG_SET_OUTPUT_VOLUME, Value, XA_OUTPUT_VOLUME_IGNORE_FIELD, XA_OUTPUT_VOLUME_IGNORE_FIELD)
        End Set
    End Property

    Private EqOn As Boolean
    ''' <summary>
    ''' Holds 64 signed bytes, written by EqualizerSetting as two 32-byte halves that always get
    ''' identical contents.
    ''' </summary>
    Private XA_EqualizerInfo(63) As Byte

    ''' <summary>
    ''' Clamps to -128..127 and returns the two's-complement byte. For example, -3 And &amp;H7F is
    ''' 125, and Or &amp;H80 makes 253 (&amp;HFD); 200 is clamped to 127.
    ''' </summary>
    Private Function CI8(ByVal I As Integer) As Byte
        If I < SByte.MinValue Then I = SByte.MinValue
        If I > SByte.MaxValue Then I = SByte.MaxValue
        If ((I >= 0) And (I <= 127)) Then
            CI8 = CByte(I And &H7F)
        ElseIf ((I >= -128) And (I <= -1)) Then
            CI8 = CByte((I And &H7F) Or &H80)
        Else
            CI8 = CByte(0)
        End If
    End Function

    Public Property Equalizer() As Boolean
        Get
            Equalizer = EqOn
        End Get
        Set(ByVal Value As Boolean)
            ' Switching on sends the whole stored table, so bands set earlier while it was off
            ' take effect now.
            If Value Then
                control_message_send_S(PlayerHandle, XA_MessageCode.XA_MSG_SET_CODEC_EQUALIZER, XA_EqualizerInfo)
                EqOn = True
            Else
                ' Switching off sends the integer 0 in place of a table.
                control_message_send_I(PlayerHandle, XA_MessageCode.XA_MSG_SET_CODEC_EQUALIZER, 0)
                EqOn = False
            End If
        End Set
    End Property

    ''' <summary>
    ''' Takes ten band values and spreads them over 32 slots, widening toward the upper bands. The
    ''' widths are 1, 1, 1, 1, 1, 1, 2, 4, 8 and 12, which add up to 32. Each slot is written at
    ''' index i and again at i + 32.
    ''' </summary>
    Public WriteOnly Property EqualizerSetting() As Integer()
        Set(ByVal Value As Integer())
            Dim LI As Integer
            ' An array of any length other than 10 resets every slot to zero, which is flat. A
            ' Nothing array throws when its Length is read.
            If Value.Length = 10 Then
                XA_EqualizerInfo(0) = CI8(Value(0))
                XA_EqualizerInfo(32) = CI8(Value(0))
                XA_EqualizerInfo(1) = CI8(Value(1))
                XA_EqualizerInfo(33) = CI8(Value(1))
                XA_EqualizerInfo(2) = CI8(Value(2))
                XA_EqualizerInfo(34) = CI8(Value(2))
                XA_EqualizerInfo(3) = CI8(Value(3))
                XA_EqualizerInfo(35) = CI8(Value(3))
                XA_EqualizerInfo(4) = CI8(Value(4))
                XA_EqualizerInfo(36) = CI8(Value(4))
                XA_EqualizerInfo(5) = CI8(Value(5))
                XA_EqualizerInfo(37) = CI8(Value(5))
                ' Band 7 fills slots 6 and 7; the loops below continue at 8, 12 and 20 so the
                ' ranges join without gaps up to slot 31.
                For LI = 0 To 1
                    XA_EqualizerInfo(6 + LI) = CI8(Value(6))
                    XA_EqualizerInfo(38 + LI) = CI8(Value(6))
                Next
                For LI = 0 To 3
                    XA_EqualizerInfo(8 + LI) = CI8(Value(7))
                    XA_EqualizerInfo(40 + LI) = CI8(Value(7))
                Next
                For LI = 0 To 7
                    XA_EqualizerInfo(12 + LI) = CI8(Value(8))
                    XA_EqualizerInfo(44 + LI) = CI8(Value(8))
                Next
                For LI = 0 To 11
                    XA_EqualizerInfo(20 + LI) = CI8(Value(9))
                    XA_EqualizerInfo(52 + LI) = CI8(Value(9))
                Next
            Else
                Array.Clear(XA_EqualizerInfo, 0, 64)
            End If
            ' The new table is sent at once only while the equalizer is on; otherwise it is kept
            ' until Equalizer is set True.
            If EqOn Then
                control_message_send_S(PlayerHandle, XA_MessageCode.XA_MSG_SET_CODEC_EQUALIZER, XA_EqualizerInfo)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Each mode flag is a separate bit, so they combine with Or; all three together give 7.
    ''' </summary>
    Private Const XA_PLAYER_MODE_OUTPUT_AUTO_CLOSE_ON_STOP As Integer = 1
    Private Const XA_PLAYER_MODE_OUTPUT_AUTO_CLOSE_ON_PAUSE As Integer = 2
    Private Const XA_PLAYER_MODE_OUTPUT_AUTO_CLOSE_ON_EOS As Integer = 4
    Public Sub New()
        ' The base constructor creates the message window first, so Hwnd is valid when it is
        ' handed to the native player.
        MyBase.New()

        player_new(PlayerHandle, Me.Hwnd)
        ' Sets the position range to 100, the scale for the position the player reports.
        control_message_send_I(PlayerHandle, XA_MessageCode.XA_MSG_SET_INPUT_POSITION_RANGE, 100)
        ' Asks the player to close its output automatically on stop, pause and end of stream.
        control_message_send_I(PlayerHandle, XA_MessageCode.XA_MSG_SET_PLAYER_MODE, XA_PLAYER_MODE_OUTPUT_AUTO_CLOSE_ON_STOP Or XA_PLAYER_MODE_OUTPUT_AUTO_CLOSE_ON_EOS Or XA_PLAYER_MODE_OUTPUT_AUTO_CLOSE_ON_PAUSE)
    End Sub
    Public Overloads Sub Dispose()
        ' The zero check makes Dispose safe to call again: the native player is deleted once,
        ' whether Dispose is called directly or from the finalizer.
        If PlayerHandle <> 0 Then
            player_delete(PlayerHandle)
            PlayerHandle = 0
        End If
        MyBase.Dispose()
        ' After an explicit Dispose the finalizer is suppressed, so cleanup runs only once.
        GC.SuppressFinalize(Me)
    End Sub
    Protected Overrides Sub Finalize()
        ' Routes finalization through the same cleanup, so a player never disposed is still
        ' deleted when collected.
        Dispose()
    End Sub
End Class
