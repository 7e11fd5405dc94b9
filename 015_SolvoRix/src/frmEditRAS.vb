' Lets the user create a new RAS dial-up entry or view an existing one, and reports the outcome to
' its owner through Event_Done. A caller first runs InitAdd_frmEditRAS or InitEdit_frmEditRAS,
' which fill the controls from Ras.Devices and Ras.Entries and set boAddModus; ManageControlHide
' then switches the layout between editable add and read-only view. In add mode OK runs a
' validation chain whose message boxes finish in callbacks, and OKAdd creates the entry and closes
' the form. Extended settings open a reused child form whose own Event_Done updates the stored AT
' commands and shows this form again.
Imports Pronto
Imports Intelliprog.Net
Imports ProntoLib
Imports Pronto.Device

Partial Public Class frmEditRAS

	''' <summary>
	''' MyNew must run after InitializeComponent because it localizes and configures controls that
	''' the designer code creates.
	''' </summary>
	Public Sub New()
		MyBase.New()

		'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

		'Fügen Sie Initialisierungen nach dem Aufruf von InitializeComponent() hinzu

        MyNew()

	End Sub

    ''' <summary>
    ''' Default texts handed to FormReader.LocalizeStrings in MyNew together with GPRS_LANG.XML;
    ''' every message this form shows reads these fields rather than literals.
    ''' </summary>
    Private Class clsEditRASStrings
        Public txt_EntryUnknown As String = "unknown"
        Public txt_OverwriteRAS As String = "Do you want to overwite the existing RAS connection"
        Public txt_OverwriteDefaultConnection As String = "You can not overwrite a default connection. Please use another name"
        Public txt_ProfileNameToLong As String = "The profile name is to long. Only 20 characters are possible."
        Public txt_ProfileNameFollowingSpaces As String = "It's not possible to use a profile name with following space characters."
    End Class

    Private WithEvents FormReader As Pronto.FormReader

    ''' <summary>
    ''' Receives the entry returned by Ras.CreateEntry in OKAdd.
    ''' </summary>
    Private WithEvents m_Connection As Intelliprog.Net.RasEntry

    ''' <summary>
    ''' Raised when the form closes: False with empty strings from OnCancel, True with the entered
    ''' values after OKAdd has created the entry.
    ''' </summary>
    Public Event Event_Done(ByVal boOK As Boolean, _
     ByVal strRASConnectionName As String, _
     ByVal strRASUserName As String, _
     ByVal strRASPassword As String, _
     ByVal strRASPhoneNumber As String, _
     ByVal strRASDeviceName As String, _
     ByVal strAccessPointName As String, _
     ByVal strATCommandsBeforeDialing As String)

    Dim m_Strings As clsEditRASStrings

    ''' <summary>
    ''' Set by the two Init methods and read by ManageControlHide, OnOK and OnExtendedSettings to
    ''' choose add or view behaviour.
    ''' </summary>
    Private boAddModus As Boolean = False

    Private WithEvents objfrmEditRASExt As frmEditRASExt
    ''' <summary>
    ''' AT commands edited in frmEditRASExt; kept here between the extended dialog and OK so OKAdd
    ''' can pass them out through Event_Done.
    ''' </summary>
    Private m_strATCommandsBeforeDialing As String = ""

    Private Sub MyNew()
        FormReader = New Pronto.FormReader(Me, False)

        m_Strings = New clsEditRASStrings

        With FormReader
            'Load XML dict
            .LocalizeControls("GPRS_LANG.XML", Nothing)

            .LocalizeStrings(m_Strings, "GPRS_LANG.XML", "")

            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With

        TB_Password.NonLiteraryContext = True

        ' Created once and kept hidden; OnExtendedSettings reinitializes and shows the same
        ' instance each time.
        objfrmEditRASExt = New frmEditRASExt
        objfrmEditRASExt.Hide()

    End Sub
    ''' <summary>
    ''' Clears the fields, defaults the phone number to *99#, lists all devices and preselects one.
    ''' Example: devices A, xBluetoothDUN, C give index 1; with no BluetoothDUN device the last
    ''' index, 2, is chosen.
    ''' </summary>
    Public Sub InitAdd_frmEditRAS()

        Try

            Dim intIndexDevice As Integer
            Dim intIndexDeviceBluetoothDUN As Integer = -1

            Dim objDeviceInfo As Intelliprog.Net.DeviceInfo

            boAddModus = True

            ManageControlHide()

            LB_Device.Items.Clear()

            TB_PhoneNumber.Text = "*99#"
            TB_Password.Text = ""
            TB_User.Text = ""
            TB_Name.Text = ""
            TB_AccessPointName.Text = ""
            m_strATCommandsBeforeDialing = ""

            ' OKAdd later reads Ras.Devices(LB_Device.SelectedIndex), so the list is filled in the
            ' same order as the device collection.
            For Each objDeviceInfo In Ras.Devices
                intIndexDevice = LB_Device.Items.Add(objDeviceInfo.DeviceName & ", " & objDeviceInfo.DeviceType)

                ' When several device names contain BluetoothDUN, the last one listed is
                ' preselected because the index is overwritten.
                If objDeviceInfo.DeviceName.IndexOf("BluetoothDUN") >= 0 Then
                    intIndexDeviceBluetoothDUN = intIndexDevice
                End If

            Next

            If LB_Device.Items.Count > 0 Then
                If intIndexDeviceBluetoothDUN >= 0 Then
                    LB_Device.SelectedIndex = intIndexDeviceBluetoothDUN
                Else
                    LB_Device.SelectedIndex = LB_Device.Items.Count - 1
                End If
            End If

            TB_Name.Focus()

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Fills the read-only view from the entry whose name matches exactly, with a case-sensitive
    ''' compare; a Nothing name is treated as empty.
    ''' </summary>
    Public Sub InitEdit_frmEditRAS(ByVal strSelectedProfile As String)

        Try

            Dim intIndexDevice As Integer = -1
            Dim intSelectedDevice As Integer = -1
            Dim strPW, strUser As String

            Dim objDeviceInfo As Intelliprog.Net.DeviceInfo

            Dim objConnEntry As Intelliprog.Net.RasEntry

            boAddModus = False

            ManageControlHide()

            If strSelectedProfile Is Nothing Then strSelectedProfile = ""

            For Each objConnEntry In Ras.Entries
                If (String.Compare(strSelectedProfile, objConnEntry.Name)) = 0 Then

                    ' Each property sits in its own Try so one failing read leaves the other
                    ' fields filled.
                    Try
                        TB_PhoneNumber.Text = objConnEntry.PhoneNumber
                    Catch ex As Exception
                    End Try

                    Try
                        ' If the dial parameters cannot be read, the localized "unknown" text is
                        ' shown instead of a password or user name.
                        strPW = objConnEntry.GetDialParams.Password
                    Catch ex As Exception
                        strPW = m_Strings.txt_EntryUnknown
                    End Try

                    Try
                        TB_Password.Text = strPW
                    Catch ex As Exception
                    End Try

                    Try
                        strUser = objConnEntry.GetDialParams.UserName
                    Catch ex As Exception
                        strUser = m_Strings.txt_EntryUnknown
                    End Try

                    Try
                        TB_User.Text = strUser
                    Catch ex As Exception
                    End Try

                    Try
                        TB_Name.Text = objConnEntry.Name
                    Catch ex As Exception
                    End Try

                    Try
                        TB_Device.Text = objConnEntry.DeviceName
                    Catch ex As Exception
                        TB_Device.Text = ""
                    End Try

                    LB_Device.Items.Clear()

                    ' An item counts as the entry's device when the entry's device name starts
                    ' with the listed name and the types are equal, so listed "Modem" matches an
                    ' entry device "Modem 2" of the same type; the last such item is kept.
                    For Each objDeviceInfo In Ras.Devices
                        intIndexDevice = LB_Device.Items.Add(objDeviceInfo.DeviceName & ", " & objDeviceInfo.DeviceType)
                        If objConnEntry.DeviceName.StartsWith(objDeviceInfo.DeviceName) AndAlso _
                         (String.Compare(objConnEntry.DeviceType, objDeviceInfo.DeviceType)) = 0 Then

                            intSelectedDevice = intIndexDevice

                        End If
                    Next

                    Try
                        If LB_Device.Items.Count > 0 Then
                            If intSelectedDevice >= 0 Then
                                LB_Device.SelectedIndex = intSelectedDevice
                            Else
                                LB_Device.SelectedIndex = LB_Device.Items.Count - 1
                            End If
                        End If
                    Catch ex As Exception

                    End Try

                    ' Only the first entry with the matching name is used.
                    Exit For

                End If
            Next

            ' Access point name and AT commands are read from separately stored settings keyed by
            ' the name in TB_Name; the reset beforehand leaves default values when nothing is
            ' stored.
            Try
                Dim objRASConnectionProperties As New GPRSData.clsRASConnectionSettings

                GPRSData.ResetRASConnectionSettingsExt(objRASConnectionProperties)

                GPRSData.ReadRASConnectionSettingsExt(TB_Name.Text, objRASConnectionProperties)

                TB_AccessPointName.Text = objRASConnectionProperties.accesspointname

                m_strATCommandsBeforeDialing = objRASConnectionProperties.atcommandsbeforedialing

            Catch ex As Exception

            End Try

            TB_Name.Focus()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Add mode makes the text fields editable and shows the device list and OK; view mode makes
    ''' them read-only, shows the current device text instead and hides OK, leaving Cancel as the
    ''' way out.
    ''' </summary>
    Private Sub ManageControlHide()

        If boAddModus Then
            TB_Name.ReadOnly = False
            TB_Password.ReadOnly = False
            TB_PhoneNumber.ReadOnly = False
            TB_User.ReadOnly = False
            TB_AccessPointName.ReadOnly = False

            TB_Device.Visible = False
            TB_Device.Enabled = False

            L_CurrentDevice.Visible = False
            L_CurrentDevice.Enabled = False

            LB_Device.Visible = True
            LB_Device.Enabled = True

            L_Device.Visible = True
            L_Device.Enabled = True

            BT_OK.Visible = True
            BT_OK.Enabled = True
        Else
            TB_Name.ReadOnly = True
            TB_Password.ReadOnly = True
            TB_PhoneNumber.ReadOnly = True
            TB_User.ReadOnly = True
            TB_AccessPointName.ReadOnly = True

            TB_Device.Visible = True
            TB_Device.Enabled = True

            L_CurrentDevice.Visible = True
            L_CurrentDevice.Enabled = True

            LB_Device.Visible = False
            LB_Device.Enabled = False

            L_Device.Visible = False
            L_Device.Enabled = False

            BT_OK.Visible = False
            BT_OK.Enabled = False
        End If

    End Sub

    Private Sub BT_Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click

        OnCancel()

    End Sub

    Private Sub BT_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_OK.Click

        OnOK()

    End Sub

    Private Sub BT_ExtendedSettings_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_ExtendedSettings.Click

        OnExtendedSettings()

    End Sub

    ''' <summary>
    ''' The form is hidden before the event is raised, so a handler may show another form at once.
    ''' </summary>
    Private Sub OnCancel()

        Hide()
        RaiseEvent Event_Done(False, "", "", "", "", "", "", "")

    End Sub

    ''' <summary>
    ''' Deletes the entry at the given zero-based position in the Ras.Entries enumeration; a
    ''' position past the end deletes nothing.
    ''' </summary>
    Private Sub DeleteRasConnection(ByVal intSelectedIDPara As Integer)

        Dim intCount As Integer = 0
        Dim objConnEntry As Intelliprog.Net.RasEntry
        Dim boSuccess As Boolean

        For Each objConnEntry In Ras.Entries
            If intCount = intSelectedIDPara Then
                boSuccess = Ras.DeleteEntry(objConnEntry)
                Exit For
            End If

            intCount += 1
        Next

    End Sub

    ''' <summary>
    ''' Acts only in add mode. Checks run in order: standard profile name, empty name, which just
    ''' returns focus, length over 20, trailing space, then duplicate. A 20-character name passes
    ''' and 21 is rejected; "Home " fails the trailing-space check.
    ''' </summary>
    Private Sub OnOK()

        'New connection

        Try

            If boAddModus Then 'Add modus

                If OverwriteDefaultConnection(TB_Name.Text) = False Then

                    If TB_Name.Text.Length = 0 Then TB_Name.Focus() : Exit Sub
                    If TB_Name.Text.Length > 20 Then
                        Pronto.StandardDialogs.MsgBox.Show(m_Strings.txt_ProfileNameToLong, Pronto.StandardDialogs.MsgBox.enButtons.vbOKOnly, Pronto.StandardDialogs.MsgBox.enDefaultBt.MsgB_DefaultButton2, AddressOf MB_ProfileNameToLong)
                        Exit Sub
                    End If

                    If TB_Name.Text.EndsWith(" ") Then
                        Pronto.StandardDialogs.MsgBox.Show(m_Strings.txt_ProfileNameFollowingSpaces, Pronto.StandardDialogs.MsgBox.enButtons.vbOKOnly, Pronto.StandardDialogs.MsgBox.enDefaultBt.MsgB_DefaultButton2, AddressOf MB_ProfileNameToLong)
                        Exit Sub
                    End If

                    ' OverwriteRAS returns True when it has asked the user; creation then happens
                    ' in MB_OverwriteRAS on Yes, otherwise OKAdd runs immediately.
                    If OverwriteRAS(TB_Name.Text) = False Then
                        OKAdd()
                    End If
                End If
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Callback for both name-rule messages; puts focus back on the name field whatever the result.
    ''' </summary>
    Private Sub MB_ProfileNameToLong(ByVal result As DialogResult)

        TB_Name.Focus()

    End Sub

    ''' <summary>
    ''' Returns True only after warning that the name belongs to a standard profile, which stops
    ''' OnOK; an exception during the check counts as not standard.
    ''' </summary>
    Private Function OverwriteDefaultConnection(ByVal strName As String) As Boolean

        Try
            If frmRASManager.IsProfileAStandardProfile(strName) = False Then
                Return False
            End If

            Dim strMEssage As String

            strMEssage = m_Strings.txt_OverwriteDefaultConnection & " " & strName

            Pronto.StandardDialogs.MsgBox.Show(strMEssage, Pronto.StandardDialogs.MsgBox.enButtons.vbOKOnly, Pronto.StandardDialogs.MsgBox.enDefaultBt.MsgB_DefaultButton2, AddressOf MB_OverwriteDefaultRAS)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    Private Sub MB_OverwriteDefaultRAS(ByVal result As DialogResult)

        Select Case result
            Case DialogResult.OK
                TB_Name.Focus()
            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Duplicate test ignores case by comparing upper-cased names, so "gprs" matches an existing
    ''' "GPRS". Returns False when there is no entries collection or no match, letting OnOK create
    ''' at once; returns True after asking Yes/No/Cancel with Cancel as default.
    ''' </summary>
    Private Function OverwriteRAS(ByVal strName As String) As Boolean

        Try
            Dim boFound As Boolean = False

            'Name not unique?
            If Ras.Entries Is Nothing Then
                Return False
            End If

            Dim objConnEntry As Intelliprog.Net.RasEntry

            Dim strMEssage As String
            Dim strUpperName As String

            strUpperName = strName.ToUpper

            For Each objConnEntry In Ras.Entries

                If (String.Compare(objConnEntry.Name.ToUpper, strUpperName) = 0) Then
                    boFound = True
                    Exit For
                End If
            Next

            If boFound = False Then Return False

            strMEssage = m_Strings.txt_OverwriteRAS & " " & strName

            Pronto.StandardDialogs.MsgBox.Show(strMEssage, Pronto.StandardDialogs.MsgBox.enButtons.vbYesNoCancel, Pronto.StandardDialogs.MsgBox.enDefaultBt.MsgB_DefaultButton3, AddressOf MB_OverwriteRAS)

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function


    ''' <summary>
    ''' Yes first stops the phone application's Bluetooth connection, if that object exists, then
    ''' creates the entry from the current field values; No and Cancel leave the form open for
    ''' changes.
    ''' </summary>
    Private Sub MB_OverwriteRAS(ByVal result As DialogResult)

        Select Case result
            Case DialogResult.Yes
                Try
                    If Not Loader.TheAppPhone Is Nothing Then Loader.TheAppPhone.ExternStopBluetoothConnection()
                Catch ex As Exception
                End Try

                Try
                    OKAdd()
                Catch ex As Exception
                End Try

            Case DialogResult.No

            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' Builds dial parameters and an entry from the text fields with fixed options and empty IP
    ''' settings, takes the device from the list position, creates the entry, hides the form and
    ''' reports success. It has no Try of its own, so a failure propagates to the caller's Try and
    ''' the form stays open without Event_Done.
    ''' </summary>
    Private Sub OKAdd()

        Dim objRASDialParams As New Intelliprog.Net.RasDialParams
        Dim objRasEntry As Intelliprog.Net.RasEntry

        Dim objDeviceInfo As Intelliprog.Net.DeviceInfo

        With objRASDialParams
            .EntryName = TB_Name.Text
            .UserName = TB_User.Text
            .Password = TB_Password.Text

            .Domain = ""
        End With

        objRasEntry = New Intelliprog.Net.RasEntry

        With objRasEntry
            .Name = TB_Name.Text
            .PhoneNumber = TB_PhoneNumber.Text
            .AreaCode = ""
            .CountryCode = 0

            .Options = 4194825

            .IPAddress = ""
            .IPAddressDns = ""
            .IPAddressDnsAlt = ""
            .IPAddressWins = ""
            .IPAddressWinsAlt = ""

            objDeviceInfo = Ras.Devices(LB_Device.SelectedIndex)

            .DeviceName = objDeviceInfo.DeviceName
            .DeviceType = objDeviceInfo.DeviceType

        End With

        m_Connection = Ras.CreateEntry(objRasEntry, objRASDialParams)

        Hide()

        ' The access point name and AT commands are not set on the RAS entry here; they reach the
        ' owner only through the event arguments.
        RaiseEvent Event_Done(True, TB_Name.Text, TB_User.Text, TB_Password.Text, TB_PhoneNumber.Text, objRasEntry.DeviceName, TB_AccessPointName.Text, m_strATCommandsBeforeDialing)

    End Sub

    ''' <summary>
    ''' Opens the extended dialog in the mode matching this form, passing the current name and AT
    ''' commands.
    ''' </summary>
    Private Sub OnExtendedSettings()

        Try

            If boAddModus Then
                objfrmEditRASExt.InitAdd_frmEditRASExt(TB_Name.Text, m_strATCommandsBeforeDialing)
            Else
                objfrmEditRASExt.InitEdit_frmEditRASExt(TB_Name.Text, m_strATCommandsBeforeDialing)
            End If

            objfrmEditRASExt.Show()
            objfrmEditRASExt.BringToFront()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' New AT commands are taken only when the extended dialog reports OK; this form is shown again
    ''' in either case.
    ''' </summary>
    Private Sub OnEvent_frmEditRASExtDone(ByVal boOK As Boolean, ByVal strRASConnectionName As String, ByVal strATCommandsBeforeDialingPara As String) Handles objfrmEditRASExt.Event_Done

        Try

            If boOK Then
                m_strATCommandsBeforeDialing = strATCommandsBeforeDialingPara
            End If

        Catch ex As Exception

        End Try

        Try
            Show()
            BringToFront()

        Catch ex As Exception

        End Try

    End Sub

End Class
