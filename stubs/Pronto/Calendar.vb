' Members of the notetaker shell's API (stand-in) that the calendar (008) calls beyond the core files.
Namespace Pronto

    Partial Public Class FormReader

        ''' <summary>True while the shell reads a control because it got the focus, False when an app asks (GotInfo).</summary>
        Public Shared ReadOnly Property IsFocusedElementMessage() As Boolean
            Get
                For Each f As Diagnostics.StackFrame In New Diagnostics.StackTrace().GetFrames()
                    Dim m As Reflection.MethodBase = f.GetMethod()
                    If m IsNot Nothing AndAlso m.Name = "OnGotFocus" AndAlso m.DeclaringType Is GetType(Control) Then Return True
                Next
                Return False
            End Get
        End Property

        Public Shared Sub ReadUserData(ByVal obj As Object, ByVal file As String)
            ReadUserData(obj, file, "")
        End Sub

        Public Shared Sub WriteUserData(ByVal obj As Object, ByVal file As String)
            WriteUserData(obj, file, "")
        End Sub

    End Class

    Partial Public Class AppManager
        ''' <summary>Switches the device on from standby; the stand-in is always on.</summary>
        Public Sub SwitchOn()
        End Sub
    End Class

End Namespace

Namespace Pronto

    Partial Public Class Keyboard

        Partial Public Class clsDeviceKeys
            ''' <summary>The chord was held long.</summary>
            Public IsPressedLong As Boolean
            ''' <summary>How often the chord was pressed in a row.</summary>
            Public count As Integer = 1
        End Class

        Partial Public Class clsPS2Keys
            Public Handled As Boolean
        End Class

End Class

End Namespace

Namespace Pronto.Audio

    Partial Public Module AudioFunctions

        Public Sub BusyBeep_Start()
            BusyBeep_Start(Threading.ThreadPriority.Normal, "", False)
        End Sub

        Public Sub BusyBeep_Stop()
            BusyBeep_Stop(False)
        End Sub

        ''' <summary>Plays a sound file; not played here, as the shell's other sounds.</summary>
        Public Sub play_wav_or_mp3(ByVal file As String, ByVal wait As Boolean)
        End Sub

    End Module

End Namespace

Namespace Pronto.Controls

    Partial Public Class TextBox
        ''' <summary>How the shell's speech parser reads the box's text.</summary>
        Public ReadOnly ParserControlData As New clsParserControlData
        ''' <summary>The text is no literary text (a path, a number); braille shows it as it is.</summary>
        Public NonLiteraryContext As Boolean

        Public Class clsParserControlData
            Public specificType As SpeechParser.enSpecificType
        End Class
    End Class

End Namespace

Namespace Pronto.SpeechParser

    Public Enum enSpecificType
        None
        DHM
    End Enum

End Namespace
