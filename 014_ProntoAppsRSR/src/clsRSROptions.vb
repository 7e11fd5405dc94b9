' Holds the remote screen reader's settings as five option objects, one for general behaviour and
' one for each connection route, and moves them to and from RemoteScreenReader.xml through
' FormReader. The constructor builds each object with its field defaults and then passes it to
' ReadUserData under its own section name. Save passes the same objects to WriteUserData under the
' same names, so loading and saving stay paired only while each constant is used by both calls.
Imports Pronto

Public Class clsRSROptions
    Const C_GENERALOPTIONS As String = "GeneralOptions"
    Const C_ACTIVESYNCOPTIONS As String = "ActiveSyncOptions"
    Const C_TCPIPOPTIONS As String = "TCPIPOptions"
    Const C_SERIALOPTIONS As String = "SerialPortOptions"
    Const C_BTOPTIONS As String = "BluetoothPortOptions"

    Private oGeneralOptions As clsGeneralOptions
    ''' <summary>
    ''' ActiveSync and TCP/IP share one options type but are separate instances stored in separate
    ''' sections, so changing one leaves the other untouched.
    ''' </summary>
    Private oActiveSyncOptions As clsIPConnectionOptions
    Private oTCPIPOptions As clsIPConnectionOptions
    Private oSerialOptions As clsSerialConnectionOptions
    Private oBTOptions As clsBluetoothConnectionOptions

    ''' <summary>
    ''' The General Options for the RSR
    ''' </summary>
    Public Property GeneralOptions() As clsGeneralOptions
        Get
            Return oGeneralOptions
        End Get
        Set(ByVal Value As clsGeneralOptions)
            oGeneralOptions = Value
        End Set
    End Property

    ''' <summary>
    ''' The options that the user sets for connection through ActiveSync/AirSync
    ''' </summary>
    Public Property ActiveSyncOptions() As clsIPConnectionOptions
        Get
            Return oActiveSyncOptions
        End Get
        Set(ByVal Value As clsIPConnectionOptions)
            oActiveSyncOptions = Value
        End Set
    End Property

    ''' <summary>
    ''' The options that the user sets for connection through TCP/IP
    ''' </summary>
    Public Property TCPIPOptions() As clsIPConnectionOptions
        Get
            Return oTCPIPOptions
        End Get
        Set(ByVal Value As clsIPConnectionOptions)
            oTCPIPOptions = Value
        End Set
    End Property

    ''' <summary>
    ''' The options that the user sets for connection through Serial Ports
    ''' </summary>
    Public Property SerialPortOptions() As clsSerialConnectionOptions
        Get
            Return oSerialOptions
        End Get
        Set(ByVal Value As clsSerialConnectionOptions)
            oSerialOptions = Value
        End Set
    End Property


    ''' <summary>
    ''' The options that the user sets for connection through Bluetooth
    ''' </summary>
    Public Property BluetoothPortOptions() As clsBluetoothConnectionOptions
        Get
            Return oBTOptions
        End Get
        Set(ByVal Value As clsBluetoothConnectionOptions)
            oBTOptions = Value
        End Set
    End Property

    Public Sub New()
        oGeneralOptions = New clsGeneralOptions
        oActiveSyncOptions = New clsIPConnectionOptions
        oTCPIPOptions = New clsIPConnectionOptions
        oSerialOptions = New clsSerialConnectionOptions
        oBTOptions = New clsBluetoothConnectionOptions

        ' Each object already carries its field defaults at this point, so any field that
        ' ReadUserData does not assign keeps its default.
        FormReader.ReadUserData(oGeneralOptions, "RemoteScreenReader.xml", C_GENERALOPTIONS)
        FormReader.ReadUserData(oActiveSyncOptions, "RemoteScreenReader.xml", C_ACTIVESYNCOPTIONS)
        FormReader.ReadUserData(oTCPIPOptions, "RemoteScreenReader.xml", C_TCPIPOPTIONS)
        FormReader.ReadUserData(oSerialOptions, "RemoteScreenReader.xml", C_SERIALOPTIONS)
        FormReader.ReadUserData(oBTOptions, "RemoteScreenReader.xml", C_BTOPTIONS)
    End Sub

    ''' <summary>
    ''' Save writes the objects held at the time of the call, including any that were assigned
    ''' through the property setters.
    ''' </summary>
    Public Sub Save()
        FormReader.WriteUserData(oGeneralOptions, "RemoteScreenReader.xml", C_GENERALOPTIONS)
        FormReader.WriteUserData(oActiveSyncOptions, "RemoteScreenReader.xml", C_ACTIVESYNCOPTIONS)
        FormReader.WriteUserData(oTCPIPOptions, "RemoteScreenReader.xml", C_TCPIPOPTIONS)
        FormReader.WriteUserData(oSerialOptions, "RemoteScreenReader.xml", C_SERIALOPTIONS)
        FormReader.WriteUserData(oBTOptions, "RemoteScreenReader.xml", C_BTOPTIONS)
    End Sub
End Class

Public Class clsGeneralOptions
    Public ConnectionType As Integer = 0
    Public ControlType As Integer = 2
End Class

Public Class clsSerialConnectionOptions
    Public PortNumber As Integer = 1
    Public BaudRate As String = "9600"
End Class

''' <summary>
''' Serial and Bluetooth options have the same shape but are separate types with different defaults:
''' port 1 at 9600 against port 5 at 19200. The baud rate is kept as text.
''' </summary>
Public Class clsBluetoothConnectionOptions
    Public PortNumber As Integer = 5
    Public BaudRate As String = "19200"
End Class
''' <summary>
''' Both the ActiveSync and the TCP/IP sections use this type, and each gets its own instance, so
''' both start from these same defaults.
''' </summary>
Public Class clsIPConnectionOptions
    Public IPAddress As String = "192.168.55.100"
    Public Port As Integer = 45310
    Public Password As String = "abc"
End Class
