' Members of the notetaker shell's API (stand-in) that the remote screen reader (014) calls beyond the
' core files: the PS/2 keyboard hook, the position keys of a device key chord, the shell's braille
' displays and the notifications of an utterance.
Namespace Pronto.Keyboard

    ''' <summary>
    ''' The shell's hook on the PS/2 keyboard: an app sees each key first and may eat it. The shell
    ''' stand-in has no keyboard driver, so no key comes through it. (The core names Pronto.Keyboard
    ''' as a namespace, so the class stands in it.)
    ''' </summary>
    Public Class Keyboard
        Public Event On_PS2Key_Preprocess(ByVal VirtualKey As Integer, ByVal KeyType As Integer, ByVal Character As Char, ByRef EatKey As Boolean)
    End Class

    Partial Public Class clsDeviceKeys
        ''' <summary>The pressed cells (0 based) of a position-key chord "P1" or "P2"; set by the shell.</summary>
        Public Positionkeys As Integer() = New Integer() {}
    End Class

End Namespace

Namespace Pronto

    Partial Public Class Braille

        Private Shared InternalDevice As Object

        ''' <summary>The braille display plugged to the device; the stand-in has none.</summary>
        Public Shared Function GetExternalBrailleDevice() As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' The device's own display, a ProntoLib.Braille that the shell makes once. It is made by name,
        ''' since ProntoLib's project references this one.
        ''' </summary>
        Public Shared Function GetInternalBrailleDevice() As Object
            If InternalDevice Is Nothing Then InternalDevice = Activator.CreateInstance(Type.GetType("ProntoLib.Braille, ProntoLib", True))
            Return InternalDevice
        End Function

    End Class

End Namespace

Namespace Pronto.Audio

    Partial Public Class clsSpeaker

        Partial Public Class SpeechNotifications

            Public Enum NotificationTypes
                SENT_STARTED
                SENT_COMPLETED
                SENT_STOPPED
            End Enum

            Public Delegate Sub fnNotification(ByVal NotificationType As NotificationTypes, ByVal Cookie As Object)
            Public Delegate Sub fnWordMarker(ByVal Position As Integer, ByVal Cookie As Object)

            ''' <summary>
            ''' The stand-in speaks (prints) an utterance at once, so it has started and completed when
            ''' the speak call that gets these notifications returns: both are reported then, on the
            ''' caller's thread. No word markers are reported.
            ''' </summary>
            Public Sub New(ByVal callback As fnNotification, ByVal wordMarker As fnWordMarker, ByVal cookie As Object)
                Me.New(CType(callback, [Delegate]), CObj(wordMarker), CInt(cookie))
                Dim ctx As Threading.SynchronizationContext = Threading.SynchronizationContext.Current
                If ctx Is Nothing Then ctx = New Threading.SynchronizationContext
                ctx.Post(Sub(c)
                             callback(NotificationTypes.SENT_STARTED, c)
                             callback(NotificationTypes.SENT_COMPLETED, c)
                         End Sub, cookie)
            End Sub

        End Class

    End Class

End Namespace
