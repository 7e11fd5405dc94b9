' Stand-in for the notetaker shell's keyboard (class Pronto.Keyboard) and its key classes.
Namespace Pronto

    Partial Public Class Keyboard

        ''' <summary>A chord of the notetaker's device keys, e.g. "B13D2" (braille keys 1 and 3 with display key 2).</summary>
        Public Class clsDeviceKeys
            Private ReadOnly m_Keys As String
            Public Sub New(ByVal keys As String)
                m_Keys = keys
            End Sub
            Public Function DeviceKeyString() As String
                Return m_Keys
            End Function
        End Class

        ''' <summary>A key of the PS/2 (QWERTY) keyboard.</summary>
        Public Class clsPS2Keys
            Public ReadOnly KeyData As Keys
            Public Sub New(ByVal keyData As Keys)
                Me.KeyData = keyData
            End Sub
        End Class

End Class

End Namespace
