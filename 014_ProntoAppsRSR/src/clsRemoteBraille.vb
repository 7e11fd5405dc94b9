Imports ProntoLib
Imports Pronto

Public Class clsRemoteBraille
	
	Private Enum BrailleKeys
		B1 = 1
		B2 = 2
		B3 = 4
		B4 = 8
		B5 = 16
		B6 = 32
		B7 = 64
		B8 = 128
		B9 = 256
		B0 = 512
	End Enum
	
	Private Enum DisplayKeys
		D1 = 1
		D2 = 2
		D3 = 4
		D4 = 8
		D5 = 16
		D6 = 32
	End Enum
	
	Private Enum SystemKeys
		S1 = 1
		S2 = 2
		S3 = 4
		S4 = 8
		Rec = 16
	End Enum
	
	Private Enum JoystickKeys
		JU = 1
		JL = 2
		JD = 4
		JR = 8
		JP = 16
	End Enum
	
	Private Enum PositionKeys
		CR_0 = 1
		CR_1 = 2
		CR_2 = 3
		CR_3 = 4
		CR_4 = 5
		CR_5 = 6
		CR_6 = 7
		CR_7 = 8
		CR_8 = 9
		CR_9 = 10
		CR_10 = 11
		CR_11 = 12
		CR_12 = 13
		CR_13 = 14
		CR_14 = 15
		CR_15 = 16
		CR_16 = 17
		CR_17 = 18
	End Enum
	
	Private Enum KeyType
		None = 0
		Braille = 1
		Display = 2
		Sensor = 3
		Joystick = 4
	End Enum
	
	Public WithEvents oBrailleProtocol As clsBrailleProtocol = New clsBrailleProtocol()
	Public Event OnStatusChange(ByVal Status As REMOTE_BRAILLE_STATUS)
	Public Event OnBrailleCommandToSend(ByRef CommandBuff As Byte())
	
	Public WithEvents br As ProntoLib.Braille
	''' <summary>
	''' Holds a copy of the most recent dots from the handler, kept so that Resumee can redraw them.
	''' It starts empty, so a redraw before any dots arrive passes an empty array.
	''' </summary>
	Public lastRemoteBRDataBuffer As Byte() = New Byte(-1) {}
	Private PositionKeyEx As Integer
	Dim net_data As Byte() = New Byte(40) {}
	Private WithEvents prot As ProntoLib.BrailleProtocolInbound
	Private conn_port As String
	
	''' <summary>
	''' This is a public field, so assigning it directly skips the OnStatusChange event that Start,
	''' Stopp, Pause and Resumee raise.
	''' </summary>
	Public stat As REMOTE_BRAILLE_STATUS = REMOTE_BRAILLE_STATUS.IDLE
	
	Private disposed As Boolean = False
	
	''' <summary>
	''' Keys arrive as one string in which B, D, W and C open the braille, display, joystick and
	''' sensor groups. Every other character belongs to the group opened last, and characters before
	''' the first letter are dropped, so "B13W2" gives braille "13" and joystick "2". Each non-empty
	''' group is reported with its value. Then, if a handler exists, each one is reported again as
	''' zero, in the order sensor, joystick, display, braille.
	''' </summary>
	Public Sub HandleDeviceKeys(ByRef keys As String)
		Dim type As KeyType
		Dim Bkeys As String = ""
		Dim Dkeys As String = ""
		Dim Jkeys As String = ""
		Dim Skeys As String = ""
		
		type = KeyType.None
		
		For Each k As Char In keys
			If k = "B" Then
				type = KeyType.Braille
			Else
				If k = "D" Then
					type = KeyType.Display
				Else
					If k = "W" Then
						type = KeyType.Joystick
					Else
						If k = "C" Then
							type = KeyType.Sensor
						Else
							Select Case type
								Case KeyType.Braille
									Bkeys &= k
								Case KeyType.Display
									Dkeys &= k
								Case KeyType.Joystick
									Jkeys &= k
								Case KeyType.Sensor
									Skeys &= k
							End Select
						End If
					End If
				End If
			End If
		Next
		
		If Bkeys <> "" Then
			HandleBrailleDeviceKeys(Bkeys)
		End If
		If Dkeys <> "" Then
			HandleDisplayDeviceKeys(Dkeys)
		End If
		If Jkeys <> "" Then
			HandleJoystickDeviceKeys(Jkeys)
		End If
		If Skeys <> "" Then
			HandleSensorDeviceKeys(Skeys)
		End If
		If Not (Me.prot Is Nothing) Then
			If Skeys <> "" Then
				prot.OnSensor(CType(0, Short))
			End If
			If Jkeys <> "" Then
				prot.OnJoystick(0)
			End If
			If Dkeys <> "" Then
				prot.OnDisplayKeys(0)
			End If
			If Bkeys <> "" Then
				prot.OnBrailleKeys(0)
			End If
		End If
	End Sub
	
	Private Sub HandleBrailleDeviceKeys(ByRef Keys As String)
		Dim intCKey As Integer = GetRawDataForTheKeys(Keys, KeyType.Braille)
		If Not prot Is Nothing Then
			prot.OnBrailleKeys(intCKey)
		End If
	End Sub
	
	Private Sub HandleDisplayDeviceKeys(ByRef Keys As String)
		Dim intCKey As Integer = GetRawDataForTheKeys(Keys, KeyType.Display)
		If Not prot Is Nothing Then
			prot.OnDisplayKeys(intCKey)
		End If
	End Sub
	
	Private Sub HandleSensorDeviceKeys(ByRef Keys As String)
		' The whole sensor group is read as one decimal number plus one, so "C7" reports 8 and
		' "C12" reports 13. A non-numeric group makes CInt throw.
		Dim intCKey As Integer = CInt(Keys) + 1
		If Not prot Is Nothing Then
			prot.OnSensor(CType(intCKey, Short))
		End If
	End Sub
	
	Private Sub HandleJoystickDeviceKeys(ByRef Keys As String)
		Dim intCKey As Integer = GetRawDataForTheKeys(Keys, KeyType.Joystick)
		If Not prot Is Nothing Then
			prot.OnJoystick(intCKey)
		End If
	End Sub
	
	''' <summary>
	''' An unknown name leaves iKey at 0, so it adds no bit to the mask that GetRawDataForTheKeys
	''' builds.
	''' </summary>
	Private Function ConvertBKeyCode(ByRef BKey As String) As Integer
		Dim iKey As Integer
		Select Case BKey
			Case "B0"
				iKey = BrailleKeys.B0
			Case "B1"
				iKey = BrailleKeys.B1
			Case "B2"
				iKey = BrailleKeys.B2
			Case "B3"
				iKey = BrailleKeys.B3
			Case "B4"
				iKey = BrailleKeys.B4
			Case "B5"
				iKey = BrailleKeys.B5
			Case "B6"
				iKey = BrailleKeys.B6
			Case "B7"
				iKey = BrailleKeys.B7
			Case "B8"
				iKey = BrailleKeys.B8
			Case "B9"
				iKey = BrailleKeys.B9
		End Select
		Return iKey
	End Function
	
	Private Function ConvertDKeyCode(ByRef DKey As String) As Integer
		Dim iKey As Integer
		Select Case DKey
			Case "D1"
				iKey = DisplayKeys.D1
			Case "D2"
				iKey = DisplayKeys.D2
			Case "D3"
				iKey = DisplayKeys.D3
			Case "D4"
				iKey = DisplayKeys.D4
			Case "D5"
				iKey = DisplayKeys.D5
			Case "D6"
				iKey = DisplayKeys.D6
		End Select
		Return iKey
	End Function
	
	''' <summary>
	''' Digits 1 to 5 map to the JU, JL, JD, JR and JP bits, 1 through 16. Any other digit gives 0.
	''' </summary>
	Private Function ConvertJKeyCode(ByRef JKey As String) As Integer
		Dim iKey As Integer
		Select Case JKey
			Case "J1"
				iKey = JoystickKeys.JU
			Case "J2"
				iKey = JoystickKeys.JL
			Case "J3"
				iKey = JoystickKeys.JD
			Case "J4"
				iKey = JoystickKeys.JR
			Case "J5"
				iKey = JoystickKeys.JP
		End Select
		Return iKey
	End Function
	
	Private Function ConvertSKeyCode(ByRef SKey As String) As Integer
		Dim iKey As Integer
		Select Case SKey
			Case "CR_0"
				iKey = PositionKeys.CR_0
			Case "CR_1"
				iKey = PositionKeys.CR_1
			Case "CR_2"
				iKey = PositionKeys.CR_2
			Case "CR_3"
				iKey = PositionKeys.CR_3
			Case "CR_4"
				iKey = PositionKeys.CR_4
			Case "CR_5"
				iKey = PositionKeys.CR_5
			Case "CR_6"
				iKey = PositionKeys.CR_6
			Case "CR_7"
				iKey = PositionKeys.CR_7
			Case "CR_8"
				iKey = PositionKeys.CR_8
			Case "CR_9"
				iKey = PositionKeys.CR_9
			Case "CR_10"
				iKey = PositionKeys.CR_10
			Case "CR_11"
				iKey = PositionKeys.CR_11
			Case "CR_12"
				iKey = PositionKeys.CR_12
			Case "CR_13"
				iKey = PositionKeys.CR_13
			Case "CR_14"
				iKey = PositionKeys.CR_14
			Case "CR_15"
				iKey = PositionKeys.CR_15
			Case "CR_16"
				iKey = PositionKeys.CR_16
			Case "CR_17"
				iKey = PositionKeys.CR_17
		End Select
		Return iKey
	End Function
	
	''' <summary>
	''' Prefixes each character with the group letter and ORs in its bit, so braille "13" gives 1 Or
	''' 4 = 5 and braille "0" gives 512. The sensor case adds nothing.
	''' </summary>
	Private Function GetRawDataForTheKeys(ByRef KeysString As String, ByVal type As KeyType) As Integer
		Dim keyMask As Integer = 0
		For Each c As Char In KeysString
			Select Case type
				Case KeyType.Braille
					Dim keyname As String = "B" & c
					keyMask = keyMask Or ConvertBKeyCode(keyname)
				Case KeyType.Display
					Dim keyname As String = "D" & c
					keyMask = keyMask Or ConvertDKeyCode(keyname)
				Case KeyType.Joystick
					Dim keyname As String = "J" & c
					keyMask = keyMask Or ConvertJKeyCode(keyname)
				Case KeyType.Sensor
			End Select
		Next
		Return keyMask
	End Function
	
	''' <summary>
	''' Each read repeats the device lookup and stores the result in br, so it reflects the device
	''' attached at that moment and can be Nothing.
	''' </summary>
	ReadOnly Property BrailleObject() As Object
		Get
			Me.br = ReturnCurrentBrailleDevice()
			Return Me.br
		End Get
	End Property
	
	Public Sub Start()
		' Only IDLE may start. Calls while RUNNING or PAUSED are ignored and raise no event.
		If stat <> REMOTE_BRAILLE_STATUS.IDLE Then
			Return
		End If
		
		If stat = REMOTE_BRAILLE_STATUS.IDLE Then
			stat = REMOTE_BRAILLE_STATUS.RUNNING
			RaiseEvent OnStatusChange(stat)
		End If
	End Sub
	
	
	
	''' <summary>
	''' Bytes reach the handler only while RUNNING and before Dispose. In IDLE or PAUSED they are
	''' dropped, not queued.
	''' </summary>
	Public Sub SetBrailleData(ByVal BrailleData As Byte())
		If Not Me.disposed Then
			If stat = REMOTE_BRAILLE_STATUS.RUNNING Then
				If Not prot Is Nothing Then
					prot.AddInputStream(BrailleData)
				End If
			End If
		End If
	End Sub
	
	Private Sub SendPackage(ByRef Buff As Byte())
		RaiseEvent OnBrailleCommandToSend(Buff)
	End Sub
	
	''' <summary>
	''' The display and the handler's dots are cleared on every call, even when already IDLE.
	''' OnStatusChange is raised only when the state actually changes.
	''' </summary>
	Public Sub Stopp()
		Me.br = ReturnCurrentBrailleDevice()
		If Not Me.br Is Nothing Then
			Me.br.ClearDisplay()
		End If
		If Not prot Is Nothing Then
			prot.ClearDots()
		End If
		
		If stat = REMOTE_BRAILLE_STATUS.IDLE Then
			Return
		End If
		stat = REMOTE_BRAILLE_STATUS.IDLE
		RaiseEvent OnStatusChange(stat)
	End Sub
	
	''' <summary>
	''' Clears the display but keeps lastRemoteBRDataBuffer, which Resumee redraws.
	''' </summary>
	Public Sub Pause()
		If stat = REMOTE_BRAILLE_STATUS.RUNNING Then
			Me.br = ReturnCurrentBrailleDevice()
			If Not Me.br Is Nothing Then
				Me.br.ClearDisplay()
			End If
			stat = REMOTE_BRAILLE_STATUS.PAUSED
			RaiseEvent OnStatusChange(stat)
		End If
	End Sub
	
	Sub DisplayLastRemoteBRData()
		If Not lastRemoteBRDataBuffer Is Nothing Then
			Me.br = ReturnCurrentBrailleDevice
			If Not Me.br Is Nothing Then
				Me.br.SetDots(lastRemoteBRDataBuffer, 0, True)
			End If
		End If
	End Sub
	
	''' <summary>
	''' Redraws the saved dots before switching back to RUNNING, so the display shows the last
	''' remote content again.
	''' </summary>
	Public Sub Resumee()
		If stat = REMOTE_BRAILLE_STATUS.PAUSED Then
			DisplayLastRemoteBRData()
			stat = REMOTE_BRAILLE_STATUS.RUNNING
			RaiseEvent OnStatusChange(stat)
		End If
	End Sub
	
	''' <summary>
	''' The dots are copied into lastRemoteBRDataBuffer whatever the state. They are then drawn with
	''' a False flag when PAUSED and a True flag when RUNNING, and in IDLE nothing is drawn.
	''' </summary>
	Private Sub prot_OnDotsAvailable(ByVal Dots() As Byte) Handles prot.OnDotsAvailable
		ReDim lastRemoteBRDataBuffer(Dots.Length - 1)
		Array.Copy(Dots, 0, lastRemoteBRDataBuffer, 0, Dots.Length)
		Me.br = ReturnCurrentBrailleDevice()
		If Not Me.br Is Nothing Then
			Select Case stat
				Case REMOTE_BRAILLE_STATUS.PAUSED
					Me.br.SetDots(Dots, 0, False)
				Case REMOTE_BRAILLE_STATUS.RUNNING
					Me.br.SetDots(Dots, 0, True)
			End Select
		End If
	End Sub
	
	
	Private Sub prot_OnPacketAvailable(ByVal Packet() As Byte) Handles prot.OnPacketAvailable
		SendPackage(Packet)
	End Sub
	
	''' <summary>
	''' Every protocol name currently builds the Evvelio handler. Without a braille device, prot
	''' stays Nothing and all key and data calls do nothing.
	''' </summary>
	Sub New(Optional ByVal Protocol As String = "EVVELIO")
		MyBase.New
		Me.br = ReturnCurrentBrailleDevice()
		If Not Me.br Is Nothing Then
			Select Case Protocol
				Case "EVVELIO"
					Me.prot = New BrailleProtocolEvvelioInbound(Me.br)
				Case Else
					Me.prot = New BrailleProtocolEvvelioInbound(Me.br)
			End Select
		End If
		If Not Me.prot Is Nothing Then
			Me.prot.Start()
		End If
	End Sub
	
	Private Function ReturnCurrentBrailleDevice() As ProntoLib.Braille
		Dim b As ProntoLib.Braille = Nothing
		' Iris and Trekker device types use only an external display. Other types prefer the
		' external one and fall back to the internal one, so for them the result is Nothing only
		' when neither is found.
		Select Case Utilities.DeviceType
			Case Utilities.ProntoDeviceTypes.Iris, Utilities.ProntoDeviceTypes.Trekker
				b = Pronto.Braille.GetExternalBrailleDevice()
			Case Else
				b = Pronto.Braille.GetExternalBrailleDevice()
				If b Is Nothing Then
					b = Pronto.Braille.GetInternalBrailleDevice()
				End If
		End Select
		Return b
	End Function
	
	''' <summary>
	''' The disposed flag makes repeat calls skip Stopp and the handler release. Once disposed,
	''' SetBrailleData ignores input.
	''' </summary>
	Public Sub Dispose()
		If Not Me.disposed Then
			Me.Stopp()
			Me.prot = Nothing
			Me.disposed = True
		End If
		GC.SuppressFinalize(Me)
	End Sub
	
	''' <summary>
	''' An object that is never disposed runs Dispose here. That calls Stopp, which may raise
	''' OnStatusChange from the finalizer.
	''' </summary>
	Protected Overrides Sub Finalize()
		Me.Dispose()
		MyBase.Finalize()
	End Sub
	
	Public Enum REMOTE_BRAILLE_STATUS
		IDLE
		RUNNING
		PAUSED
	End Enum
End Class
