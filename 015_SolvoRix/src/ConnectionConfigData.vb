' Keeps phone connection profiles in the XML user-data file "PhoneConnectionConfig.XML" through
' Pronto's FormReader. Section PROFILE_MANAGEMENT holds the active and the last shown profile
' numbers, and sections PROFILE_1, PROFILE_2 and so on each hold one profile. A
' CONNECTIONPROFILE_STRUCT never goes to the file directly: it is copied into the shared
' settProfile object, that object is read or written, and the result is copied back. The
' constructor loads the management section and the last shown profile. LoadConnectionProfileActive
' must be called before the ProfileActive properties return file values.
Imports Pronto

Public Class ConnectionConfigData
#Region "class variables"
    ''' <summary>
    ''' Every read and write of the XML file in this class goes through this reader; no instance is
    ''' created in the code shown here.
    ''' </summary>
    Dim WithEvents FormReader As Pronto.FormReader                              'Standardklasse zum Lesen von Zustandsinformationen
#End Region

#Region " PUBLIC"

#Region " ENUM Values"
    ''' <summary>
    ''' EN_SMSCODEMODUS_LAST follows the four real modes and so has the value 4.
    ''' </summary>
    Public Enum enSMSCODEMODUS
        EN_SMSCODEMODUS_PDU_7BIT
        EN_SMSCODEMODUS_PDU_8BIT
        EN_SMSCODEMODUS_PDU_UNICODE
        EN_SMSCODEMODUS_TEXT
        EN_SMSCODEMODUS_LAST
    End Enum
    ''' <summary>
    ''' Maximum characters in a single SMS for each coding mode; EN_TEXT is the same 1000 in both
    ''' tables.
    ''' </summary>
    Public Enum enSMS_CODEMODUS_MAX_CHARS
        EN_PDU_7BIT = 160
        EN_PDU_8BIT = 140
        EN_PDU_UNICODE = 70
        EN_TEXT = 1000
    End Enum
    ''' <summary>
    ''' Smaller limits for each part of a concatenated SMS (for example 153 instead of 160 for
    ''' 7-bit), because each part carries a header.
    ''' </summary>
    Public Enum enSMS_CODEMODUS_MAX_CHARS_CONCATENATED
        EN_PDU_7BIT = 153
        EN_PDU_8BIT = 134
        EN_PDU_UNICODE = 67
        EN_TEXT = 1000
    End Enum
#End Region

#Region " ENUM Channel Settings"
    ''' <summary>
    ''' Upper bound for both profile numbers checked in CheckConnectionProfileManagement.
    ''' </summary>
    Public Const C_CONNECTIONPROFILE_MAX As Integer = 8
    Public Const C_CONNECTIONPROFILE_NO_NONE As Integer = 0
    ''' <summary>
    ''' Prefix of a profile section name; GetProfileSectionName appends the number, so profile 3
    ''' becomes "PROFILE_3".
    ''' </summary>
    Private Const C_SECTIONPROFILE_X As String = "PROFILE_"
    Private Const C_SECTIONPROFILEMANAGEMENT As String = "PROFILE_MANAGEMENT"
#End Region
#Region " ENUM Phone Settings"
#Region " Default values"
    ''' <summary>
    ''' Several defaults are strings assigned to Integer fields in
    ''' PhoneConnectionConfigProfileSettings, where "0", "1" and "8" convert to numbers.
    ''' </summary>
    Private Const C_SETTING_SMSMODE_DEFAULTVALUE As String = "0"
    Private Const C_SETTING_PORT_DEFAULTVALUE As String = "Bluetooth"
    Public Const C_SETTING_CHANNELCHOICE_DEFAULTVALUE As String = "automatic"
    Public Const C_SETTING_CHANNEL_DEFAULTVALUE As String = "1"
    ''' <summary>
    ''' Reset_ConnectionProfileData uses this empty address, while a fresh settings object starts
    ''' with C_SETTING_DEVICEDRESS_DEFAULTVALUE instead.
    ''' </summary>
    Public Const C_SETTING_BTADDRESS_DEFAULTVALUE As String = ""
    Public Const C_SETTING_BAUDRATE_DEFAULTVALUE As Integer = 9600
    Private Const C_SETTING_STOPBITS_DEFAULTVALUE As Integer = 0
    Private Const C_SETTING_PARITIES_DEFAULTVALUE As Integer = 0
    Private Const C_SETTING_PHONEMODEL_DEFAULTVALUE As String = "0"
    Private Const C_SETTING_DEVICEDRESS_DEFAULTVALUE As String = "0"
    Public Const C_SETTING_DATABITS_DEFAULTVALUE As String = "8"
#End Region

#Region " Enumerations"
    ''' <summary>
    ''' PHONEMODEL_LAST follows the real models and so has the value 3.
    ''' </summary>
    Public Enum PhoneModel
        PHONEMODEL_DEFAULT = 0
        PHONEMODEL_NOKIA_6310i = 1
        PHONEMODEL_SIEMENS_S55 = 2
        PHONEMODEL_LAST
    End Enum
    ''' <summary>
    ''' Mapped by member name, not by number, onto ProntoLib.SerialPort.Parities in
    ''' ProfileActiveParities; being Byte-based, it only accepts values 0 to 255.
    ''' </summary>
    Public Enum Paritie As Byte
        NOPARITY = 0
        ODDPARITY = 1
        EVENPARITY = 2
        MARKPARITY = 3
        SPACEPARITY = 4
    End Enum

    ''' <summary>
    ''' Mapped by member name onto ProntoLib.SerialPort.StopBits in ProfileActiveStopBits.
    ''' </summary>
    Public Enum StopBit As Byte
        ONESTOPBIT = 0
        ONE5STOPBIT = 1
        TWOSTOPBIT = 2
    End Enum
#End Region
#End Region
#End Region

#Region " PRIVATE class variables"
    'private flags
    Private boProfileNrActiveValueChange As Boolean = False
    ''' <summary>
    ''' Filled only by LoadConnectionProfileActive; until then its strings are Nothing and its
    ''' numbers are 0. boProfileNrActiveValueChange above becomes True when the active profile is
    ''' rewritten, and False when this struct is reloaded.
    ''' </summary>
    Private structConnectionProfileActive As CONNECTIONPROFILE_STRUCT
    'new config classes
    Private settGeneral As PhoneConnectionConfigGeneralSettings
    ''' <summary>
    ''' A single scratch object shared by every profile read and write; each caller overwrites it
    ''' first, so it carries no meaning between calls.
    ''' </summary>
    Private settProfile As PhoneConnectionConfigProfileSettings

#End Region

#Region " GET-/SET-METHODS"
    ''' <summary>
    ''' The management section must be read and clamped first, because its NR_LASTSHOWN picks which
    ''' profile section is read next. Read failures are swallowed, so the field defaults remain.
    ''' </summary>
    Public Sub MyInits()
        settGeneral = New PhoneConnectionConfigGeneralSettings
        settProfile = New PhoneConnectionConfigProfileSettings

        'read general settings
        Try
            FormReader.ReadUserData(settGeneral, "PhoneConnectionConfig.XML", C_SECTIONPROFILEMANAGEMENT)
        Catch ex0 As Exception

        End Try
        ' some KORRECTUR if Value is outside
        CheckConnectionProfileManagement()
        'read profile settings
        Try
            ' settProfile is left holding the last shown profile; the active struct is not filled
            ' here.
            FormReader.ReadUserData(settProfile, "PhoneConnectionConfig.XML", GetProfileSectionName(settGeneral.NR_LASTSHOWN))
        Catch ex1 As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Loads the settings as soon as the object is created.
    ''' </summary>
    Public Sub New()
        MyInits()
    End Sub

    ''' <summary>
    ''' Puts the struct back to defaults; intProfileNr = -1 marks that no profile number has been
    ''' set yet.
    ''' </summary>
    Public Sub Reset_ConnectionProfileData(ByRef structProfilePara As CONNECTIONPROFILE_STRUCT)
        Try
            structProfilePara.intProfileNr = -1
            structProfilePara.strProfileName = ""
            structProfilePara.enPhoneModel = PhoneModel.PHONEMODEL_DEFAULT
            structProfilePara.intSMSCodeModus = 0
            structProfilePara.strPhonePort = C_SETTING_PORT_DEFAULTVALUE
            structProfilePara.intBaudrate = C_SETTING_BAUDRATE_DEFAULTVALUE
            structProfilePara.enStopBits = ConnectionConfigData.StopBit.ONESTOPBIT
            structProfilePara.enParities = ConnectionConfigData.Paritie.NOPARITY
            ' The literal 8 here matches the "8" of C_SETTING_DATABITS_DEFAULTVALUE.
            structProfilePara.intDataBits = 8

            structProfilePara.strChannelChoice = C_SETTING_CHANNELCHOICE_DEFAULTVALUE
            structProfilePara.intChannel = C_SETTING_CHANNEL_DEFAULTVALUE
            structProfilePara.strBTAddress = C_SETTING_BTADDRESS_DEFAULTVALUE

        Catch ex As Exception

        End Try
    End Sub

#Region " Global"
    ''' <summary>
    ''' Out-of-range values are replaced, not clamped to the nearest bound: NR_ACTIVE may be 0 to 8,
    ''' and NR_LASTSHOWN 1 to 8.
    ''' </summary>
    Private Sub CheckConnectionProfileManagement()
        'lower and upper limit of VAR NR_ACTIVE
        If settGeneral.NR_ACTIVE < 0 Then settGeneral.NR_ACTIVE = 0
        ' For example, NR_ACTIVE = 9 becomes 0, not 8.
        If settGeneral.NR_ACTIVE > C_CONNECTIONPROFILE_MAX Then settGeneral.NR_ACTIVE = 0

        'upper and lower limit of VAR NR_LASTSHOWN
        If settGeneral.NR_LASTSHOWN <= 0 Then settGeneral.NR_LASTSHOWN = 1
        ' For example, NR_LASTSHOWN = 0 or 12 both become 1.
        If settGeneral.NR_LASTSHOWN > C_CONNECTIONPROFILE_MAX Then settGeneral.NR_LASTSHOWN = 1
    End Sub
    ''' <summary>
    ''' Stores the number and saves the whole management section; any failure is swallowed.
    ''' </summary>
    Private Sub WriteProfileNrActive(ByVal intProfileNr As Integer)
        Try
            settGeneral.NR_ACTIVE = intProfileNr

            FormReader.WriteUserData(settGeneral, "PhoneConnectionConfig.XML", C_SECTIONPROFILEMANAGEMENT)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Loads the profile selected by the NR_ACTIVE parameter (PROFILE_MANAGEMENT)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub LoadConnectionProfileActive()
        Try
            ' The load and the flag reset run as one step, so ProfileNrActiveValueChange returns
            ' to False once the saved active profile has been loaded again.
            LoadConnectionProfile(settGeneral.NR_ACTIVE, structConnectionProfileActive)
            boProfileNrActiveValueChange = False
        Catch ex As Exception

        End Try
    End Sub

    'obtain the section name of a profile
    Private Function GetProfileSectionName(ByVal intProfileNr As Integer) As String
        ' No range check: -1 gives "PROFILE_-1".
        GetProfileSectionName = C_SECTIONPROFILE_X & intProfileNr.ToString
    End Function

    ''' <summary>
    ''' Read sequence: reset the struct, copy it into settProfile, overlay from the section, then
    ''' copy back. If the read throws, the struct stays reset with intProfileNr = -1.
    ''' </summary>
    Public Sub LoadConnectionProfile(ByVal intProfileNr As Integer, ByRef structProfilePara As CONNECTIONPROFILE_STRUCT)
        Try
            ' Resetting first means settProfile starts from defaults and not from whatever the
            ' previous call left in it, so any field the read leaves untouched gets a default.
            Reset_ConnectionProfileData(structProfilePara)
            SetProfileClass(settProfile, structProfilePara)
            FormReader.ReadUserData(settProfile, "PhoneConnectionConfig.XML", GetProfileSectionName(intProfileNr))
            SetProfileStruct(structProfilePara, settProfile)
            ' The requested number replaces whatever number the section itself held.
            structProfilePara.intProfileNr = intProfileNr
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only the name is cleared before the read, so a section with no name yields "" and not the
    ''' name of the profile read before; the rest of settProfile may keep values from the previous
    ''' profile.
    ''' </summary>
    Public Function LoadProfileName(ByRef intProfileNr As Integer) As String
        Try
            settProfile.strProfileName = ""
            FormReader.ReadUserData(settProfile, "PhoneConnectionConfig.XML", GetProfileSectionName(intProfileNr))
            LoadProfileName = settProfile.strProfileName
        Catch ex As Exception
            LoadProfileName = ""
        End Try
    End Function
    ''' <summary>
    ''' The struct's own intProfileNr picks the target section; nothing is validated or clamped.
    ''' </summary>
    Public Sub WriteConnectionProfile(ByRef structConnectionProfilePara As CONNECTIONPROFILE_STRUCT)
        Try
            ' The flag is set before the write, so it stays True even if the write then fails.
            If structConnectionProfilePara.intProfileNr = settGeneral.NR_ACTIVE Then
                boProfileNrActiveValueChange = True
            End If
            SetProfileClass(settProfile, structConnectionProfilePara)
            FormReader.WriteUserData(settProfile, "PhoneConnectionConfig.XML", GetProfileSectionName(structConnectionProfilePara.intProfileNr))
        Catch ex As Exception
            ' Unlike the other methods here, write failures reach the caller.
            Throw
        End Try
    End Sub
#End Region
#End Region

#Region " READ-ONLY PROPERTIES"
    ''' <summary>
    ''' Setting this writes the management section at once, with no range check; the clamping only
    ''' runs in MyInits.
    ''' </summary>
    Public Property ProfileNrShown() As Integer
        Get
            ProfileNrShown = settGeneral.NR_LASTSHOWN
        End Get
        Set(ByVal value As Integer)
            settGeneral.NR_LASTSHOWN = value
            FormReader.WriteUserData(settGeneral, "PhoneConnectionConfig.XML", C_SECTIONPROFILEMANAGEMENT)
        End Set
    End Property
    ''' <summary>
    ''' Changing the number does not reload structConnectionProfileActive or reset the change flag;
    ''' call LoadConnectionProfileActive for that.
    ''' </summary>
    Public Property ProfileNrActive() As Integer
        Get
            ProfileNrActive = settGeneral.NR_ACTIVE
        End Get
        Set(ByVal value As Integer)
            settGeneral.NR_ACTIVE = value
            FormReader.WriteUserData(settGeneral, "PhoneConnectionConfig.XML", C_SECTIONPROFILEMANAGEMENT)
        End Set
    End Property

    ''' <summary>
    ''' True when WriteConnectionProfile has saved the active profile number since the last
    ''' LoadConnectionProfileActive.
    ''' </summary>
    Public ReadOnly Property ProfileNrActiveValueChange() As Boolean
        Get
            ProfileNrActiveValueChange = boProfileNrActiveValueChange
        End Get
    End Property
#Region "Obtain Profile Datas Property (for expand use get/set Methods) "

    Public ReadOnly Property ProfileActiveSMSCodeMode() As Integer
        Get
            ProfileActiveSMSCodeMode = structConnectionProfileActive.intSMSCodeModus
        End Get
    End Property

    ''' <summary>
    ''' Only the listed rates pass through, converted from Integer to the library enum; any other
    ''' rate, for example 4800, falls back to 9600.
    ''' </summary>
    Public ReadOnly Property ProfileActiveBaudRate() As ProntoLib.SerialPort.BaudRates
        Get
            Dim intBaudRate As Integer = structConnectionProfileActive.intBaudrate
            Select Case intBaudRate
                Case C_SETTING_BAUDRATE_DEFAULTVALUE
                    Return C_SETTING_BAUDRATE_DEFAULTVALUE
                Case 14400
                    Return 14400
                Case 19200
                    Return 19200
                Case 38400
                    Return 38400
                Case 56000
                    Return 56000
                Case 57600
                    Return 57600
                Case 115200
                    Return 115200
                Case 128000
                    Return 128000
                Case 256000
                    Return 256000
                Case Else
                    Return C_SETTING_BAUDRATE_DEFAULTVALUE
            End Select
        End Get
    End Property
    ''' <summary>
    ''' The struct field can hold undefined numbers taken from the file, so the Case Else branch
    ''' maps them to NOPARITY.
    ''' </summary>
    Public ReadOnly Property ProfileActiveParities() As ProntoLib.SerialPort.Parities
        Get
            Select Case structConnectionProfileActive.enParities
                Case ConnectionConfigData.Paritie.NOPARITY
                    ProfileActiveParities = ProntoLib.SerialPort.Parities.NOPARITY
                Case ConnectionConfigData.Paritie.EVENPARITY
                    ProfileActiveParities = ProntoLib.SerialPort.Parities.EVENPARITY
                Case ConnectionConfigData.Paritie.MARKPARITY
                    ProfileActiveParities = ProntoLib.SerialPort.Parities.MARKPARITY
                Case ConnectionConfigData.Paritie.ODDPARITY
                    ProfileActiveParities = ProntoLib.SerialPort.Parities.ODDPARITY
                Case ConnectionConfigData.Paritie.SPACEPARITY
                    ProfileActiveParities = ProntoLib.SerialPort.Parities.SPACEPARITY
                Case Else
                    ProfileActiveParities = ProntoLib.SerialPort.Parities.NOPARITY

            End Select
        End Get
    End Property
    ''' <summary>
    ''' An undefined stored value falls back to one stop bit.
    ''' </summary>
    Public ReadOnly Property ProfileActiveStopBits() As ProntoLib.SerialPort.StopBits
        Get
            Select Case structConnectionProfileActive.enStopBits
                Case ConnectionConfigData.StopBit.ONESTOPBIT
                    ProfileActiveStopBits = ProntoLib.SerialPort.StopBits.ONESTOPBIT
                Case ConnectionConfigData.StopBit.ONE5STOPBIT
                    ProfileActiveStopBits = ProntoLib.SerialPort.StopBits.ONE5STOPBIT
                Case ConnectionConfigData.StopBit.TWOSTOPBIT
                    ProfileActiveStopBits = ProntoLib.SerialPort.StopBits.TWOSTOPBIT
                Case Else
                    ProfileActiveStopBits = ProntoLib.SerialPort.StopBits.ONESTOPBIT
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Returns Nothing if LoadConnectionProfileActive has not run yet.
    ''' </summary>
    Public ReadOnly Property ProfileActivePort() As String
        Get
            ProfileActivePort = structConnectionProfileActive.strPhonePort
        End Get
    End Property
    Public ReadOnly Property ProfileActiveDataBits() As Integer
        Get
            ProfileActiveDataBits = structConnectionProfileActive.intDataBits
        End Get
    End Property
    Public ReadOnly Property ProfileActiveBTAddress() As String
        Get
            ProfileActiveBTAddress = structConnectionProfileActive.strBTAddress
        End Get
    End Property

    Public ReadOnly Property ProfileActiveChannelChoice() As String
        Get
            ProfileActiveChannelChoice = structConnectionProfileActive.strChannelChoice
        End Get
    End Property
    Public ReadOnly Property ProfileActiveChannel() As Integer
        Get
            ProfileActiveChannel = structConnectionProfileActive.intChannel
        End Get
    End Property
#End Region

    'NOTE:  new (dirty) workaround
    'Problem: each Case has to be cleary defined if any GetMethod-Property should work at the Workstation
    Private Sub SetProfileClass(ByRef clsProfilePara As PhoneConnectionConfigProfileSettings, ByVal structProfilePara As CONNECTIONPROFILE_STRUCT)
        ' Copies each struct field into the settings object before a write, or as defaults before
        ' a read; the enums are stored as their Integer values.
        Try

            clsProfilePara.intProfileNr = structProfilePara.intProfileNr
            clsProfilePara.strProfileName = structProfilePara.strProfileName
            clsProfilePara.intPhoneModel = structProfilePara.enPhoneModel
            clsProfilePara.intSMSCodeModus = structProfilePara.intSMSCodeModus
            clsProfilePara.strPhonePort = structProfilePara.strPhonePort
            clsProfilePara.intBaudrate = structProfilePara.intBaudrate
            clsProfilePara.intDataBits = structProfilePara.intDataBits
            'NOTE: change Cast to byte type
            clsProfilePara.intParities = structProfilePara.enParities
            clsProfilePara.intStopBits = structProfilePara.enStopBits

            clsProfilePara.strChannelChoice = structProfilePara.strChannelChoice
            clsProfilePara.intChannel = structProfilePara.intChannel
            ' If the address copy fails, the field is set to "" so that the remaining work can go
            ' on.
            Try
                clsProfilePara.strDeviceAdress = structProfilePara.strBTAddress
            Catch
                clsProfilePara.strDeviceAdress = ""
            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Copies a settings object that was read back into the struct; Integer values convert to the
    ''' enum fields without checking that they are defined.
    ''' </summary>
    Private Sub SetProfileStruct(ByRef structProfilePara As CONNECTIONPROFILE_STRUCT, ByVal clsProfilePara As PhoneConnectionConfigProfileSettings)
        Try

            structProfilePara.intProfileNr = clsProfilePara.intProfileNr
            structProfilePara.strProfileName = clsProfilePara.strProfileName
            structProfilePara.enPhoneModel = clsProfilePara.intPhoneModel
            structProfilePara.intSMSCodeModus = clsProfilePara.intSMSCodeModus
            structProfilePara.strPhonePort = clsProfilePara.strPhonePort
            structProfilePara.intBaudrate = clsProfilePara.intBaudrate
            structProfilePara.intDataBits = clsProfilePara.intDataBits
            'NOTE: change Cast to byte type
            structProfilePara.enParities = clsProfilePara.intParities
            ' A stored parity outside 0 to 255 cannot convert to the Byte-based enum and throws.
            ' The outer Catch swallows it, so the stop bits, channel and address keep their reset
            ' values.
            structProfilePara.enStopBits = clsProfilePara.intStopBits

            structProfilePara.strChannelChoice = clsProfilePara.strChannelChoice
            structProfilePara.intChannel = clsProfilePara.intChannel
            ' A failed address copy leaves the struct's reset address in place.
            Try
                structProfilePara.strBTAddress = clsProfilePara.strDeviceAdress
            Catch ex As Exception

            End Try


        Catch ex As Exception

        End Try
    End Sub
#End Region

#Region "XML READ/WRITEClasses"

#Region "'CLASS used for XML reading write wia Reader/Writer "
    ''' <summary>
    ''' Public fields carrying the PROFILE_MANAGEMENT values to and from FormReader; NR_LASTSHOWN =
    ''' 0 is raised to 1 by CheckConnectionProfileManagement.
    ''' </summary>
    Private Class PhoneConnectionConfigGeneralSettings
        Public NR_ACTIVE As Integer = 0
        Public NR_LASTSHOWN As Integer = 0
    End Class

    ''' <summary>
    ''' Public fields carrying the values of one PROFILE_n section to and from FormReader.
    ''' </summary>
    Private Class PhoneConnectionConfigProfileSettings
        Public intProfileNr As Integer = 0
        Public strProfileName As String = ""
        Public intPhoneModel As Integer = C_SETTING_PHONEMODEL_DEFAULTVALUE
        Public intSMSCodeModus As Integer = C_SETTING_SMSMODE_DEFAULTVALUE

        Public strPhonePort As String = C_SETTING_PORT_DEFAULTVALUE
        ''' <summary>
        ''' A fresh instance starts with "0" as the address; a struct reset starts with "".
        ''' </summary>
        Public strDeviceAdress As String = C_SETTING_DEVICEDRESS_DEFAULTVALUE
        Public strChannelChoice As String = C_SETTING_CHANNELCHOICE_DEFAULTVALUE
        Public intChannel As Integer = C_SETTING_CHANNEL_DEFAULTVALUE

        Public intBaudrate As Integer = C_SETTING_BAUDRATE_DEFAULTVALUE
        Public intDataBits As Integer = C_SETTING_DATABITS_DEFAULTVALUE
        Public intParities As Integer = C_SETTING_PARITIES_DEFAULTVALUE
        Public intStopBits As Integer = C_SETTING_STOPBITS_DEFAULTVALUE
    End Class

#End Region

    ''' <summary>
    ''' A value type, which is why the loaders take it ByRef so the caller's copy is filled.
    ''' </summary>
    Public Structure CONNECTIONPROFILE_STRUCT
        Public intProfileNr As Integer
        Public strProfileName As String
        Public enPhoneModel As ConnectionConfigData.PhoneModel
        Public intSMSCodeModus As Integer

        Public strPhonePort As String
        Public strChannelChoice As String
        Public intChannel As Integer
        Public strBTAddress As String

        Public intBaudrate As Integer
        Public intDataBits As Integer
        Public enParities As ConnectionConfigData.Paritie
        Public enStopBits As ConnectionConfigData.StopBit
    End Structure

#End Region

End Class
