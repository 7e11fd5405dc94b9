''' <summary>
''' Relays local keyboard input as encoded buffers. Each call encodes through clsKeyboardProtocol
''' and hands the bytes at once to listeners of OnKeyboardCommandToSend, keeping no state between
''' calls.
''' </summary>
Public Class clsRemoteKeyboard
	
	Public Event OnKeyboardCommandToSend(ByRef CommandBuff As Byte())
	
	Public Sub New()
		MyBase.New
		Me.oRemoteKeyboadProtocol = New clsKeyboardProtocol
	End Sub
	
	Private WithEvents oRemoteKeyboadProtocol As clsKeyboardProtocol
	
	Public Sub HandlePS2Keys(ByVal vKeyCode As Integer, ByVal KeyType As Integer)
		RaiseEvent OnKeyboardCommandToSend(Me.oRemoteKeyboadProtocol.EncodeKeybordKey(vKeyCode, KeyType))
	End Sub
	
	Public Sub HandlePS2ScanCode(ByVal ScanCode As Byte)
		RaiseEvent OnKeyboardCommandToSend(Me.oRemoteKeyboadProtocol.EncodeKeybordScanCode(ScanCode))
	End Sub
	
End Class
