' Holds the Wifi form's enumerations, default settings and message texts, and converts integer
' codes to and from the text tokens that clsXML_NWdef works with. The clsXML_NWdef functions come
' in write/read pairs: a write turns an integer into a token, and its read partner turns that
' token back into the same integer for every listed case. Unlisted input never raises an error.
' Each pair falls back to one default: WEPDisabled/1, PEAP/25 or USER/5. So an unknown value comes
' back from a round trip as that default, not as itself. The settings class holds timer periods
' and warning switches, and the strings class holds texts, some of which contain the literal token
' _NW_.
Imports OpenNETCF.Net
Imports OpenNETCF.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Text
Imports System.Type
Imports System.Security.Cryptography
Imports System.MarshalByRefObject


Partial Public Class Wifi
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Values follow declaration order, from NO_INIT = 0 through CONNECTED = 7, with LAST = 8.
    ''' Inserting or reordering members changes every number after the change.
    ''' </summary>
    Public Enum ENUM_WLANCONNECTIONSTATUS_TYP As Integer
        NO_INIT
        NO_WLANCHIP_POWER
        NO_ADAPTER
        NO_NETWORK_DEFINED
        NO_ASSOCIATED_ACCESSPOINT
        NO_IP
        NO_GATEWAY
        CONNECTED
        LAST ' just to have a maximum possible value
    End Enum


    ''' <summary>
    ''' Values are explicit and skip 1, so no member equals 1. LAST follows INTERNWLANADAPTER and
    ''' therefore takes 4.
    ''' </summary>
    Public Enum ENUM_PRONTO_IS_INTERN_WLAN_ADAPTER_TYP As Integer
        NOT_INTERNWLANADAPTER = 0
        INTERNWLANADAPTER_NOT_WIRELESS_ZEROCONFIG_ERROR = 2
        INTERNWLANADAPTER = 3
        LAST ' just to have a maximum possible value
    End Enum


    Partial Private Class clsXML_NWdef

        ''' <summary>
        ''' Codes 0 to 7 each give their own token. Any other code, such as -1 or 8, gives
        ''' "WEPDisabled", which is the token for 1. Reading it back therefore yields 1, not the
        ''' original code. The Catch returns that same default.
        ''' </summary>
        Public Function GetString_WriteWepStatus(ByVal intWepStatus As Integer) As String
            Try
                Select Case intWepStatus

                    Case 0 ' wep enabled
                        Return "WEPEnabled"

                    Case 1 ' wep disabled
                        Return "WEPDisabled"

                    Case 2
                        Return "WEPKeyAbsent"

                    Case 3
                        Return "WEPNotSupported"

                    Case 4
                        Return "TKIPEnabled"

                    Case 5
                        Return "TKIPKeyAbsent"

                    Case 6
                        Return "AESEnabled"

                    Case 7
                        Return "AESKeyAbsent"

                    Case Else
                        Return "WEPDisabled"

                End Select

            Catch ex As Exception
                Return "WEPDisabled"
            End Try

        End Function


        ''' <summary>
        ''' Inverse of GetString_WriteWepStatus. An unknown token or Nothing, which Visual Basic
        ''' compares as an empty string, falls to Case Else and returns 1, the code for
        ''' "WEPDisabled".
        ''' </summary>
        Public Function GetString_ReadWepStatus(ByVal strWepStatus As String) As Integer
            Try
                Select Case strWepStatus

                    Case "WEPEnabled" ' wep enabled
                        Return 0

                    Case "WEPDisabled" ' wep disabled
                        Return 1

                    Case "WEPKeyAbsent"
                        Return 2

                    Case "WEPNotSupported"
                        Return 3

                    Case "TKIPEnabled"
                        Return 4

                    Case "TKIPKeyAbsent"
                        Return 5

                    Case "AESEnabled"
                        Return 6

                    Case "AESKeyAbsent"
                        Return 7

                    Case Else
                        Return 1

                End Select

            Catch ex As Exception
                Return 1
            End Try

        End Function


        ''' <summary>
        ''' The codes are not contiguous: 25, 4, 26 and 13. Any other code, for example 0, is
        ''' written as "PEAP", so it reads back as 25.
        ''' </summary>
        Public Function GetString_WriteEAPType(ByVal intEAPType As Integer) As String
            Try
                Select Case intEAPType
                    Case 25 : Return "PEAP"
                    Case 4 : Return "MD5"
                    Case 26 : Return "MSCHAPv2"
                    Case 13 : Return "TLS"
                    Case Else : Return "PEAP"
                End Select
            Catch ex As Exception
                Return "PEAP"
            End Try
        End Function


        ''' <summary>
        ''' Inverse of GetString_WriteEAPType. Any unlisted string, including Nothing, returns 25,
        ''' the same number that "PEAP" gives.
        ''' </summary>
        Public Function GetString_ReadEAPType(ByVal EAPType As String) As Integer
            Try
                Select Case EAPType
                    Case "PEAP" : Return 25
                    Case "MD5" : Return 4
                    Case "MSCHAPv2" : Return 26
                    Case "TLS" : Return 13
                    Case Else : Return 25
                End Select
            Catch ex As Exception
                Return 25
            End Try
        End Function

        ''' <summary>
        ''' Codes 0 to 5 match the member order of ENUM_WLANENCRYPTIONMODE_TYP, from OPEN_Mode = 0
        ''' to USER_Mode = 5. Code 6, which is that enum's LAST, and any other code become "USER".
        ''' </summary>
        Public Function GetString_WriteWLANEncryptionMode(ByVal EncryptionMode As Integer) As String
            Try
                Select Case EncryptionMode
                    Case 0 : Return "OPEN"
                    Case 1 : Return "WEP"
                    Case 2 : Return "WPAPSK"
                    Case 3 : Return "WPA2PSK"
                    Case 4 : Return "WPAPSK_And_WPA2PSK"
                    Case 5 : Return "USER"
                    Case Else : Return "USER"
                End Select
            Catch ex As Exception
                Return "USER"
            End Try
        End Function


        ''' <summary>
        ''' Inverse of GetString_WriteWLANEncryptionMode. Unknown strings return 5, so they cannot
        ''' be told apart from an explicit "USER".
        ''' </summary>
        Public Function GetString_ReadWLANEncryptionMode(ByVal EncryptionMode As String) As Integer
            Try
                Select Case EncryptionMode
                    Case "OPEN" : Return 0
                    Case "WEP" : Return 1
                    Case "WPAPSK" : Return 2
                    Case "WPA2PSK" : Return 3
                    Case "WPAPSK_And_WPA2PSK" : Return 4
                    Case "USER" : Return 5
                    Case Else : Return 5
                End Select
            Catch ex As Exception
                Return 5
            End Try
        End Function
    End Class ' clsXML_NWdef


    ''' <summary>
    ''' Member order must stay in step with the 0 to 5 codes in the two encryption-mode functions
    ''' above. Moving a member would make its number point to a different token.
    ''' </summary>
    Public Enum ENUM_WLANENCRYPTIONMODE_TYP As Integer
        OPEN_Mode
        WEP_Mode
        WPAPSK_Mode
        WPA2PSK_Mode
        WPAPSK_And_WPA2PSK_Mode
        USER_Mode
        LAST ' just to have a maximum possible value
    End Enum


    ''' <summary>
    ''' Field initializers hold the default values. Fields ending in MilliSeconds are times, and
    ''' fields starting with TimerTicks are counts of timer ticks.
    ''' </summary>
    Private Class clsWifiSettings
        Public boBackgroundStatusChangeAsSystemMsg As Boolean = True
        ''' <summary>
        ''' A count of ticks, not a time. With the default of 5, each mode gets five ticks.
        ''' </summary>
        Public TimerTicksAutomaticEncryptionModeSearchEachModeDetect As Integer = 5
        Public TimerTicksStatusUpdateDialogNotActive As Integer = 10
        ''' <summary>
        ''' 2000 ms is 2 seconds.
        ''' </summary>
        Public TimerPingInMilliSeconds As Integer = 2000
        ''' <summary>
        ''' 4000 ms is 4 seconds.
        ''' </summary>
        Public TimerStatusUpdateOnDialogActivatedInMilliSeconds As Integer = 4000
        Public WarningUnusedInternWLANAdapter As Integer = 1
        ''' <summary>
        ''' 1800000 ms is 30 minutes.
        ''' </summary>
        Public WarningTimeUnusedInternWLANAdapterInMilliSeconds As Integer = 1800000
        Public WarningPossibleErrorInternWLANAdapterWrongKey As Integer = 1
        ''' <summary>
        ''' 30000 ms is 30 seconds.
        ''' </summary>
        Public WarningPossibleErrorInternWLANAdapterWrongKeyInMilliSeconds As Integer = 30000
        ''' <summary>
        ''' The levels 0 to 3 line up with DO_NOT, BASIC, CASE_EXT and ALL in ENUM_LOGLEVEL_TYP.
        ''' </summary>
        Public intWriteLog As Integer = 0 ' 0 = do not write logs, 1 = log all errors, 2 = log all errors, case sensitive activites and start and end, 3 = log all activities
        ''' <summary>
        ''' 5000 ms is 5 seconds.
        ''' </summary>
        Public SleepingOnWLANStartAfterRemovePreferredNetworksInMilliSeconds As Integer = 5000
    End Class


    ''' <summary>
    ''' Each text is an instance field with a default value, so every instance starts with these
    ''' English texts.
    ''' </summary>
    Friend Class Wifi_Strings
        Public _NW_IsInactive As String = "_NW_ is inactive"
        Public Msg_StatusPowerOff As String = "power is off"
        Public Msg_StatusNoWifiFound As String = "wifi-hardware not ready"
        Public Msg_StatusNoNetworkDefined As String = "no network defined or active"
        Public Msg_StatusTryingToConnect As String = "trying to connect to defined networks"
        Public Msg_StatusNetworkFound As String = "network _NW_ found but not connected"
        Public Msg_StatusNoGateway As String = "network _NW_ found but no gateway address"
        Public Msg_StatusConnected As String = "connected to _NW_"
        ''' <summary>
        ''' WEP keys of 5 or 13 ASCII characters equal 10 or 26 hexadecimal digits, because each
        ''' byte takes two hex digits.
        ''' </summary>
        Public Err_WepKeyInvalid As String = "WEP-key is invalid: use 5 or 13 ASCII-characters or 10 or 26 HEX-characters!"
        Public Err_WPAKeyInvalid As String = "WPA-key is invalid: use at least 8 characters"
        Public Err_KeyInvalid As String = "key is invalid: use at least 8 characters for WPA, use 5 or 13 ASCII-characters or 10 or 26 HEX-characters for WEP or no characters for open mode"
        Public Err_SSIDInvalid As String = "SSID is invalid"
        Public Msg_OverwriteExistingItem As String = "overwrite? Item with same SSID already exists!"
        ''' <summary>
        ''' Contains _NW_ as a literal token, like the other status messages above.
        ''' </summary>
        Public Msg_PossibleInternWLANAdapterErrorWrongKey As String = "network _NW_ found but not connected. Maybe this profile has the wrong web key. This can set the intern wifi adapter out of order.  Do you want to set the profile inactive?"
        Public Msg_StartInternalWLANChip As String = " power on wlan chip. Please wait."
        Public Msg_StopInternalWLANChip As String = " power off wlan chip. Please wait."
        Public Msg_PowerOffUnusedWLAN As String = "the intern WLAN adapter is running unused several time. Active WLAN adapter needs more power. Do you want to power off the WLAN "
        Public Msg_SystemMessage_WLAN_Application As String = "Wifi"
        Public txt_Status As String = "status"
        Public txt_AutomaticEncryptionModeSearch_Search As String = "automatic encryption mode search"
        Public txt_AutomaticEncryptionModeSearch_CurrentTestMode As String = "mode"
        Public txt_AutomaticEncryptionModeSearch_TimerTick As String = "tick"
        Public txt_Speak_AutomaticEncryptionModeSearch_ModeNotFound As String = "automatic encryption mode search. Mode not found for _NW_ . Please check the key."
        ''' <summary>
        ''' The next seven texts come from StrengthType member names through ToString. They
        ''' therefore read as identifiers, for example "VeryGood" with no space.
        ''' </summary>
        Public txt_SignalStrength_Excellent As String = StrengthType.Excellent.ToString()
        Public txt_SignalStrength_VeryGood As String = StrengthType.VeryGood.ToString()
        Public txt_SignalStrength_Good As String = StrengthType.Good.ToString()
        Public txt_SignalStrength_Low As String = StrengthType.Low.ToString()
        Public txt_SignalStrength_VeryLow As String = StrengthType.VeryLow.ToString()
        Public txt_SignalStrength_NoSignal As String = StrengthType.NoSignal.ToString()
        Public txt_SignalStrength_NotAWirelessAdapter As String = StrengthType.NotAWirelessAdapter.ToString()
        ''' <summary>
        ''' The leading and trailing spaces are part of the value.
        ''' </summary>
        Public txt_SignalStrength_Decibels As String = " dB "
        Public Msg_StopConnectionDuringAccessPointSearch As String = "With an existing connection you see only the used access point. Do you want to close the connection during the search to see all nearby access points?"
        ''' <summary>
        ''' The leading and trailing spaces are part of the value.
        ''' </summary>
        Public txt_AccessPointSearch_OpenWifiFound As String = " open "
    End Class


    ''' <summary>
    ''' Compared with clsWifiSettings.WarningPossibleErrorInternWLANAdapterWrongKey; 0 switches the
    ''' wrong-key warning off.
    ''' </summary>
    Public Enum ENUM_WARNINGPOSSIBLEERRORINTERNWLANADAPTER_TYP As Integer
        ''' <summary>
        ''' The only member, and it takes 0 by position.
        ''' </summary>
        No_Warning
    End Enum


    ''' <summary>
    ''' DO_NOT = 0, DO_IT = 1, DONE = 2 and LAST = 3, in declaration order.
    ''' </summary>
    Public Enum ENUM_DETECTMODE_TYP As Integer
        DO_NOT
        DO_IT
        DONE
        LAST ' just to have a maximum possible value
    End Enum


    ''' <summary>
    ''' Values 0 to 3 in declaration order, so LAST is 4.
    ''' </summary>
    Public Enum ENUM_LOGLEVEL_TYP As Integer
        DO_NOT
        BASIC
        CASE_EXT
        ALL
        LAST ' just to have a maximum possible value
    End Enum


    ''' <summary>
    ''' Any Sub with one Boolean parameter can be bound to this delegate, and it receives a single
    ''' success flag.
    ''' </summary>
    Friend Delegate Sub SwitchWLANChip_Ready(ByVal success As Boolean)

End Class
