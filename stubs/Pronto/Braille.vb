' Stand-in for the notetaker shell's braille devices (Pronto.Braille): the external braille device that
' the shell drives beside its own display, set by protocol, connection and Bluetooth address, or released.
' Pronto.Braille is a namespace of modules, so a file that imports Pronto and ProntoLib takes Braille for
' ProntoLib.Braille, while Pronto.Braille.X and Braille.X reach these members.
Namespace Pronto.Braille

    Public Module BrailleDevices

        ''' <summary>The external braille device in use; Nothing when there is none.</summary>
        Public ExtProtocol, ExtConnection, ExtBluetoothAddress As String

        Public Sub SetExtBrailleDevice(ByVal protocol As String, ByVal connection As String, ByVal bluetoothAddress As String)
            ExtProtocol = protocol
            ExtConnection = connection
            ExtBluetoothAddress = bluetoothAddress
        End Sub

        Public Sub DisposeExtBrailleDevice()
            ExtProtocol = Nothing
            ExtConnection = Nothing
            ExtBluetoothAddress = Nothing
        End Sub

    End Module

End Namespace
