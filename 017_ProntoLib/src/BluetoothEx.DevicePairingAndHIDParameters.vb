' Gives a BluetoothDevice its PIN, per-device settings and pairing operations. The PIN and user
' data are kept in UserConfig under a section named "ADDR" plus the device address. Pair stores
' the PIN and then pairs on a background thread. Both Pair and Unpair report the outcome by
' posting UM_PAIRING_RESULT_AVAILABLE to the sw window, with the address split across the two
' message parameters.
Imports System.Text
Imports OpenNETCF.Net.Bluetooth
Imports System.Threading
Imports Microsoft.WindowsCE.Forms

Partial Public Class BluetoothEx
	Partial Public Class BluetoothDevice

#Region "Public Properties"

		''' <summary>
		''' The getter decodes the stored PIN bytes as ASCII and returns an empty string when none
		''' are held; the setter passes the text to SetPINNoSave and then writes it to the
		''' configuration file at once.
		''' </summary>
		Public Property PIN() As String
			Get
				Dim r As String = ""
				If Not dev_pin Is Nothing Then
					Static ascii As New ASCIIEncoding
					r = ascii.GetString(dev_pin, 0, dev_pin.Length)
				End If
				Return r
			End Get
			Set(ByVal aValue As String)
				SetPINNoSave(aValue)

				UserConfig.WriteConfigInfo("ADDR" & Me.Address.ToString(), "PIN", aValue)
				UserConfig.SaveConfigInfo()
			End Set
		End Property


		''' <summary>
		''' Each write saves the whole configuration immediately, so setting several keys in a row
		''' saves once per key.
		''' </summary>
		Default Public Property UserData(ByVal Key As String) As String
			Get
				Return UserConfig.GetConfigInfoStr("ADDR" & Me.Address.ToString(), Key, "")
			End Get
			Set(ByVal Value As String)
				UserConfig.WriteConfigInfo("ADDR" & Me.Address.ToString(), Key, Value)
				UserConfig.SaveConfigInfo()
			End Set
		End Property

		''' <summary>
		'''is device in BT range
		''' </summary>
		Public ReadOnly Property InRange() As Boolean
			Get
				' The flag is read while holding btd_mtx, so it is not read while another holder
				' of the mutex is changing it.
				btd_mtx.WaitOne()
				Dim result As Boolean = in_range
				btd_mtx.ReleaseMutex()
				Return result
			End Get
		End Property

		Public ReadOnly Property SignalStrength() As Integer
			Get
				Dim ss As Byte = 0
				Try
					BthReadRSSI(init_data.ba, ss)
				Catch ex As Exception
				End Try
				' The raw byte is shifted down by 127: a reading of 100 gives -27, and a failed
				' read leaves 0 and gives -127.
				Return ss - 127
			End Get
		End Property

		''' <summary>
		''' Accepting stores the PIN through the PIN property, which also saves it; refusing revokes
		''' any stored PIN and rejects the pending request.
		''' </summary>
		Public Sub Authenticate(ByVal Accept As Boolean, Optional ByVal aPIN As String = "")
			If Accept Then
				PIN = aPIN
			Else
				BthRevokePIN(init_data.ba)
				BthRefusePINRequest(init_data.ba)
			End If
		End Sub

		''' <summary>
		''' Calling Pair generates a UM_PAIRING_RESULT_AVAILABLE message back to the caller
		''' </summary>
		Public Sub Pair(ByVal aPIN As String)
			PIN = aPIN

			' The pairing runs on a background thread, so it does not keep the process alive, and
			' its result arrives later as a posted message.
			Dim th As New System.Threading.Thread(AddressOf AsyncPair)
			th.IsBackground = True
			th.Priority = ThreadPriority.BelowNormal
			th.Start()
		End Sub

		Private Sub AsyncPair()
			Dim r As Integer
			Dim successBit As Integer = 0

			' With no PIN bytes, the old link key is revoked first and pairing is requested with a
			' zero-length PIN.
			If Not dev_pin Is Nothing Then
				r = BthPairRequest(init_data.ba, dev_pin.Length, dev_pin)
			Else
				BthRevokeLinkKey(init_data.ba)
				r = BthPairRequest(init_data.ba, 0, Nothing)
			End If
			If r = 0 Then
				' A zero return means success; only then is the GENERIC_READ bit ORed into NAP,
				' which lets the receiver tell success from failure.
				successBit = GENERIC_READ
			End If

			' SAP goes in wParam, and NAP with the result bit goes in lParam.
			PostMsg(sw.Hwnd, UM_PAIRING_RESULT_AVAILABLE, New IntPtr(init_data.ba.SAP), New IntPtr(init_data.ba.NAP Or successBit))
		End Sub

		Public Sub Unpair(Optional ByVal RevokePin As Boolean = True)
			BthRevokeLinkKey(init_data.ba)
			If RevokePin Then
				PIN = ""
			End If
			' Sends the same message shape as a failed pairing, with no success bit set.
			PostMsg(sw.Hwnd, UM_PAIRING_RESULT_AVAILABLE, New IntPtr(init_data.ba.SAP), New IntPtr(init_data.ba.NAP Or 0))
		End Sub

		Public Function DiscoverServices(ByVal Device As BluetoothDevice) As BluetoothServiceCollection
			Return Nothing
		End Function

		''' <summary>
		''' A device named Headset that is in range shows as "*Headset".
		''' </summary>
		Public Overrides Function ToString() As String
			Dim sb As New StringBuilder
			If Me.InRange Then sb.Append("*")

			sb.Append(Me.Name)

			Return sb.ToString
		End Function

#End Region
	End Class

	''' <summary>
	''' Bundles a device and its connection options into a single value.
	''' </summary>
	Private Structure AsyncHIDConnectParameters
		Dim Device As BluetoothDevice
		Dim Authenticated As Boolean
		Dim Encrypted As Boolean
		Dim Name As String
	End Structure

End Class
