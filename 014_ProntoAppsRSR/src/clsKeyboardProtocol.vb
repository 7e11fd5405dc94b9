''' <summary>
''' Packs keyboard input into byte buffers for sending, either a virtual key code followed by its
''' key type or a lone scan code, each written by modUtils.EncodeGenericInt.
''' </summary>
Public Class clsKeyboardProtocol

	Public Function EncodeKeybordKey(ByVal vKeyCode As Integer, ByVal KeyType As Integer) As Byte()
		Dim arr As Byte() = New Byte(-1) {}
		modUtils.EncodeGenericInt(vKeyCode, arr)
		modUtils.EncodeGenericInt(KeyType, arr)
		Return arr
	End Function

	Public Function EncodeKeybordScanCode(ByVal ScanCode As Byte) As Byte()
		Dim arr As Byte() = New Byte(-1) {}
		modUtils.EncodeGenericInt(ScanCode, arr)
		Return arr
	End Function

End Class
