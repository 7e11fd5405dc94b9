' Receives ambient sensor readings (compass, air pressure, temperature) as registered window
' messages and turns them into events. The constructor opens a shared XML config, registers two
' message names and the window handle with the ProntoHelpers library, loads saved compass
' calibration and sends command 100 through I2C.WritePIC. WndProc unpacks a calibration message
' into koef, which data messages need before pressure, temperature and heading are computed; raw
' values are raised first either way. Compass extremes gathered from samples feed
' RecalibrateCompass, whose factors SaveCalibrationData writes on Dispose and LoadCalibrationData
' reads back.
Imports Microsoft.WindowsCE.Forms

Public Class Ambient
Inherits MessageWindow
	Private Declare Function RegisterWindowMessage Lib "coredll" (ByVal MessageName As String) As Integer
	Private Declare Function MHRegisterInputClient Lib "ProntoHelpers" Alias "MHRegisterInputClient" (ByVal Hwnd As Integer) As Integer
	Private Declare Function MHUnregisterInputClient Lib "ProntoHelpers" Alias "MHUnregisterInputClient" (ByVal Hwnd As Integer) As Integer
	''' <summary>
	''' Shared by every instance, so each constructor reopens this same object with the same file
	''' path.
	''' </summary>
	Shared UserConfig As New XMLCfgFile

	Public Event OnAngleAvailable(ByVal Angle As Double)		'when azimut changes
	Public Event OnPressureAvailable(ByVal Pressure As Double) 	'when ambient air pressure changes
	Public Event OnTemperatureAvailable(ByVal Temperature As Double) 'when temperatue changes
	Public Event OnAmbientData(ByVal CompasX As Integer, ByVal CompasY As Integer, ByVal Pressure As Integer, ByVal Temperature As Integer) 'general amb data event
	Public Event OnAmbientCalibration(ByVal Cal1 As Integer, ByVal Cal2 As Integer, ByVal Cal3 As Integer, ByVal Cal4 As Integer) 'callback requested
	Public Event OnCompassMiniMaxChanged(ByVal XMin As Integer, ByVal XMax As Integer, ByVal YMin As Integer, ByVal YMax As Integer) 'callback requested

	Public Structure AmbientCalibrationData
		Dim Xsf As Double		'calibration data (scaling factors)
		Dim Ysf As Double
		Dim Xoff As Double
		Dim Yoff As Double
	End Structure
	Public CalibrationData As AmbientCalibrationData	'calibration data
	Private wm_pronto_ambient_data As Integer		'event from PIC - Ambient data available
	Private wm_pronto_ambient_cal As Integer		'event from PIC - Ambient calibration data available
	Private disposed As Boolean = False
	Private cal_avail As Boolean = False			'is calibration data available?
	''' <summary>
	''' Indices 0 to 5 are filled from a calibration message; index 6 is never written.
	''' </summary>
	Private koef(6) As Integer

	''' <summary>
	''' Compass extremes since the last ResetCompassCalibration; until that runs they start at the
	''' Integer default 0, so samples only widen a range that includes 0.
	''' </summary>
	Private Xmin As Integer
	Private Ymin As Integer
	Private Xmax As Integer
	Private Ymax As Integer

	Protected Overrides Sub WndProc(ByRef m As Message)
		Dim CompX As Integer		'compas X
		Dim CompY As Integer		'compas Y
		Dim Press As Integer		'pressure
		Dim Temperature As Integer	'temperature
		Dim Angle As Double
		Dim SFx As Double, SFy As Double
		Dim bChanged As Boolean		'is calibration data changes?
		Dim Cal1 As Integer			'loaded calibration variables
		Dim Cal2 As Integer
		Dim Cal3 As Integer
		Dim Cal4 As Integer
		Dim RealPress As Double		'pressure in 1/100 of mbar
		Dim RealTemp As Double		'temperature in 1/10 of Cels
		Dim off_32 As Integer
		Dim sens As Integer
		Dim tmp2 As Integer

		Select Case m.Msg
			Case wm_pronto_ambient_data
				' Low word is X as a signed 16-bit value: 0xFFFE gives 65534, above 0x7FFF, so OR
				' with 0xFFFF0000 makes it -2. The arithmetic shift for Y already keeps its sign.
				CompX = m.WParam.ToInt32 And 65535
				If (CompX > &H7FFF) Then CompX = CompX Or &HFFFF0000
				CompY = m.WParam.ToInt32 >> 16
				Press = m.LParam.ToInt32 And 65535
				Temperature = m.LParam.ToInt32 >> 16 And 65535
				RaiseEvent OnAmbientData(CompX, CompY, Press, Temperature)
				' Until a calibration message has been handled, koef is all zero and only the raw
				' event is raised.
				If cal_avail Then
					' Temperature becomes a difference from a reference set by koef(4); at
					' difference 0, RealTemp is 200/10 = 20. Since \ binds looser than *, each
					' product is formed before its integer division.
					Temperature = Temperature - (8 * koef(4) + 20224)
					RealTemp = (200 + Temperature * (koef(5) + 50) \ 1024) / 10
					off_32 = (koef(1) * 4 + (koef(3) - 512) * Temperature \ &H1000)
					sens = (koef(0) + koef(2) * Temperature \ &H400 + 24576)
					' Example with temperature difference 0: off_32 = 4*koef(1), sens =
					' koef(0)+24576, and if tmp2 comes out 0, RealPress is 2500/10 = 250.
					tmp2 = (sens * (Press - 7168) \ 16384 - off_32)
					RealPress = (tmp2 * 10 \ 32 + 2500) / 10
					bChanged = False
					' One OnCompassMiniMaxChanged carries all four extremes whenever any of them
					' widened.
					If (Xmin > CompX) Then Xmin = CompX : bChanged = True
					If (Xmax < CompX) Then Xmax = CompX : bChanged = True
					If (Ymin > CompY) Then Ymin = CompY : bChanged = True
					If (Ymax < CompY) Then Ymax = CompY : bChanged = True
					If bChanged Then RaiseEvent OnCompassMiniMaxChanged(Xmin, Xmax, Ymin, Ymax)

					' Applies scale and offset from RecalibrateCompass, which centre each axis on
					' 0.
					SFx = CompX * CalibrationData.Xsf + CalibrationData.Xoff
					SFy = CompY * CalibrationData.Ysf + CalibrationData.Yoff
					' Quadrant cases: SFx=1, SFy=1 gives 360-45 = 315; SFx=1, SFy=-1 gives 45;
					' SFx=-1, SFy=1 gives 180+45 = 225. Combinations no branch covers, such as
					' SFx>0 with SFy=0, leave Angle at 0.
					If (SFx = 0 And SFy > 0) Then
						Angle = 270
					ElseIf (SFx = 0 And CompY < 0) Then
						Angle = 90
					ElseIf (SFx > 0 And SFy > 0) Then
						Angle = 360 - Math.Atan(SFy / SFx) * 180 / Math.PI
					ElseIf (SFx > 0 And SFy < 0) Then
						Angle = Math.Atan(SFy / SFx) * -180 / Math.PI
					ElseIf (SFx < 0) Then
						Angle = 180 - Math.Atan(SFy / SFx) * 180 / Math.PI
					End If
					' Per-device offset; other device types get none. Angle is below 360 before
					' this, so one subtraction of 360 is enough: 315+270 = 585 becomes 225.
					Select Case Utilities.DeviceType
						Case Utilities.ProntoDeviceTypes.PRONTO_QS
							Angle = Angle + 180
						Case Utilities.ProntoDeviceTypes.PRONTO_40
							Angle = Angle + 270
						Case Utilities.ProntoDeviceTypes.PRONTO_18NT
							Angle = Angle + 0
					End Select
					If Angle >= 360 Then Angle = Angle - 360
					RaiseEvent OnAngleAvailable(Angle)
					RaiseEvent OnPressureAvailable(RealPress)
					RaiseEvent OnTemperatureAvailable(RealTemp)
				End If
			Case wm_pronto_ambient_cal
				' Four unsigned 16-bit words, two from each message parameter.
				Cal1 = m.WParam.ToInt32 And 65535
				Cal2 = m.WParam.ToInt32 >> 16 And 65535
				Cal3 = m.LParam.ToInt32 And 65535
				Cal4 = m.LParam.ToInt32 >> 16 And 65535
				RaiseEvent OnAmbientCalibration(Cal1, Cal2, Cal3, Cal4)
				' Coefficients are bit-packed across words: Cal3 = 0x0041 and Cal4 = 0x0005 give
				' koef(1) = 1*64 Or 5 = 69; koef(4) is Cal2's top ten bits with bit 0 of Cal1 as
				' bit 10.
				koef(0) = (Cal1 And &HFFFE) \ &H2
				koef(1) = ((Cal3 And &H3F) * &H40) Or (Cal4 And &H3F)
				koef(2) = (Cal4 And &HFFC0) \ &H40
				koef(3) = (Cal3 And &HFFC0) \ &H40
				koef(4) = ((Cal2 And &HFFC0) \ &H40) Or ((Cal1 And &H1) * &H400)
				koef(5) = (Cal2 And &H3F)
				cal_avail = True

		End Select
	End Sub

	Public Sub RequestAmbientCal()
		I2C.WritePIC(100, 0)
	End Sub

	Public Sub RequestAmbientData()
		I2C.WritePIC(101, 0)
	End Sub

	Public Sub RequestCompassData()
		I2C.WritePIC(101, 1)
	End Sub

	Public Sub RequestPressureAndTemperatureData()
		I2C.WritePIC(101, 2)
	End Sub

	Public Sub ResetCompassCalibration()
		' Extremes are set so the next sample replaces all four, and scale and offset go back to
		' identity.
		Xmin = Integer.MaxValue
		Xmax = Integer.MinValue
		Ymin = Integer.MaxValue
		Ymax = Integer.MinValue
		CalibrationData.Xsf = 1
		CalibrationData.Ysf = 1
		CalibrationData.Xoff = 0
		CalibrationData.Yoff = 0
	End Sub

	''' <summary>
	''' Scales the shorter axis span up to the longer so both map to the same range. Example: X from
	''' -100 to 300, Y from -200 to 0: Xsf = 200/400 clamps to 1, Ysf = 2, Xoff = (200-300)*1 =
	''' -100, Yoff = (100-0)*2 = 200, so X maps to -200..200 and Y to -200..200.
	''' </summary>
	Public Sub RecalibrateCompass()
		CalibrationData.Xsf = 1
		CalibrationData.Ysf = 1
		' If the extremes are equal, the factor stays 1 instead of dividing by zero. The spans are
		' taken as Double, since before any sample the extremes are still the ones that
		' ResetCompassCalibration sets, and their Integer difference would overflow.
		If Xmax <> Xmin Then
			CalibrationData.Xsf = (CDbl(Ymax) - Ymin) / (CDbl(Xmax) - Xmin)
			If CalibrationData.Xsf < 1 Then CalibrationData.Xsf = 1
		End If
		If Ymax <> Ymin Then
			CalibrationData.Ysf = (CDbl(Xmax) - Xmin) / (CDbl(Ymax) - Ymin)
			If CalibrationData.Ysf < 1 Then CalibrationData.Ysf = 1
		End If
		CalibrationData.Xoff = (((CDbl(Xmax) - Xmin) / 2) - Xmax) * CalibrationData.Xsf
		CalibrationData.Yoff = (((CDbl(Ymax) - Ymin) / 2) - Ymax) * CalibrationData.Ysf
	End Sub

	Public Sub SaveCalibrationData()
		' Written with a decimal point whatever the locale, as Val reads them back.
		UserConfig.WriteConfigInfo("compass", "Xsf", CalibrationData.Xsf.ToString("0.000", Globalization.CultureInfo.InvariantCulture))
		UserConfig.WriteConfigInfo("compass", "Ysf", CalibrationData.Ysf.ToString("0.000", Globalization.CultureInfo.InvariantCulture))
		UserConfig.WriteConfigInfo("compass", "Xoff", CalibrationData.Xoff.ToString("0.000", Globalization.CultureInfo.InvariantCulture))
		UserConfig.WriteConfigInfo("compass", "Yoff", CalibrationData.Yoff.ToString("0.000", Globalization.CultureInfo.InvariantCulture))
		UserConfig.SaveConfigInfo()
	End Sub

	Public Sub LoadCalibrationData()
		' Missing keys fall back to identity values; Val yields 0 for text that does not start
		' with a number.
		CalibrationData.Xsf = Val(UserConfig.GetConfigInfoStr("compass", "Xsf", "1.0"))
		CalibrationData.Ysf = Val(UserConfig.GetConfigInfoStr("compass", "Ysf", "1.0"))
		CalibrationData.Xoff = Val(UserConfig.GetConfigInfoStr("compass", "Xoff", "0.0"))
		CalibrationData.Yoff = Val(UserConfig.GetConfigInfoStr("compass", "Yoff", "0.0"))
	End Sub

	Public Sub New()
		Dim filename As String
		filename = Utilities.GetUserDirectory() & "\Ambient.xml"
		' The config is opened before LoadCalibrationData reads it, and message IDs are stored
		' before the handle is registered with the helper library so WndProc can match them.
		UserConfig.OpenConfigInfo(filename)
		wm_pronto_ambient_data = RegisterWindowMessage("WM_PRONTO_AMBIENT_DATA")
		wm_pronto_ambient_cal = RegisterWindowMessage("WM_PRONTO_AMBIENT_CAL")
		MHRegisterInputClient(CType(Me.Hwnd, Integer))
		LoadCalibrationData()
		RequestAmbientCal()
	End Sub

	Public Overloads Sub Dispose()
		' The flag keeps unregistering and saving to one run, even when Finalize calls this after
		' an explicit Dispose; the base Dispose runs on every call.
		If Not disposed Then
			MHUnregisterInputClient(CType(Me.Hwnd, Integer))
			SaveCalibrationData()
			disposed = True
		End If
		MyBase.Dispose()
	End Sub

	Protected Overloads Overrides Sub Finalize()
		Dispose()
	End Sub
End Class
