''' <summary>
''' Holds the phone module's shared state and texts: the phone XML file and section names, port type
''' values, error messages, and Shared objects that other code reaches through the class name. Three
''' of the Shared objects are created when the class is first used. The others stay Nothing until
''' something assigns them. Code such as the configuration form's profile list therefore needs
''' objConnectionConfigData and objclsGlobalStr to be set first.
''' </summary>
Public Class clsPhoneGlobal
    'Textes-Konstanten Phone
    Public Const C_PHONE_XML As String = "Phone.XML"
    Public Const C_PHONE_ADJUSTMENT_SECTION As String = "ADJUSTMENT"
    Public Const C_PHONE_SETTING_SECTION As String = "SETTING"
    Public Const C_PHONE_BLUETOOTHPHONE_SECTION As String = "BLUETOOTHPHONE"

    ''' <summary>
    ''' Not created here; like objclsphoneDeviceLevel, objConnectionConfigData and objclsGlobalStr
    ''' below, it holds Nothing until assigned from outside.
    ''' </summary>
    Public Shared objvsclsATCommandManager As vsclsATCommandManager
    Public Shared objvsclsCurrentPhoneNumber As New vsclsCurrentPhoneNumber
    ' UI data
    Public Shared objclsphoneDeviceLevel As PhoneDeviceLevel
    ' Connection data
    Public Shared objConnectionConfigData As ConnectionConfigData
    'Settingdaten im OOP
    Public Shared objclsPhoneSettingData As New PhoneSettingData
    'SMS-Objekt
    Public Shared objvsclsSMS As New vsclsSMS
    Public Shared objclsGlobalStr As AppPhoneGlobal_Strings

    ''' <summary>
    ''' These are instance fields rather than constants, so each new instance starts with the texts
    ''' below and its values can be replaced at run time; the nested class reads the outer constants
    ''' without qualification.
    ''' </summary>
    Public Class AppPhoneGlobal_Strings
        Public strPort_NONE As String = C_SETTING_PORT_VALUE_NONE
        Public strPort_BLUETOOTH As String = C_SETTING_PORT_VALUE_BLUETOOTH
        Public strPort_SERIAL As String = C_SETTING_PORT_VALUE_SERIAL

        ''' <summary>
        ''' The configuration form shows this text as entry 0 of its profile list, meaning no
        ''' profile.
        ''' </summary>
        Public Profil_NONE As String = "none"

        ' Serial IO Events
        Public GETCOMMMODEMSTATUS_FAILED As String = C_EXCEPTION_MESSAGE_GETCOMMMODEMSTATUS_FAILED
        ''' <summary>
        ''' Initialised from a literal, not from C_EXCEPTION_MESSAGE_ONLY_X_BYTES_FROM_Y_SENT.
        ''' </summary>
        Public ONLY_X_BYTES_FROM_Y_SENT As String = "Could not send all bytes"
        Public WRITE_FILE_ON_COM_PORT_FAILED As String = C_EXCEPTION_MESSAGE_WRITE_FILE_ON_COM_PORT_FAILED
        Public COULD_NOT_SET_THE_COM_PORT_AS_REQUIRED_BY_DCB As String = C_EXCEPTION_MESSAGE_COULD_NOT_SET_THE_COM_PORT_AS_REQUIRED_BY_DCB
        Public CANNOT_OPEN_COM_PORT As String = C_EXCEPTION_MESSAGE_CANNOT_OPEN_COM_PORT
        Public COULD_NOT_SET_THE_COM_TIMEOUTS As String = C_EXCEPTION_MESSAGE_COULD_NOT_SET_THE_COM_TIMEOUTS
    End Class

    ''' <summary>
    ''' These three values seed the strPort_ fields of AppPhoneGlobal_Strings.
    ''' </summary>
    Public Const C_SETTING_PORT_VALUE_NONE As String = "None"
    Public Const C_SETTING_PORT_VALUE_BLUETOOTH As String = "Bluetooth"
    Public Const C_SETTING_PORT_VALUE_SERIAL As String = "Serial"
    'Application Error Texts 
    Public Const C_EXCEPTION_MESSAGE_BLUETOOTHCOMPORTCREATE As String = "ERROR Bluetooth Com Port Create"
    Public Const C_EXCEPTION_MESSAGE_BLUETOOTHNOTSTARTED As String = "Bluetooth not started"
    Public Const C_EXCEPTION_MESSAGE_CANNOT_OPEN_COM_PORT As String = "Cannot open COM port"
    Public Const C_EXCEPTION_MESSAGE_COULD_NOT_SET_THE_COM_PORT_AS_REQUIRED_BY_DCB As String = "Could not set the COM port as required by DCB"
    Public Const C_EXCEPTION_MESSAGE_COULD_NOT_SET_THE_COM_TIMEOUTS As String = "Could not set the COM timeouts"
    Public Const C_EXCEPTION_MESSAGE_WRITE_FILE_ON_COM_PORT_FAILED As String = "WriteFile on COM port failed"
    Public Const C_EXCEPTION_MESSAGE_ONLY_X_BYTES_FROM_Y_SENT As String = "Only" 'Wird nicht mehr gebraucht
    Public Const C_EXCEPTION_MESSAGE_GETCOMMMODEMSTATUS_FAILED As String = "GetCommModemStatus failed"

    Public Const C_EXCEPTION_MESSAGE_ESCAPECOMMFUNCTION_FAILED As String = "EscapeCommFunction failed"

    Public Const C_EXCEPTION_MESSAGE_CANNOT_START_THE_BLUETOOTH_DRIVER As String = "Cannot start the Bluetooh driver"

End Class
