''' <summary>
''' The keys of the device's registry that ProntoLib opens without creating them (as every unit has
''' them): the device name under HKLM\Ident.
''' </summary>
Public Module DeviceRegistry
    Public Sub Prepare()
        Using k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Ident")
            If k.GetValue("Name") Is Nothing Then k.SetValue("Name", "Pronto")
        End Using
    End Sub
End Module
