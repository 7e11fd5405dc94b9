' Manages the list of braille device profiles and the switch that turns an external braille
' display on or off, and keeps both in a per-user settings file. The constructor loads the
' settings and the profiles from ProfileBrailleDeviceContainer. It then fills the list box with
' copies of the in-use profiles and applies the saved choice to Braille without asking anything.
' Adding and editing share one hidden property form, which reports back through its Event_Done
' event so the list can be rebuilt and the touched profile reselected. OK saves the switch and the
' selected profile ID, then applies them, possibly asking to start Bluetooth before hiding.
' ShowMe, reached from the application menu, restores the saved state and drops Bluetooth profiles
' whose device is not paired.
Imports System.Windows.Forms
Imports Pronto
Imports Pronto.StandardDialogs

Public Class frmProfileBrailleDevices

    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
#Region "members"
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////

    Public Const C_PROFILEBRAILLEDEVICES_LANGFILE As String = "PROFILEBRAILLEDEVICES_LANG.XML"

#Region "defs members"

    Private WithEvents m_FormReader As FormReader

#End Region

#Region "defs privates"

    Private WithEvents m_AppManager As AppManager

    Private WithEvents objfrmProfileBrailleDevicesProperty As frmProfileBrailleDevicesProperty
    ''' <summary>
    ''' Holds the list index chosen for deletion between OnDeleteProfile and the message box
    ''' callback, because the answer arrives later in MB_DeleteProfile.
    ''' </summary>
    Private m_intIndexOfDeleteProfile As Integer = 0

#End Region

#Region "defs Lang and Settings"
    ''' <summary>
    ''' Default texts for the prompts; LocalizeStrings in MyNew may replace them from the language
    ''' file.
    ''' </summary>
    Private Class clsProfileBrailleDevicesStrings
        Public txt_DeleteProfile As String = "Do you want to delete the profile"
        Public txt_StartBluetooth As String = "Bluetooth is off. Start Bluetooth?"
    End Class
    Private Strings As clsProfileBrailleDevicesStrings

    Private Class clsProfileBrailleDevicesSettings
        Public boBrailleDeviceSwitchOn As Boolean = False
        ''' <summary>
        ''' -1 means no profile is selected; SelectProfileListByPofileID treats any negative value
        ''' as "select the first entry".
        ''' </summary>
        Public intProfileIDSelected As Integer = -1
    End Class
    Private Settings As clsProfileBrailleDevicesSettings
#End Region

#End Region

    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
#Region "new/destroy/init "
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        MyNew()
    End Sub

    Private Sub MyNew()

        Try
            m_AppManager = New AppManager(Me)
            ' Any exception anywhere in this Try is swallowed, so the remaining setup steps are
            ' skipped without notice.
            m_FormReader = New FormReader(Me, False) 'no autoloadUserdata , controls and data are loaded with MyInit()

            Strings = New clsProfileBrailleDevicesStrings()
            Settings = New clsProfileBrailleDevicesSettings()
            With m_FormReader
                .LocalizeControls(C_PROFILEBRAILLEDEVICES_LANGFILE, Nothing)
                .LocalizeStrings(Strings, C_PROFILEBRAILLEDEVICES_LANGFILE, "")
                .SetDefaultButton(BT_OK)
                .SetCancelButton(BT_Cancel)
            End With
            ' The settings are read and then written straight back under the same file name,
            ' before any of the form's controls are set from them.
            FormReader.ReadUserData(Settings, "ProfileBrailleDevices.XML", "")
            FormReader.WriteUserData(Settings, "ProfileBrailleDevices.XML", "")

            ProfileBrailleDeviceContainer.Init() 'read profiles
            ' A single property form is created here, kept hidden and reused for both add and
            ' edit; MyInitAdd or MyInitEdit prepares it each time it is shown.
            objfrmProfileBrailleDevicesProperty = New frmProfileBrailleDevicesProperty()
            objfrmProfileBrailleDevicesProperty.Hide()

            CB_ExternBrailleDeviceSwitch.Checked = Settings.boBrailleDeviceSwitchOn
            FillProfileList()
            ManageButtonVisibiltyRemoveAndProperty()
            ' If the list is empty, setting index 0 throws, and SelectFirstProfileList swallows
            ' the exception, leaving nothing selected.
            SelectFirstProfileList()
            CB_ExternBrailleDeviceSwitch.Focus()

            ' init = True applies the saved device without the Bluetooth prompt and without hiding
            ' the form, since the form is only being built.
            ActualizeExtBrlDevice(True)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Delete and property are offered only while the list has entries; they are both hidden and
    ''' disabled when it is empty.
    ''' </summary>
    Private Sub ManageButtonVisibiltyRemoveAndProperty()
        If LB_profileList.Items.Count = 0 Then
            BT_profileproperty.Visible = False
            BT_profileproperty.Enabled = False
            BT_deleteprofile.Visible = False
            BT_deleteprofile.Enabled = False
        Else
            BT_profileproperty.Visible = True
            BT_profileproperty.Enabled = True
            BT_deleteprofile.Visible = True
            BT_deleteprofile.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Returns the list position whose profile has the given ID. If no entry matches, the loop ends
    ''' and the function returns Integer's default of 0, so the caller falls back to the first
    ''' entry.
    ''' </summary>
    Private Function GetItemIndexByProfileID(ByVal ProfileID As Integer) As Integer
        Dim i As Integer

        Try
            For i = 0 To LB_profileList.Items.Count - 1
                If CType(LB_ProfileList.Items(i), ProfileBrailleDevice).ID = ProfileID Then
                    Return i
                End If
            Next
        Catch ex As Exception
            Return 0
        End Try
    End Function
    Private Sub SelectFirstProfileList()
        Try
            LB_ProfileList.SelectedIndex = 0
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' An out-of-range index makes the SelectedIndex setter throw, which falls back to the first
    ''' entry. For example, after deleting index 3 from four entries, only indices 0 to 2 remain, so
    ''' entry 0 is selected.
    ''' </summary>
    Private Sub SelectProfileList(ByVal ItemIndex As Integer)
        Try
            LB_ProfileList.SelectedIndex = ItemIndex
        Catch ex As Exception
            Call SelectFirstProfileList()
        End Try
    End Sub
    Private Sub SelectProfileListByPofileID(ByVal ProfileID As Integer)
        Dim i As Integer

        Try
            ' A negative ID, such as the -1 stored when nothing was chosen, skips the search.
            If ProfileID < 0 Then
                Call SelectFirstProfileList()
                Exit Sub
            End If

            For i = 0 To LB_profileList.Items.Count - 1
                If (CType(LB_ProfileList.Items(i), ProfileBrailleDevice).ID = ProfileID) Then
                    LB_ProfileList.SelectedIndex = i
                    Exit Sub
                End If
            Next
            ' The ID was not found in the list, for example because that profile was deleted.
            Call SelectFirstProfileList()
        Catch ex As Exception
            SelectFirstProfileList()
        End Try
    End Sub
    ''' <summary>
    ''' Rebuilds the list box from the container. Null entries and entries with ProfileInUse = False
    ''' are skipped, and each kept profile is added as a new ProfileBrailleDevice copy, so list
    ''' items are matched to container entries by ID.
    ''' </summary>
    Private Sub FillProfileList()
        Dim i As Integer
        Dim li As ProfileBrailleDevice

        Try
            Me.LB_ProfileList.Items.Clear()

            For i = 0 To ProfileBrailleDeviceContainer.aryLiProfileBrailleDevices.Count - 1
                Try
                    ' The inner Try skips only the failing entry, so one bad container item does
                    ' not stop the rest of the list.
                    li = CType(ProfileBrailleDeviceContainer.aryLiProfileBrailleDevices.Item(i), ProfileBrailleDevice)
                    If li Is Nothing OrElse li.ProfileInUse = False Then
                    Else
                        Me.LB_ProfileList.Items.Add(New ProfileBrailleDevice(li.ID, li.ProfileInUse, li.ProfileName, _
                                li.ProtocolType, li.ConnetionType, li.BluetoothAddress))
                    End If
                Catch ex As Exception
                End Try
            Next

        Catch ex As Exception
        End Try

    End Sub
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
#End Region

#Region "OnAddProfile"
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
    Private Sub BT_AddProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_AddProfile.Click
        OnAddProfile()
    End Sub
    Private Sub OnAddProfile()

        ' MyInitAdd resets the shared property form for a new profile before it is shown in front
        ' of this form.
        objfrmProfileBrailleDevicesProperty.MyInitAdd()
        objfrmProfileBrailleDevicesProperty.Show()
        objfrmProfileBrailleDevicesProperty.BringToFront()
    End Sub
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
#End Region

#Region "OnProperty"
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
    Private Sub OnProperty()

        Try
            ' With no selected item, CType yields Nothing and the call to MyInitEdit receives
            ' Nothing; any exception is swallowed and the property form is not shown.
            objfrmProfileBrailleDevicesProperty.MyInitEdit(CType(LB_ProfileList.SelectedItem, ProfileBrailleDevice))
            objfrmProfileBrailleDevicesProperty.Show()
            objfrmProfileBrailleDevicesProperty.BringToFront()
        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Raised by the property form when it closes. Only on OK is the list rebuilt and the added or
    ''' edited profile reselected by its ID; this form is brought back in either case.
    ''' </summary>
    Private Sub OnEvent_PropertySetDone(ByVal boOK As Boolean, ByVal intProfileID As Integer) _
        Handles objfrmProfileBrailleDevicesProperty.Event_Done
        If boOK Then
            FillProfileList()
            ManageButtonVisibiltyRemoveAndProperty()
            SelectProfileList(GetItemIndexByProfileID(intProfileID))
            LB_ProfileList.Focus()
        End If
        Me.Show()
        Me.BringToFront()
    End Sub
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
#End Region

#Region "OnDeleteProfile"
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
    Private Sub BT_DeleteProfile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_DeleteProfile.Click
        OnDeleteProfile()
    End Sub
    Private Sub OnDeleteProfile()
        Dim strUserMessage As String
        Dim enResult As MsgBox.enResult

        Try
            ' The index is captured now because MsgBox.Show returns before the answer comes in,
            ' and the answer is handled in MB_DeleteProfile.
            m_intIndexOfDeleteProfile = LB_profileList.SelectedIndex
            strUserMessage = Strings.txt_DeleteProfile & " " & CType(LB_ProfileList.SelectedItem, ProfileBrailleDevice).ToString() & "?"
            ' The second button is the default, and only a Yes result reaches DeleteProfile
            ' through the callback.
            enResult = MsgBox.Show(strUserMessage, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.Bt2, AddressOf MB_DeleteProfile)
        Catch ex As Exception
        End Try
    End Sub
    Private Sub MB_DeleteProfile(ByVal result As System.Windows.Forms.DialogResult)
        Select Case result
            Case DialogResult.Yes
                DeleteProfile()
        End Select
    End Sub
    Private Sub DeleteProfile()
        Try
            Dim intID As Integer
            ' Reads the ID from the list before the container changes, because FillProfileList
            ' rebuilds the list afterwards.
            intID = CType(LB_ProfileList.Items(m_intIndexOfDeleteProfile), ProfileBrailleDevice).ID
            ProfileBrailleDeviceContainer.DeleteProfileWithID(intID)
            FillProfileList()
            ManageButtonVisibiltyRemoveAndProperty()
            ' Tries to keep the cursor at the same position; if the deleted entry was the last
            ' one, SelectProfileList falls back to the first entry.
            SelectProfileList(m_intIndexOfDeleteProfile)
            LB_ProfileList.Focus()
        Catch ex As Exception
        End Try
    End Sub

    'according spec, a profile will be linked to a bluetooth device via the bluetooth address.
    'if a bluetooth device is removed from the mobile (for pairing again but maybe different pin)
    'then the profile and hence the link to the bluetooth device is invalid and has to be deleted
    Private Sub DeleteProfilesWithUnregisteredBTDevice()
        Dim i As Integer
        Dim bProfileDeleted As Boolean
        Dim li As ProfileBrailleDevice

        Try
            bProfileDeleted = False

            ' Only in-use profiles whose connection type is exactly "bluetooth" are checked; a
            ' profile whose address fails the check is passed to DeleteProfileWithID.
            For i = 0 To ProfileBrailleDeviceContainer.aryLiProfileBrailleDevices.Count - 1
                Try
                    li = CType(ProfileBrailleDeviceContainer.aryLiProfileBrailleDevices.Item(i), ProfileBrailleDevice)
                    If li Is Nothing OrElse li.ProfileInUse = False Then
                    Else
                        If Not li.ConnetionType = "bluetooth" Then
                        Else
                            If IsBTDeviceRegistered(li.BluetoothAddress) Then
                            Else
                                'device not in list -> remove link from profile
                                ProfileBrailleDeviceContainer.DeleteProfileWithID(i)
                                bProfileDeleted = True
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next

            ' The list is rebuilt only if at least one deletion happened, to avoid resetting the
            ' list box needlessly.
            If bProfileDeleted Then
                FillProfileList()
                ManageButtonVisibiltyRemoveAndProperty()
                LB_ProfileList.Focus()
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Counts a device as registered only if BluetoothEx finds it by address and it has a non-empty
    ''' PIN. A missing device, an empty PIN or any exception, such as an address that BT_ADDR cannot
    ''' parse, gives False.
    ''' </summary>
    Private Function IsBTDeviceRegistered(ByVal strBTAddress As String) As Boolean
        Try
            Dim pa As New ProntoLib.BluetoothEx.BT_ADDR(strBTAddress)
            Dim d As ProntoLib.BluetoothEx.BluetoothDevice
            d = ProntoLib.BluetoothEx.Devices.FindDeviceFromAddress(pa)
            If d Is Nothing Then
                Return False
            Else
                If d.PIN.Length > 0 Then
                    Return True
                Else
                    Return False
                    'must be paired
                End If
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
#End Region

#Region "cancel"
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
    Private Sub BT_ProfileProperty_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_ProfileProperty.Click
        OnProperty()
    End Sub

    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        Me.Hide()
    End Sub
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
#End Region

#Region "main sub OK"
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        OnOK()
    End Sub
    ''' <summary>
    ''' Saves the switch state and the selected profile ID, then applies them with init = False,
    ''' which may show the Bluetooth prompt or hide the form.
    ''' </summary>
    Private Sub OnOK()
        Try
            Settings.boBrailleDeviceSwitchOn = CB_ExternBrailleDeviceSwitch.Checked
            Try
                ' With no selected item, CType gives Nothing and reading .ID throws, so the inner
                ' Catch stores -1 for "none".
                Settings.intProfileIDSelected = CType(LB_ProfileList.SelectedItem, ProfileBrailleDevice).ID
            Catch ex As Exception
                Settings.intProfileIDSelected = -1
            End Try
            ' Runs inside the outer Try, but ActualizeExtBrlDevice below runs even if saving
            ' fails.
            FormReader.WriteUserData(Settings, "ProfileBrailleDevices.XML", "")
        Catch ex As Exception
        End Try
        ActualizeExtBrlDevice(False)

    End Sub
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
#End Region

    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
#Region "show Me "
    ''' <summary>
    ''' Called from the application menu. It reloads the checkbox from the saved settings, so
    ''' changes left by Cancel are dropped, then prunes unpaired Bluetooth profiles before
    ''' reselecting the saved profile.
    ''' </summary>
    Friend Sub ShowMe()
        Try
            CB_ExternBrailleDeviceSwitch.Checked = Settings.boBrailleDeviceSwitchOn
            DeleteProfilesWithUnregisteredBTDevice()
            ' Runs after the pruning, so if the saved profile was just removed, the first
            ' remaining entry is selected.
            SelectProfileListByPofileID(Settings.intProfileIDSelected)

        Catch ex As Exception
        End Try
        CB_ExternBrailleDeviceSwitch.Focus()
        If Me.Visible = False Then : Me.Show() : End If
        Me.BringToFront()
        MyBase.Show()
    End Sub
    '//////////////////////////////////////////////////////////////////////////////////////////
    '//////////////////////////////////////////////////////////////////////////////////////////
#End Region

    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
#Region "ActualizeExtBrlDevice"
    '////////////////////////////////////////////////////////////////////////
    '////////////////////////////////////////////////////////////////////////
    Private Sub ActualizeExtBrlDevice(ByVal init As Boolean)
        ' Becomes True when a Bluetooth prompt is pending; hiding the form is then left to
        ' MsgBoxCallback or StatusBox_Callback.
        Dim bl As Boolean = False

        Dim pbr As ProfileBrailleDevice = Nothing
        ' The container is indexed directly with the saved intProfileIDSelected value; if that
        ' lookup throws, such as for -1, pbr stays Nothing and the external device is disposed
        ' below.
        Try : pbr = CType(ProfileBrailleDeviceContainer.aryLiProfileBrailleDevices(Settings.intProfileIDSelected), ProfileBrailleDevice)
        Catch ex As Exception : pbr = Nothing : End Try

        'dispose ExtBrl if still active
        If Settings.boBrailleDeviceSwitchOn = False OrElse pbr Is Nothing Then
            Braille.DisposeExtBrailleDevice()

        Else

            With pbr
                ' The device is configured before the Bluetooth question, so it stays set even if
                ' the user answers No.
                Braille.SetExtBrailleDevice(.ProtocolType, .ConnetionType, .BluetoothAddress)

                ' The prompt appears only for a Bluetooth connection (case-insensitive) while
                ' Bluetooth is off and not during construction. For example, OK with a "Bluetooth"
                ' profile and Bluetooth stopped shows the prompt and keeps the form visible.
                If .ConnetionType.ToLower = "bluetooth" And ProntoLib.BluetoothEx.IsBluetoothRunning = False And init = False Then
                    MsgBox.Show(Strings.txt_StartBluetooth, MsgBox.enButtons.YesNo, MsgBox.enDefaultBt.Bt1, AddressOf MsgBoxCallback)
                    bl = True
                End If
            End With
        End If

        ' Without a pending prompt, OK hides the form at once; during construction (init = True)
        ' the form is never hidden here.
        If bl = False And init = False Then Me.Hide()
    End Sub
    Private Sub MsgBoxCallback(ByVal result As DialogResult)
        If result = DialogResult.Yes Then
            ' SwitchBluetooth reports back through StatusBox_Callback, which hides the form
            ' whether or not switching succeeded.
            frmBluetoothDevices.SwitchBluetooth(True, AddressOf StatusBox_Callback)
        Else
            Me.Hide()
        End If
    End Sub
    Private Sub StatusBox_Callback(ByVal success As Boolean)
        Me.Hide()
    End Sub

    '//////////////////////////////////////////////////////////////////////////
    '//////////////////////////////////////////////////////////////////////////
#End Region

#Region "On_MenuItemClick"
    ''' <summary>
    ''' Each menu click goes through ShowMe, so the list is pruned and the saved selection restored
    ''' every time the form is opened.
    ''' </summary>
    Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles m_AppManager.On_MenuItemClick
        ShowMe()
    End Sub
#End Region

#Region "Form Override Functions"
#End Region

End Class
