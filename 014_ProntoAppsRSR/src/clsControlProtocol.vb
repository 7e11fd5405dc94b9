''' <summary>
''' Turns an incoming command buffer into authentication events and builds outgoing password and
''' keep-alive buffers through the modUtils generic codecs. The first integer of each buffer built
''' or read here is an eAuthEvents code.
''' </summary>
Public Class clsControlProtocol
	
	Enum eAuthActions
		PASS = 1
	End Enum

	Enum eAuthEvents
		AUTH_PKEY = 0
		AUTH_PASS = 3
		AUTH_IS_SUCCESFULL = 1
		AUTH_HAS_FAILED = 2
		AUTH_KEEPALIVE = 4
		AUTH_PRESENCE = 5
	End Enum
	Enum ePresence
		AUTH_ONACTIVESYNC = 1
		AUTH_ONBT = 2
		AUTH_ONSERIAL = 3
		AUTH_ONTCPIP = 4
	End Enum


	Private iCurrentPKey As Integer = 0
	Private bPKeyRecv As Boolean = False

	Public Event OnAuthenticationSuccessfull()
	Public Event OnAuthenticationFailed()
	Public Event KeepAliveReceived()
	Public Event OnPasswordRequest()


	Public Sub DecodeCommand(ByRef CommandBuff As Byte())
		Dim iStart As Integer = 0
		' Only the first integer, read from offset 0, picks the event. Codes 3, 1 and 2 raise the
		' password-request, success and failure events, and any other value, such as 4 or 5,
		' raises nothing.
		Select Case modUtils.DecodeGenericInt(CommandBuff, iStart)
			Case eAuthEvents.AUTH_PASS
				RaiseEvent OnPasswordRequest()
			Case eAuthEvents.AUTH_IS_SUCCESFULL
				RaiseEvent OnAuthenticationSuccessfull()
			Case eAuthEvents.AUTH_HAS_FAILED
				RaiseEvent OnAuthenticationFailed()
		End Select
	End Sub

	Public Function EncodePasswordCommand(ByVal Password As String) As Byte()
		Dim arr As Byte() = New Byte(-1) {}
		' The returned buffer depends on the helpers filling arr in call order: the AUTH_PASS code
		' first, then the password string.
		modUtils.EncodeGenericInt(eAuthEvents.AUTH_PASS, arr)
		modUtils.EncodeGenericString(Password, arr)
		Return arr
	End Function

	Public Function EncodeKeepAliveCommand() As Byte()
		Dim arr As Byte() = New Byte(-1) {}
		modUtils.EncodeGenericInt(eAuthEvents.AUTH_KEEPALIVE, arr)
		Return arr
	End Function

End Class
