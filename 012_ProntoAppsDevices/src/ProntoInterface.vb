' Creates the shared instances of the device setting screens and keeps each one in a shared field,
' so other code can reach it after Load has run.
Imports System.IO
Imports Pronto
Imports OpenNETCF.Net.Wifi

Imports System.Xml
Imports System.Security.Cryptography

Friend Class ProntoInterface
  Friend Shared theBluetoothDevices As frmBluetoothDevices
  Friend Shared theActiveSync As frmActiveSync
  Friend Shared theWifi As Wifi
  Friend Shared theProfileBrailleDevices As frmProfileBrailleDevices
  Friend Shared theBluetoothHID As frmBluetoothHID
  Friend Shared theBluetoothPAN As frmBluetoothPAN
  Friend Shared theUSBModus As frmUSBModus
  ''' <summary>
  ''' The Bluetooth devices form is always created, but each other screen is created only when its
  ''' language or settings XML file exists in the localization folder. Otherwise its field stays
  ''' Nothing, so callers must check it before use.
  ''' </summary>
  Friend Shared Sub Load()

    theBluetoothDevices = New frmBluetoothDevices
    If System.IO.File.Exists(Pronto.Strings.Pathes.Localize() & "\ACTIVESYNC_LANG.XML") = True Then
      theActiveSync = New frmActiveSync
    End If

    If System.IO.File.Exists(Pronto.Strings.Pathes.Localize() & "\BLUETOOTH_HID_LANG.XML") = True Then
      theBluetoothHID = New frmBluetoothHID
    End If
    If System.IO.File.Exists(Pronto.Strings.Pathes.Localize() & "\USBMODUS_LANGFILE.XML") = True Then

      theUSBModus = New frmUSBModus

    End If
    If System.IO.File.Exists(Pronto.Strings.Pathes.Localize() & "\BLUETOOTH_PAN_LANG.XML") = True Then
      theBluetoothPAN = New frmBluetoothPAN
    End If
    If System.IO.File.Exists(Pronto.Strings.Pathes.Localize() & "\PROFILEBRAILLEDEVICES_LANG.XML") = True Then
      theProfileBrailleDevices = New frmProfileBrailleDevices
    End If

    If System.IO.File.Exists(Pronto.Strings.Pathes.Localize() & "\Wifi.xml") = True Then
      theWifi = New Wifi
    End If

  End Sub
End Class
