' The Wi-Fi texts that the checks of Edit_NWDef show (Wifi.strings). As a member of the form they come
' before the shell's Pronto.Strings, which the file's Imports Pronto would otherwise find first.
Partial Public Class Edit_NWDef

    Private ReadOnly Property strings() As Wifi_Strings
        Get
            Return Wifi.strings
        End Get
    End Property

End Class
