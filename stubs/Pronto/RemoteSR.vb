' Members of the notetaker shell's API (stand-in) that the remote screen reader (014) calls beyond the
' core files: the PS/2 keyboard hook, the position keys of a device key chord and the shell's braille
' displays.
Namespace Pronto

    Partial Public Class Keyboard

        ''' <summary>
        ''' The shell's hook on the PS/2 keyboard: an app sees each key first and may eat it. The shell
        ''' stand-in has no keyboard driver, so no key comes through it.
        ''' </summary>
        Public Event On_PS2Key_Preprocess(ByVal VirtualKey As Integer, ByVal KeyType As Integer, ByVal Character As Char, ByRef EatKey As Boolean)

        Partial Public Class clsDeviceKeys
            ''' <summary>The pressed cells (0 based) of a position-key chord "P1" or "P2"; set by the shell.</summary>
            Public Positionkeys As Integer() = New Integer() {}
        End Class

End Class

End Namespace

Namespace Pronto.Braille

    Partial Public Module BrailleDevices

        Private InternalDevice As Object

        ''' <summary>The braille display plugged to the device; the stand-in has none.</summary>
        Public Function GetExternalBrailleDevice() As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' The device's own display, a ProntoLib.Braille that the shell makes once. It is made by name,
        ''' since ProntoLib's project references this one.
        ''' </summary>
        Public Function GetInternalBrailleDevice() As Object
            If InternalDevice Is Nothing Then InternalDevice = Activator.CreateInstance(Type.GetType("ProntoLib.Braille, ProntoLib", True))
            Return InternalDevice
        End Function

    End Module

End Namespace
