' Members of the notetaker shell's API (stand-in) that the voice recorder (010) calls beyond the core
' files: how long a device key was held, the PS/2 keys the shell hands to all apps, and what they say.
Namespace Pronto

    Partial Public Class AppManager
        ''' <summary>A key of the PS/2 keyboard, handed to every app.</summary>
        Public Event On_GlobalPS2Keys(ByVal e As Keyboard.clsPS2Keys)
    End Class

End Namespace

Namespace Pronto

    Partial Public Class Keyboard

        Partial Public Class clsDeviceKeys
            ''' <summary>The chord was held very long.</summary>
            Public IsPressedVeryLong As Boolean
            ''' <summary>Reported while the chord is still held (the key is not released yet).</summary>
            Public IsIntermed As Boolean
        End Class

        Partial Public Class clsPS2Keys
            ''' <summary>The key went down (a make code), not up.</summary>
            Public IsMakeCode As Boolean = True

            Public ReadOnly Property KeyCode() As Keys
                Get
                    Return KeyData And Keys.KeyCode
                End Get
            End Property
        End Class

End Class

End Namespace
