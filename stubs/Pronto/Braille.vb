' Stand-in for the notetaker shell's braille devices (Pronto.Braille): the external braille device that
' the shell drives beside its own display, set by protocol, connection and Bluetooth address, or released.
Namespace Pronto

    Public Class Braille

        ''' <summary>The external braille device in use; Nothing when there is none.</summary>
        Public Shared ExtProtocol, ExtConnection, ExtBluetoothAddress As String

        Public Shared Sub SetExtBrailleDevice(ByVal protocol As String, ByVal connection As String, ByVal bluetoothAddress As String)
            ExtProtocol = protocol
            ExtConnection = connection
            ExtBluetoothAddress = bluetoothAddress
        End Sub

        Public Shared Sub DisposeExtBrailleDevice()
            ExtProtocol = Nothing
            ExtConnection = Nothing
            ExtBluetoothAddress = Nothing
        End Sub

    End Class

End Namespace
