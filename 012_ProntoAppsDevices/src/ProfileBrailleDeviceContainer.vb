' Keeps an in-memory list of braille device profiles and mirrors it to sections of the user data
' file, one "ID_n" section per profile plus a GENERAL section that holds the profile count. Init
' must run first, since every other member relies on the list and settings object it builds.
' GetFirstFreeProfileID picks the ID for a new profile, and ChangeProfile stores it, either
' updating the matching entry or inserting a new one and raising the count. Deleting only marks a
' profile unused so its ID can be reused. The two CheckValue functions map stored strings onto the
' known protocol and connection constants.
Imports System.Windows.Forms
Imports System.Xml
Imports ProntoLib

Public Class ProfileBrailleDeviceContainer

    '##################################################################################
    'Variable für Klasse       ################################################################
    '##################################################################################
    Private Class clsGeneralSettings
        ''' <summary>
        ''' Number of "ID_n" sections Init tries to load. It only grows in ChangeProfile and is
        ''' never lowered by a delete.
        ''' </summary>
        Public ProfileCount As Integer = 0
    End Class

    'Deklarierung der notwendigen Variablen für die Klasse
    Public Shared aryLiProfileBrailleDevices As New ArrayList
    ''' <summary>
    ''' Stays Nothing until Init runs, so XMLProfileCountEntry and GetFirstFreeProfileID fail before
    ''' then.
    ''' </summary>
    Private Shared objclsGeneralSettings As clsGeneralSettings
     
    Public Const C_CONNECTIONTYPE_SERIAL As String = "serial"
    Public Const C_CONNECTIONTYPE_BLUETOOTH As String = "bluetooth"

    Public Const C_PROTOCOLTYPE_VARIO As String = "vario"

    Public Const C_PROFILEBRAILLEDEVICES_USERFILE As String = "ProfileBrailleDevices.XML"
    Public Const C_PROFILEBRAILLEDEVICES_SECTION_GENERAL As String = "GENERAL"
    '##################################################################################
    'Funktionen für Klassen Init
    '##################################################################################

    'Das irgendwo ausgeführt werden muss um Init durchzuführen
    Public Shared Sub Init()
        Try
            objclsGeneralSettings = New clsGeneralSettings
            aryLiProfileBrailleDevices.Clear()
            ' Reading GENERAL into a fresh object and writing it straight back leaves the section
            ' in the file even on first start, holding a count of 0.
            Pronto.FormReader.ReadUserData(objclsGeneralSettings, C_PROFILEBRAILLEDEVICES_USERFILE, C_PROFILEBRAILLEDEVICES_SECTION_GENERAL)
            Pronto.FormReader.WriteUserData(objclsGeneralSettings, C_PROFILEBRAILLEDEVICES_USERFILE, C_PROFILEBRAILLEDEVICES_SECTION_GENERAL)

            For intFor As Integer = 0 To objclsGeneralSettings.ProfileCount - 1
                Try
                    Dim objProfileBrailleDeviceLoad As New ProfileBrailleDevice
                    ' Each profile is read into its own new object, so a failing section leaves
                    ' nothing half-filled in the list.
                    Pronto.FormReader.ReadUserData(objProfileBrailleDeviceLoad, C_PROFILEBRAILLEDEVICES_USERFILE, "ID_" & intFor.ToString)
                    ' The ID comes from the section index, not from the file contents, so section
                    ' ID_2 always yields ID 2.
                    objProfileBrailleDeviceLoad.ID = intFor
                    objProfileBrailleDeviceLoad.ProtocolType = CheckValueProtocolType(objProfileBrailleDeviceLoad.ProtocolType)
                    objProfileBrailleDeviceLoad.ConnetionType = CheckValueConnetionTyp(objProfileBrailleDeviceLoad.ConnetionType)
                    ' An exception in any step above skips only this profile. The list then has a
                    ' gap, and list positions no longer match IDs.
                    aryLiProfileBrailleDevices.Add(objProfileBrailleDeviceLoad)
                Catch objExce As Exception

                End Try
            Next

        Catch objException As Exception

        End Try
    End Sub

    '##################################################################################
    'Eigenschaften für Anzahl eingtragener Profile
    '##################################################################################

    Public Shared ReadOnly Property XMLProfileCountEntry() As Integer

        Get
            Return objclsGeneralSettings.ProfileCount
        End Get
    End Property

    '##################################################################################
    'Hole erste freie Profil ID        ################################################################
    '##################################################################################

    Public Shared Function GetFirstFreeProfileID() As Integer
        Try
            For intFor As Integer = 0 To aryLiProfileBrailleDevices.Count - 1
                ' A profile marked unused is handed back first, so deleted slots are reused before
                ' any new ID is made.
                If Not CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice).ProfileInUse Then
                    Return CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice).ID

                ElseIf CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice).ID <> intFor Then
                    Return intFor

                End If
            Next

            ' With no unused entry and no gap, the next ID after the stored count is used. IDs 0,
            ' 1 and 2 with a count of 3 give 3. If an exception is swallowed, the function ends
            ' without a Return and yields 0.
            Return objclsGeneralSettings.ProfileCount

        Catch objException As Exception

        End Try
    End Function


    '##################################################################################
    'Sub zum schreiben von Profile
    '##################################################################################
    Public Shared Sub ChangeProfile(ByVal objProfileBrailleDevicePara As ProfileBrailleDevice)
        Dim intFor As Integer
        Try

            For intFor = 0 To aryLiProfileBrailleDevices.Count - 1
                ' An existing ID is updated in place. The stored object receives the values, and
                ' the caller's object is not kept in the list.
                If CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice).ID = objProfileBrailleDevicePara.ID Then
                    CopyProfileBrailleDevice(objProfileBrailleDevicePara, CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice))
                    Pronto.FormReader.WriteUserData(CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice), C_PROFILEBRAILLEDEVICES_USERFILE, "ID_" & CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice).ID.ToString)
                    Exit Sub
                End If
            Next intFor

            ' A new ID stores the passed object itself, at the position of its ID, so a reused gap
            ' is filled and GetFirstFreeProfileID does not report it again. Init only reloads
            ' sections ID_0 to ID_(ProfileCount-1), so a new ID must stay below the new count to be
            ' found on the next start.
            aryLiProfileBrailleDevices.Insert(Math.Min(objProfileBrailleDevicePara.ID, aryLiProfileBrailleDevices.Count), objProfileBrailleDevicePara)
            Pronto.FormReader.WriteUserData(objProfileBrailleDevicePara, C_PROFILEBRAILLEDEVICES_USERFILE, "ID_" & objProfileBrailleDevicePara.ID.ToString)
            ' The count is only raised, never lowered. Adding ID 5 while the count is 3 sets it to
            ' 6, and Init then also tries sections ID_3 and ID_4.
            objclsGeneralSettings.ProfileCount = Math.Max(objclsGeneralSettings.ProfileCount, objProfileBrailleDevicePara.ID + 1)
            Pronto.FormReader.WriteUserData(objclsGeneralSettings, C_PROFILEBRAILLEDEVICES_USERFILE, C_PROFILEBRAILLEDEVICES_SECTION_GENERAL)

        Catch objException As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The entry stays in the list and its section stays in the file, with ProfileInUse False. The
    ''' count is unchanged. An unknown ID does nothing.
    ''' </summary>
    Public Shared Sub DeleteProfileWithID(ByVal intProfileIDPara As Integer)
        Dim intFor As Integer
        Try
            For intFor = 0 To aryLiProfileBrailleDevices.Count - 1
                If CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice).ID = intProfileIDPara Then

                    CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice).ProfileInUse = False
                    Pronto.FormReader.WriteUserData(CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice), C_PROFILEBRAILLEDEVICES_USERFILE, "ID_" & CType(aryLiProfileBrailleDevices.Item(intFor), ProfileBrailleDevice).ID.ToString)
                    Exit Sub
                End If
            Next intFor

        Catch objException As Exception

        End Try
    End Sub

    '##################################################################################
    'Sub zum kopieren von Profile
    '##################################################################################
    Public Shared Sub CopyProfileBrailleDevice(ByVal ProfileBrailleDeviceSource As ProfileBrailleDevice, ByRef ProfileBrailleDeviceTarget As ProfileBrailleDevice)
        Try
            ProfileBrailleDeviceTarget.BluetoothAddress = ProfileBrailleDeviceSource.BluetoothAddress
            ProfileBrailleDeviceTarget.ConnetionType = ProfileBrailleDeviceSource.ConnetionType
            ProfileBrailleDeviceTarget.ID = ProfileBrailleDeviceSource.ID
            ProfileBrailleDeviceTarget.ProfileInUse = ProfileBrailleDeviceSource.ProfileInUse
            ProfileBrailleDeviceTarget.ProfileName = ProfileBrailleDeviceSource.ProfileName
            ProfileBrailleDeviceTarget.ProtocolType = ProfileBrailleDeviceSource.ProtocolType
        Catch objException As Exception

        End Try
    End Sub

    '##################################################################################
    'Routine zur Prüfung ob OK von ProtocolType Kommt
    '##################################################################################
    Public Shared Function CheckValueProtocolType(ByVal ProtocolTypePara As String) As String
        Try
            ' Every value, known or not, comes back as the vario protocol.
            Select Case ProtocolTypePara
                Case C_PROTOCOLTYPE_VARIO
                    Return C_PROTOCOLTYPE_VARIO

                Case Else
                    Return C_PROTOCOLTYPE_VARIO
            End Select

        Catch objException As Exception
            Return C_PROTOCOLTYPE_VARIO
        End Try
    End Function

    '##################################################################################
    'Routine zur Prüfung ob OK von ConnectionType Kommt
    '##################################################################################
    Public Shared Function CheckValueConnetionTyp(ByVal ConnetionTypPara As String) As String
        Try
            ' Serial and Bluetooth are kept. Anything else, such as an empty or misspelled value
            ' from the file, becomes Bluetooth.
            Select Case ConnetionTypPara
                Case C_CONNECTIONTYPE_SERIAL
                    Return C_CONNECTIONTYPE_SERIAL

                Case C_CONNECTIONTYPE_BLUETOOTH
                    Return C_CONNECTIONTYPE_BLUETOOTH

                Case Else
                    Return C_CONNECTIONTYPE_BLUETOOTH
            End Select

        Catch objException As Exception
            Return C_CONNECTIONTYPE_BLUETOOTH
        End Try
    End Function


End Class


'--------------------------------------------
'    Klasse  : ProfileBrailleDevice
'Zweck      : Kapselt ein einzelnes Objekt
'              (ein Profil)
'Terminologie der Klasse : ProfileBrailleDevices
'--------------------------------------------
Public Class ProfileBrailleDevice
     
    'Klassenvariablen
    Public m_ID As Integer = 0
    ''' <summary>
    ''' The public fields are also reachable through the properties below, and either path changes
    ''' the same value.
    ''' </summary>
    Public m_ProfileInUse As Boolean = False
    Public m_ProfileName As String = ""
    Public m_ProtocolType As String = ""
    Public m_ConnectionType As String = ""
    Public m_BluetoothAddress As String = ""


    ''' <summary>
    ''' Leaves every field at its default: ID 0, not in use, empty strings. Init fills it from the
    ''' file afterwards.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(ByVal IDPara As Integer, ByVal ProfileInUsePara As Boolean, ByVal ProfileNamePara As String, ByVal ProtocolTypePara As String, ByVal ConnetionTypePara As String, ByVal BluetoothAddressPara As String)
        m_ID = IDPara
        m_ProfileInUse = ProfileInUsePara
        m_ProfileName = ProfileNamePara
        m_ProtocolType = ProtocolTypePara
        m_ConnectionType = ConnetionTypePara
        m_BluetoothAddress = BluetoothAddressPara
    End Sub

    ''' <summary>
    ''' Returns only the profile name, so that name is what appears wherever the object is turned
    ''' into text.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return m_ProfileName
    End Function

    Public Property ID() As Integer
        Get
            Return m_ID
        End Get
        Set(ByVal Value As Integer)
            m_ID = Value
        End Set
    End Property
    Public Property ProfileInUse() As Boolean
        Get
            Return m_ProfileInUse
        End Get
        Set(ByVal Value As Boolean)
            m_ProfileInUse = Value
        End Set
    End Property

    Public Property ProfileName() As String
        Get
            Return m_ProfileName
        End Get
        Set(ByVal Value As String)
            m_ProfileName = Value
        End Set
    End Property

    Public Property ProtocolType() As String
        Get
            Return m_ProtocolType
        End Get
        Set(ByVal Value As String)
            m_ProtocolType = Value
        End Set
    End Property

    Public Property ConnetionType() As String
        Get
            Return m_ConnectionType
        End Get
        Set(ByVal Value As String)
            m_ConnectionType = Value
        End Set
    End Property

    Public Property BluetoothAddress() As String
        Get
            Return m_BluetoothAddress
        End Get
        Set(ByVal Value As String)
            m_BluetoothAddress = Value
        End Set

    End Property

End Class
