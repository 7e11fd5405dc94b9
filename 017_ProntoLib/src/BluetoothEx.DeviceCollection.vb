' Keeps the known Bluetooth devices in a dictionary keyed by address. It loads them from XML
' configuration, saves them back, and tracks which ones are in range. InitFromConfigFile first
' fills the dictionary from the numbered dev entries, then looks up each stored role address in
' that dictionary, so a role can only name a device that was just loaded. UpdateDevices and
' UpdateDeviceInRange add devices seen over the air and set their in_range flag, while Off clears
' that flag on every device. StreamToFile writes the same count and dev-index layout that
' InitFromConfigFile reads.
Imports System.Reflection
Imports OpenNETCF.Net.Bluetooth
Imports System.Collections.Generic
Imports Microsoft.WindowsCE.Forms

<Assembly: System.CLSCompliant(True)> 
Partial Public Class BluetoothEx

	''' <summary>
	''' Lookups go through FindDeviceFromAddress, which returns Nothing for an unknown address where
	''' the indexer would throw.
	''' </summary>
	Public Class BluetoothDeviceCollection
		Inherits Dictionary(Of BT_ADDR, BluetoothDevice)

		Friend Sub InitFromConfigFile(ByRef Config As XMLCfgFile)
			Dim s As String
			s = Config.GetConfigInfoStr("devices", "count", "0")
			Dim count As Integer = 0
			' A missing or non-numeric count leaves count at 0, so the loop below loads no
			' devices.
			Try
				count = CInt(s)
			Catch ex As Exception
			End Try

			Dim i As Integer
			For i = 0 To count - 1
				s = Config.GetConfigInfoStr("devices", "dev" & i, "")
				' Entries must be "ADDR" followed by hex digits; "ADDR" alone or a blank default
				' is skipped. For example "ADDR1A2B" becomes &H1A2B.
				If Len(s) > 4 AndAlso Left(s, 4) = "ADDR" Then
					Dim addr As Long = CLng("&H" & s.Substring(4))

					If addr <> 0 Then		'could happen if devices are deleted and all other entries are default zeroes
						Dim bta As New BT_ADDR(addr)
						Dim btd As New BluetoothDevice(bta, UserConfig)

						'a device could appear more than once in the config file (upgrade, etc)
						Try
							' Add throws on a repeated key; swallowing that keeps the first entry
							' read for the address.
							Add(bta, btd)
						Catch ex As Exception
						End Try
					End If
				End If
			Next

			' Roles are resolved only after the loop, so they can point at devices just loaded; an
			' address not in the dictionary sets the role to Nothing.
			s = UserConfig.GetConfigInfoStr("activesync", "dev", "")
			If Len(s) > 4 AndAlso Left(s, 4) = "ADDR" Then
				Dim addr As Long = CLng("&H" & s.Substring(4))
				If addr <> 0 Then
					ActiveSyncDevice = FindDeviceFromAddress(New BT_ADDR(addr))
				End If
			End If

			s = UserConfig.GetConfigInfoStr("audio", "dev", "")
			If Len(s) > 4 AndAlso Left(s, 4) = "ADDR" Then
				Dim addr As Long = CLng("&H" & s.Substring(4))
				If addr <> 0 Then
					AudioDevice = FindDeviceFromAddress(New BT_ADDR(addr))
				End If
			End If

			s = UserConfig.GetConfigInfoStr("dialup", "dev", "")
			If Len(s) > 4 AndAlso Left(s, 4) = "ADDR" Then
				Dim addr As Long = CLng("&H" & s.Substring(4))
				If addr <> 0 Then
					DUNDevice = FindDeviceFromAddress(New BT_ADDR(addr))
				End If
			End If

			s = UserConfig.GetConfigInfoStr("braille", "dev", "")
			If Len(s) > 4 AndAlso Left(s, 4) = "ADDR" Then
				Dim addr As Long = CLng("&H" & s.Substring(4))
				If addr <> 0 Then
					ExtBrailleDevice = FindDeviceFromAddress(New BT_ADDR(addr))
				End If
			End If

			s = UserConfig.GetConfigInfoStr("GPS", "dev", "")
			If Len(s) > 4 AndAlso Left(s, 4) = "ADDR" Then
				Dim addr As Long = CLng("&H" & s.Substring(4))
				If addr <> 0 Then
					GPSDev = FindDeviceFromAddress(New BT_ADDR(addr))
				End If
			End If

			s = UserConfig.GetConfigInfoStr("RFID", "dev", "")
			If Len(s) > 4 AndAlso Left(s, 4) = "ADDR" Then
				Dim addr As Long = CLng("&H" & s.Substring(4))
				If addr <> 0 Then
					RFIDDev = FindDeviceFromAddress(New BT_ADDR(addr))
				End If
			End If

			s = UserConfig.GetConfigInfoStr("PAN", "dev", "")
			If Len(s) > 4 AndAlso Left(s, 4) = "ADDR" Then
				Dim addr As Long = CLng("&H" & s.Substring(4))
				If addr <> 0 Then
					PANDev = FindDeviceFromAddress(New BT_ADDR(addr))
				End If
			End If

			s = UserConfig.GetConfigInfoStr("HID", "dev", "")
			If Len(s) > 4 AndAlso Left(s, 4) = "ADDR" Then
				Dim addr As Long = CLng("&H" & s.Substring(4))
				If addr <> 0 Then
					HIDDev = FindDeviceFromAddress(New BT_ADDR(addr))
				End If
			End If

		End Sub

		''' <summary>
		''' Asks each stored device to refresh its remote data; no device is added or removed.
		''' </summary>
		Friend Sub UpdateAllDevices()
			For Each btd As BluetoothDevice In Me.Values
				btd.BeginGetRemoteData()
			Next
		End Sub

		''' <summary>
		''' Marks every device out of range but keeps it in the collection, so it is still saved.
		''' </summary>
		Friend Sub Off()
			For Each btd As BluetoothDevice In Me.Values
				btd.in_range = False
			Next
		End Sub

		''' <summary>
		''' Entries are renumbered dev0 to dev(Count-1) in enumeration order on each save; loading
		''' reads only indexes below count, so any higher-numbered entries have no effect.
		''' </summary>
		Friend Sub StreamToFile(ByRef Config As XMLCfgFile)
			Config.WriteConfigInfo("devices", "count", Me.Count.ToString)

			Dim i As Integer = 0
			For Each btd As BluetoothDevice In Me.Values
				Config.WriteConfigInfo("devices", "dev" & i, "ADDR" & btd.Address.ToString())

				btd.StreamToFile(Config)
				i = i + 1
			Next
		End Sub

		''' <summary>
		''' The indexer throws for an absent key; the catch turns that into a Nothing result.
		''' </summary>
		Public Function FindDeviceFromAddress(ByVal bta As BT_ADDR) As BluetoothDevice
			Dim d As BluetoothDevice = Nothing
			Try
				d = Me(bta)
			Catch ex As Exception
			End Try
			Return d
		End Function

		''' <summary>
		''' Every device is first marked out of range, so afterwards only addresses among the first
		''' DevicesCount results are in range. Known devices take the new inquiry data and refresh
		''' their remote data; unknown ones are built from the inquiry result and added.
		''' </summary>
		Friend Sub UpdateDevices(ByVal InquiryResult() As BTHINQUIRYRESULT, ByVal DevicesCount As Integer)
			For Each btd As BluetoothDevice In Me.Values
				btd.in_range = False
			Next

			If DevicesCount > 0 Then
				For i As Integer = 0 To DevicesCount - 1
					Dim ir As BTHINQUIRYRESULT = InquiryResult(i)
					Dim btd As BluetoothDevice
					btd = FindDeviceFromAddress(ir.ba)
					'When a strange device is comming in range, btd=nothing
					If btd Is Nothing Then
						btd = New BluetoothDevice(ir)

						'a device could appear more than once in the config file (upgrade, etc)
						Try
							Me.Add(btd.Address, btd)
						Catch ex As Exception
						End Try
					Else
						btd.init_data = ir
						btd.BeginGetRemoteData()
					End If
					btd.in_range = True
				Next
			End If
		End Sub


		''' <summary>
		''' Unlike UpdateDevices, this marks one device in range and leaves the other flags alone;
		''' Add cannot meet a duplicate because the address was just looked up.
		''' </summary>
		Friend Function UpdateDeviceInRange(ByVal bta As BT_ADDR) As BluetoothDevice
			Dim btd As BluetoothDevice = FindDeviceFromAddress(bta)
			If btd Is Nothing Then
				'Here we have a device that's not in the ini file and not previously discovered, but is announcing its presence
				'For example when we reach for the power button
				btd = New BluetoothDevice(bta)
				Me.Add(bta, btd)
			End If

			btd.in_range = True
			Return btd
		End Function
	End Class

End Class
