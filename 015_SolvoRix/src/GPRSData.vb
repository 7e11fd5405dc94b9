' Installs dial-up (RAS) connections on the device from default definitions, and keeps their
' settings and a list of their names in a per-user XML file. Init_GPRSDef drives it. It reads
' numbered default sections and creates any RAS entry not yet present. It stores each definition's
' settings, then reloads the stored name list and recreates every listed entry the RAS phonebook
' lacks, saving the registry if anything was created. The name list lives in the shared ArrayList,
' which Init_GPRSDef creates before the directory methods use it, and passwords are kept encrypted
' in the user file through GPRSEncryption.
Option Strict On
Option Explicit On 

Imports Intelliprog.Net


Public Class GPRSData

    ''' <summary>
    ''' The directory section of the user file holds a count key plus one key per stored connection
    ''' name, RASConnection_0 up to count minus one.
    ''' </summary>
    Private Const C_SECTION_DIRECTORY As String = "directory"
    Private Const C_KEY_COUNT As String = "count"
    Private Const C_KEY_RASCONNECTION As String = "RASConnection_"

    ''' <summary>
    ''' Default definitions are read through LocalizeStrings from sections DEFAULTCONNECTION_0,
    ''' DEFAULTCONNECTION_1 and so on.
    ''' </summary>
    Private Const C_XMLGPRSDEF As String = "GPRS_DEF.XML"

    ''' <summary>
    ''' Besides the directory section, the user file stores each connection's settings in a section
    ''' named after the connection.
    ''' </summary>
    Public Const C_GPRS_USERFILE As String = "GPRS.XML"


    ''' <summary>
    ''' Set when a RAS entry is created, or a stored one is about to be recreated, during
    ''' Init_GPRSDef; if true at the end, the registry is saved.
    ''' </summary>
    Private Shared m_boRasEntryCreated As Boolean
    ''' <summary>
    ''' Mirror of the directory section: position n in the list corresponds to key RASConnection_n.
    ''' </summary>
    Public Shared m_aryLiRASConnectionNames As System.Collections.ArrayList 'ArrayList<string>

    'create a class for each rasconnection
    Public Class clsRASConnectionSettings
        ''' <summary>
        ''' An empty connectionname ends the default-section scan and skips both installation and
        ''' storage.
        ''' </summary>
        Public connectionname As String = ""
        Public username As String = ""
        ''' <summary>
        ''' Holds plain text in memory, but WriteRASConnectionSettingsExt replaces it with the
        ''' encrypted form before storing.
        ''' </summary>
        Public passsword As String = ""
        Public phonenumber As String = ""
        Public rasdevice As String = ""
        Public accesspointname As String = ""
        Public atcommandsbeforedialing As String = ""
    End Class

    Public Shared Sub Init_GPRSDef(ByRef objFormReader As Pronto.FormReader)
        Dim boFinished As Boolean = False

        m_boRasEntryCreated = False
        m_aryLiRASConnectionNames = New System.Collections.ArrayList

        Dim objclsRASConnectionSettings As clsRASConnectionSettings
        Dim SectorIndex As Integer

        'an Exception should occure if no more DEFAULTCONNECTION_ exist
        Try
            ' Section 0 is read in its own Try, so a failure there still lets the loop try
            ' sections from 1 on.
            objclsRASConnectionSettings = New clsRASConnectionSettings
            SectorIndex = 0
            objFormReader.LocalizeStrings(objclsRASConnectionSettings, C_XMLGPRSDEF, "DEFAULTCONNECTION_" + SectorIndex.ToString)
            ' The RAS entry must be created before WriteRASConnectionSettingsExt, because that
            ' call overwrites passsword in this same object with its encrypted form.
            CheckAndInstallRASConnection(objclsRASConnectionSettings)
            If (objclsRASConnectionSettings.connectionname.Length > 0) Then
                WriteRASConnectionSettingsExt(objclsRASConnectionSettings.connectionname, objclsRASConnectionSettings)
            End If
        Catch ex As System.Exception
        End Try

        'we run the loop as long as exist a DEFAULTCONNECTION_ containing a not empty connectionname
        'if we found a empty connection name we are ready 
        'if we found no connectionname tag the an exceptions occurs and we are ready
        While boFinished = False
            ' A swallowed exception does not set boFinished, so the loop goes on with the next
            ' index; it stops only on an empty connectionname or after index 101 has been read.
            Try
                objclsRASConnectionSettings = New clsRASConnectionSettings
                SectorIndex = SectorIndex + 1
                If SectorIndex > 100 Then
                    boFinished = True
                End If
                objFormReader.LocalizeStrings(objclsRASConnectionSettings, C_XMLGPRSDEF, "DEFAULTCONNECTION_" + SectorIndex.ToString)
                If objclsRASConnectionSettings.connectionname.Length = 0 Then
                    boFinished = True
                Else
                    CheckAndInstallRASConnection(objclsRASConnectionSettings)
                    If (objclsRASConnectionSettings.connectionname.Length > 0) Then
                        WriteRASConnectionSettingsExt(objclsRASConnectionSettings.connectionname, objclsRASConnectionSettings)
                    End If
                End If
            Catch ex As System.Exception
            End Try
        End While

        ' The names come from the stored directory, not from the default sections above;
        ' WriteRASConnectionSettingsExt stores settings but does not add a name to the directory.
        ReadDirectoryRASConnectionSettingsExt()

        Dim connectionname As String
        Dim boConnectionNameFound As Boolean

        For Each connectionname In m_aryLiRASConnectionNames
            Dim objEntry As RasEntry
            boConnectionNameFound = False
            ' Both sides are upper-cased so the match ignores case, e.g. "gprs" matches an entry
            ' named "GPRS".
            Dim strUpperCasePara As String = connectionname.ToUpper
            For Each objEntry In Intelliprog.Net.Ras.Entries
                'already installed
                If String.Compare(objEntry.Name.ToUpper, strUpperCasePara) = 0 Then
                    boConnectionNameFound = True
                    Exit For
                End If
            Next
            If (boConnectionNameFound = False) Then
                ' The flag is set before the attempt, so the registry is saved even if
                ' CreateRASEntry then throws.
                m_boRasEntryCreated = True
                ' Reuses the object left from the scan; ReadRASConnectionSettingsExt resets every
                ' field before loading this connection's section.
                ReadRASConnectionSettingsExt(connectionname, objclsRASConnectionSettings)
                Try
                    CreateRASEntry(objclsRASConnectionSettings)
                Catch ex As Exception

                End Try

            End If
        Next

        If m_boRasEntryCreated Then
            Dim objUtilities As New ProntoLib.Utilities
            objUtilities.SaveRegistry()
        End If

    End Sub


    ''' <summary>
    ''' Creates the RAS entry only if no existing entry has the same name, ignoring case. If
    ''' enumerating the entries throws, the name counts as not found and creation is attempted.
    ''' Exceptions from CreateRASEntry reach the caller.
    ''' </summary>
    Private Shared Sub CheckAndInstallRASConnection(ByRef objclsRASConnectionSettings As clsRASConnectionSettings)
        Dim boConnectionNameFound As Boolean = False

        If (objclsRASConnectionSettings.connectionname.Length = 0) Then Exit Sub

        Try

            'already installed
            Dim strUpperCasePara As String = objclsRASConnectionSettings.connectionname.ToUpper
            If (Not (Intelliprog.Net.Ras.Entries Is Nothing)) Then
                Dim objEntry As RasEntry
                For Each objEntry In Intelliprog.Net.Ras.Entries
                    If objEntry.Name.ToUpper = strUpperCasePara Then
                        boConnectionNameFound = True
                        Exit For
                    End If
                Next
            End If

        Catch ex As Exception
        End Try

        If boConnectionNameFound = True Then Exit Sub

        CreateRASEntry(objclsRASConnectionSettings)
    End Sub

    ''' <summary>
    ''' Builds a RAS entry and dial parameters from the settings and registers them. The device is
    ''' the one whose name equals rasdevice exactly, otherwise the first whose name contains
    ''' BluetoothDUN.
    ''' </summary>
    Private Shared Sub CreateRASEntry(ByRef objclsRASConnectionSettings As clsRASConnectionSettings)
        'Creates a connection to internet
        Dim raspbk As Intelliprog.Net.RasEntry
        Dim rasdialp As New Intelliprog.Net.RasDialParams()

        With rasdialp
            .EntryName = objclsRASConnectionSettings.connectionname
            .UserName = objclsRASConnectionSettings.username
            .Password = objclsRASConnectionSettings.passsword
            .Domain = ""
        End With

        raspbk = New Intelliprog.Net.RasEntry()
        With raspbk
            .Name = objclsRASConnectionSettings.connectionname
            .PhoneNumber = objclsRASConnectionSettings.phonenumber
            .AreaCode = ""
            .CountryCode = 0
            .Options = &H400209

            .IPAddress = ""
            .IPAddressDns = ""
            .IPAddressDnsAlt = ""
            .IPAddressWins = ""
            .IPAddressWinsAlt = ""

            Dim device As Intelliprog.Net.DeviceInfo
            Dim iDeviceToLook As Integer = 0
            Dim boDeviceFound As Boolean = False
            ' iDeviceToLook counts the devices passed before the match, so it ends as the matched
            ' device's position: with devices A, B, C and rasdevice "B" it is 1 when the loop
            ' exits.
            For Each device In Intelliprog.Net.Ras.Devices
                If device.DeviceName = objclsRASConnectionSettings.rasdevice Then
                    boDeviceFound = True
                    Exit For
                End If
                iDeviceToLook = iDeviceToLook + 1
            Next 'end for

            If (boDeviceFound = False) Then
                'take some other direct device then dial up
                iDeviceToLook = 0
                For Each device In Intelliprog.Net.Ras.Devices
                    If device.DeviceName.IndexOf("BluetoothDUN") >= 0 Then
                        boDeviceFound = True
                        Exit For
                    End If
                    iDeviceToLook = iDeviceToLook + 1
                Next 'end for

            End If

            Dim objDeviceInfo As Intelliprog.Net.DeviceInfo
            objDeviceInfo = Intelliprog.Net.Ras.Devices(iDeviceToLook)
            .DeviceName = objDeviceInfo.DeviceName
            .DeviceType = objDeviceInfo.DeviceType
        End With
        ' Exceptions here propagate, so the flag below is set only after the entry was created.
        Intelliprog.Net.Ras.CreateEntry(raspbk, rasdialp)
        m_boRasEntryCreated = True

    End Sub

    ''' <summary>
    ''' Rebuilds the in-memory name list from the directory section, e.g. a count of 2 reads
    ''' RASConnection_0 and RASConnection_1. A missing count gives 0 and an empty list, and a
    ''' missing name key adds an empty string. A failure part way through leaves the names read so
    ''' far.
    ''' </summary>
    Public Shared Sub ReadDirectoryRASConnectionSettingsExt()
        Try
            m_aryLiRASConnectionNames.Clear()

            Dim iCount As Integer

            iCount = CInt(Pronto.FormReader.ReadUserData(C_GPRS_USERFILE, C_SECTION_DIRECTORY, C_KEY_COUNT, "0"))
            Dim iPosition As Integer
            For iPosition = 0 To iCount - 1
                Dim strKey As String, strValue As String
                strKey = C_KEY_RASCONNECTION & iPosition.ToString
                strValue = Pronto.FormReader.ReadUserData(C_GPRS_USERFILE, C_SECTION_DIRECTORY, strKey, "")
                m_aryLiRASConnectionNames.Add(strValue)
            Next

        Catch ex As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' Removes the first list item equal to the name (case-sensitive, no change if absent), then
    ''' rewrites the whole directory renumbered from 0. For example, list A, B, C minus B is written
    ''' as count 2, RASConnection_0 = A and RASConnection_1 = C.
    ''' </summary>
    Public Shared Sub RemoveAndWriteDirectoryRASConnectionSettingsExt(ByVal strRasConnectionNamePara As String)

        Try

            Try

                If (strRasConnectionNamePara.Length > 0) Then
                    m_aryLiRASConnectionNames.Remove(strRasConnectionNamePara)
                End If

            Catch ex As System.Exception
            End Try

            ' The section is removed first so keys beyond the new count, left from a longer
            ' earlier list, do not remain.
            Pronto.FormReader.RemoveUserDataSection(C_GPRS_USERFILE, C_SECTION_DIRECTORY)
            Dim iCount As Integer
            iCount = m_aryLiRASConnectionNames.Count
            Dim strValue As String = iCount.ToString
            Pronto.FormReader.WriteUserData(C_GPRS_USERFILE, C_SECTION_DIRECTORY, C_KEY_COUNT, strValue)
            Dim iPosition As Integer
            iPosition = 0
            Dim strConnection As String
            For Each strConnection In m_aryLiRASConnectionNames
                Dim strKey As String
                strKey = C_KEY_RASCONNECTION & iPosition.ToString
                Pronto.FormReader.WriteUserData(C_GPRS_USERFILE, C_SECTION_DIRECTORY, strKey, strConnection)
                iPosition = iPosition + 1
            Next

        Catch ex As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' Appends a non-empty name and rewrites the directory the same way as the removal method. No
    ''' duplicate check is made, so a name already present is listed and written twice.
    ''' </summary>
    Public Shared Sub AddAndWriteDirectoryRASConnectionSettingsExt(ByVal strRasConnectionNamePara As String)

        Try
            If (strRasConnectionNamePara.Length = 0) Then Exit Sub

            m_aryLiRASConnectionNames.Add(strRasConnectionNamePara)


            Pronto.FormReader.RemoveUserDataSection(C_GPRS_USERFILE, C_SECTION_DIRECTORY)
            Dim iCount As Integer
            iCount = m_aryLiRASConnectionNames.Count
            Dim strValue As String = iCount.ToString
            Pronto.FormReader.WriteUserData(C_GPRS_USERFILE, C_SECTION_DIRECTORY, C_KEY_COUNT, strValue)
            Dim iPosition As Integer
            iPosition = 0
            Dim strConnection As String
            For Each strConnection In m_aryLiRASConnectionNames
                Dim strKey As String
                strKey = C_KEY_RASCONNECTION & iPosition.ToString
                Pronto.FormReader.WriteUserData(C_GPRS_USERFILE, C_SECTION_DIRECTORY, strKey, strConnection)
                iPosition = iPosition + 1
            Next

        Catch ex As System.Exception

        End Try

    End Sub

    ''' <summary>
    ''' Stores all settings fields under a section named after the connection. The password is
    ''' encrypted in the passed object itself, so after the call the caller's object holds the
    ''' Base64 ciphertext, or an empty string if encryption failed.
    ''' </summary>
    Public Shared Sub WriteRASConnectionSettingsExt(ByVal connectionnamePara As String, ByVal objclsRASConnectionSettingsExtPara As clsRASConnectionSettings)
        Try
            Dim strConnectionName As String

            strConnectionName = connectionnamePara
            objclsRASConnectionSettingsExtPara.passsword = GPRSEncryption.AESEncrypt(objclsRASConnectionSettingsExtPara.passsword)
            Pronto.FormReader.WriteUserData(objclsRASConnectionSettingsExtPara, C_GPRS_USERFILE, strConnectionName)
        Catch ex As System.Exception

        End Try


    End Sub

    ''' <summary>
    ''' Counterpart of WriteRASConnectionSettingsExt: it clears the object, loads the section named
    ''' connectionnamePara and decrypts the password in place. A value that fails to decrypt becomes
    ''' an empty string.
    ''' </summary>
    Public Shared Sub ReadRASConnectionSettingsExt(ByVal connectionnamePara As String, ByRef objclsRASConnectionSettingsExtPara As clsRASConnectionSettings)
        Try

            ResetRASConnectionSettingsExt(objclsRASConnectionSettingsExtPara)
            Pronto.FormReader.ReadUserData(objclsRASConnectionSettingsExtPara, C_GPRS_USERFILE, connectionnamePara)
            objclsRASConnectionSettingsExtPara.passsword = GPRSEncryption.AESDecrypt(objclsRASConnectionSettingsExtPara.passsword)

        Catch ex As System.Exception

        End Try


    End Sub

    Public Shared Sub ResetRASConnectionSettingsExt(ByRef objclsRASConnectionSettingsExtPara As clsRASConnectionSettings)
        Try

            objclsRASConnectionSettingsExtPara.connectionname = ""
            objclsRASConnectionSettingsExtPara.username = ""
            objclsRASConnectionSettingsExtPara.passsword = ""
            objclsRASConnectionSettingsExtPara.phonenumber = ""
            objclsRASConnectionSettingsExtPara.rasdevice = ""
            objclsRASConnectionSettingsExtPara.accesspointname = ""
            objclsRASConnectionSettingsExtPara.atcommandsbeforedialing = ""

        Catch ex As System.Exception

        End Try


    End Sub

    ''' <summary>
    ''' Removes only the connection's settings section; the name stays in the directory until
    ''' RemoveAndWriteDirectoryRASConnectionSettingsExt is called.
    ''' </summary>
    Public Shared Sub DeleteRASConnectionSettingsExt(ByVal connectionnamePara As String)
        Try
            Dim strConnectionName As String
            strConnectionName = connectionnamePara
            Pronto.FormReader.RemoveUserDataSection(C_GPRS_USERFILE, strConnectionName)
        Catch ex As System.Exception

        End Try


    End Sub


End Class
