' Shows a dialog that creates or edits one braille device profile, made up of a name, a protocol,
' a connection type and, for Bluetooth, a paired device. The constructor localizes the controls
' and strings, fills the three lists and selects their first entries. The caller then calls
' MyInitAdd or MyInitEdit, which set m_intProfileID and reselect the lists for that profile. On OK
' the chosen display texts are turned back into lowercase stored values ("vario", "bluetooth",
' "serial"), and the resulting ProfileBrailleDevice goes to
' ProfileBrailleDeviceContainer.ChangeProfile. Both buttons raise Event_Done and hide the form
' rather than closing it.
Imports System
Imports Pronto
Imports Pronto.StandardDialogs
Imports ProntoLib

Public Class frmProfileBrailleDevicesProperty

    '******************************************************************************
    'VAR of the properties dialog
    '******************************************************************************
#Region "Strings interface"

    ''' <summary>
    ''' Holds English defaults that LocalizeStrings may replace with translations. The list items
    ''' are these same strings, so the IndexOf lookups and the Select Case comparisons further down
    ''' all match the translated text.
    ''' </summary>
    Private Class clsProfileBrailleDevicesProfileStrings

        Public txt_ListConnection_Bluetooth As String = "Bluetooth"
        Public txt_ListConnection_Serial As String = "Serial"

        Public txt_ListProtocol_Vario As String = "Vario"

        Public txt_MSG_NoRegisteredBluetoothDevices As String = "There are no registered bluetooth devices"

    End Class

#End Region
#Region "Class BrailleDevice Display"

    ''' <summary>
    ''' One entry in LB_BluetoothDevices. The list shows ToString, while OnOK and
    ''' SelectLBBluetoothDevicesByBTAddress read BTAddress.
    ''' </summary>
    Public Class clsProfileBluetoothDeviceDisplay

        Public Name, UserName, BTAddress As String

        ''' <summary>
        ''' Returns UserName when it is not empty, and Name otherwise. A Nothing UserName makes
        ''' .Length throw; the empty Catch swallows that, so Name is returned. For example, Name "A"
        ''' with UserName Nothing gives "A".
        ''' </summary>
        Public Overloads Overrides Function ToString() As String
            Try

                If UserName.Length > 0 Then
                    ToString = UserName
                    Exit Function
                End If

            Catch ex As Exception

            End Try
            ToString = Name
        End Function

        Public Sub New(ByVal NamePara As String, ByVal BTAddressPara As String, ByVal UserNamePara As String)

            Name = NamePara
            BTAddress = BTAddressPara
            UserName = UserNamePara
        End Sub

    End Class

#End Region

#Region "Dialog management"

    'Screen reader
    Private WithEvents m_FormReader As FormReader

    ''' <summary>
    ''' Set True by MyInitEdit and False by MyInitAdd.
    ''' </summary>
    Private m_boEditInit As Boolean = False

    ''' <summary>
    ''' Written into the saved profile and reported by Event_Done on OK. It comes from
    ''' GetFirstFreeProfileID in add mode, or from the edited profile.
    ''' </summary>
    Private m_intProfileID As Integer = 0

#End Region
#Region "New and initialization"

    ''' <summary>
    ''' Must exist before InitLBProtocolType and InitLBConnectionType run, because they add its
    ''' fields as list items.
    ''' </summary>
    Private Strings As clsProfileBrailleDevicesProfileStrings

    Public Sub New()

        'Call designer's generated procedure 
        InitializeComponent()

        'then initialize our components
        MyNew()

    End Sub

    Private Sub MyNew()

        'init screen reader for this control
        m_FormReader = New FormReader(Me, False)

        'init strings and translate them
        Strings = New clsProfileBrailleDevicesProfileStrings
        With m_FormReader
            ' Localizing comes before the lists are filled, so the items are added with the
            ' translated text.
            .LocalizeControls("PROFILEBRAILLEDEVICES_LANG.XML", Nothing)
            .LocalizeStrings(Strings, "PROFILEBRAILLEDEVICES_LANG.XML", "")

            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With

        'init listbox
        InitLBProtocolType()

        ' Bluetooth is added first, so selecting index 0 later selects Bluetooth. The
        ' SelectedIndexChanged handler then shows the device list.
        InitLBConnectionType()

        FillBTDeviceList()

        SelectFirstLBProtocolType()

        SelectFirstLBConnectionType()

        SelectFirstLBBluetoothDevices()

        TB_Name.Focus()

    End Sub

    ''' <summary>
    ''' Resets the dialog for a new profile. The visibility of the device list is left to
    ''' LB_ConnectionType_SelectedIndexChanged, which fires only if the index actually changes to 0.
    ''' </summary>
    Public Sub MyInitAdd()
        Try

            m_boEditInit = False

            TB_Name.Text = ""
            m_intProfileID = ProfileBrailleDeviceContainer.GetFirstFreeProfileID()

            SelectFirstLBProtocolType()

            SelectFirstLBConnectionType()

            ' Refilling clears the list and its selection, so the first device is selected again
            ' afterwards.
            FillBTDeviceList()

            SelectFirstLBBluetoothDevices()

            TB_Name.Focus()

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads an existing profile into the controls. Every step sits inside one Try, so an exception
    ''' part way through leaves the remaining controls as they were.
    ''' </summary>
    Public Sub MyInitEdit(ByVal ProfileBrailleDevicePara As ProfileBrailleDevice)
        Try

            m_boEditInit = True

            m_intProfileID = ProfileBrailleDevicePara.ID

            TB_Name.Text = ProfileBrailleDevicePara.ProfileName

            SelectLBProtocolTypeByDeviceValue(ProfileBrailleDevicePara.ProtocolType)

            SelectLBConnectionTypeByDeviceValue(ProfileBrailleDevicePara.ConnetionType)

            ' The device list is refilled before the address lookup, because that lookup searches
            ' the current items.
            FillBTDeviceList()

            SelectLBBluetoothDevicesByBTAddress(ProfileBrailleDevicePara.BluetoothAddress)

            ' Visibility is set here directly because the connection index may not change, and
            ' then the handler does not fire. The comparison uses the stored lowercase value, not
            ' the displayed text.
            If ProfileBrailleDevicePara.ConnetionType = "bluetooth" Then
                ManageShowBTDeviceList(True)
            Else
                ManageShowBTDeviceList(False)
            End If

            TB_Name.Focus()

        Catch ex As Exception

        End Try
    End Sub

#End Region

#Region "Protocol"

#Region "List"

    Private Sub InitLBProtocolType()
        LB_ProtocolType.Items.Clear()
        LB_ProtocolType.Items.Add(Strings.txt_ListProtocol_Vario)

    End Sub

#End Region
    Private Sub SelectFirstLBProtocolType()
        Try

            LB_ProtocolType.SelectedIndex = 0

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Vario is the only entry, so every protocol value, known or not, selects it.
    ''' </summary>
    Private Sub SelectLBProtocolTypeByDeviceValue(ByVal ProtocolType As String)
        Try

            Dim intPos As Integer

            Select Case ProtocolType
                Case "vario"
                    intPos = LB_ProtocolType.Items.IndexOf(Strings.txt_ListProtocol_Vario)

                Case Else
                    intPos = LB_ProtocolType.Items.IndexOf(Strings.txt_ListProtocol_Vario)

            End Select

            LB_ProtocolType.SelectedIndex = intPos

        Catch ex As Exception
            Try

                LB_ProtocolType.SelectedIndex = 0

            Catch ex2 As Exception

            End Try
        End Try
    End Sub

#End Region
#Region "Connection"

#Region "List"
    Private Sub SelectFirstLBConnectionType()
        Try

            LB_ConnectionType.SelectedIndex = 0

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Maps "serial" and "bluetooth" to their entries. Any other value, including an empty string,
    ''' selects Bluetooth.
    ''' </summary>
    Private Sub SelectLBConnectionTypeByDeviceValue(ByVal ConnectionType As String)
        Try

            Dim intPos As Integer

            Select Case ConnectionType
                Case "serial"
                    intPos = LB_ConnectionType.Items.IndexOf(Strings.txt_ListConnection_Serial)

                Case "bluetooth"
                    intPos = LB_ConnectionType.Items.IndexOf(Strings.txt_ListConnection_Bluetooth)

                Case Else
                    intPos = LB_ConnectionType.Items.IndexOf(Strings.txt_ListConnection_Bluetooth)

            End Select

            LB_ConnectionType.SelectedIndex = intPos

        Catch ex As Exception
            Try

                LB_ConnectionType.SelectedIndex = 0

            Catch ex2 As Exception

            End Try
        End Try
    End Sub


#End Region

#Region "Bluetooth device list"

    Private Sub SelectFirstLBBluetoothDevices()
        Try

            LB_BluetoothDevices.SelectedIndex = 0

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Matches on an exact address string. An empty address, no match, or an exception (such as a
    ''' Nothing address or a non-device item) all fall back to the first device. For example, a
    ''' stored address that is no longer paired selects index 0.
    ''' </summary>
    Private Sub SelectLBBluetoothDevicesByBTAddress(ByVal BTAddress As String)
        Try

            If BTAddress.Length = 0 Then
                SelectFirstLBBluetoothDevices()
                Exit Sub
            End If

            For i As Integer = 0 To LB_BluetoothDevices.Items.Count - 1
                If CType(LB_BluetoothDevices.Items(i), clsProfileBluetoothDeviceDisplay).BTAddress = BTAddress Then
                    LB_BluetoothDevices.SelectedIndex = i
                    Exit Sub
                End If
            Next

            SelectFirstLBBluetoothDevices()

        Catch ex As Exception
            SelectFirstLBBluetoothDevices()
        End Try
    End Sub


#End Region

#Region "List"

    ''' <summary>
    ''' Order matters: Bluetooth at index 0 is the default that SelectFirstLBConnectionType picks.
    ''' </summary>
    Private Sub InitLBConnectionType()
        LB_ConnectionType.Items.Clear()

        LB_ConnectionType.Items.Add(Strings.txt_ListConnection_Bluetooth)
        LB_ConnectionType.Items.Add(Strings.txt_ListConnection_Serial)

    End Sub

#End Region

    ''' <summary>
    ''' Lists only devices that have a non-empty PIN, and a PIN getter that throws counts as empty.
    ''' An exception for one device skips only that device. The display name comes from the device's
    ''' "username" user data.
    ''' </summary>
    Private Sub FillBTDeviceList()

        Dim DevicePara As BluetoothEx.BluetoothDevice
        Dim strPIN As String
        Dim DeviceDisplay As clsProfileBluetoothDeviceDisplay

        Try
            LB_BluetoothDevices.Items.Clear()

            For Each DevicePara In BluetoothEx.Devices.Values
                Try

                    If Not (DevicePara Is Nothing) Then

                        Try
                            strPIN = DevicePara.PIN
                        Catch ex As Exception
                            strPIN = ""
                        End Try

                        If (strPIN.Length > 0) Then
                            DeviceDisplay = New clsProfileBluetoothDeviceDisplay(DevicePara.Name, DevicePara.Address.ToString, DevicePara.UserData("username"))
                            LB_BluetoothDevices.Items.Add(DeviceDisplay)
                        End If

                    End If

                Catch ex As Exception

                End Try

            Next

        Catch ex As Exception

        End Try

    End Sub


#Region "Managing visibilities"

    ''' <summary>
    ''' The label and the list are always shown or hidden together.
    ''' </summary>
    Private Sub ManageShowBTDeviceList(ByVal boShow As Boolean)
        If boShow Then
            LB_BluetoothDevices.Show()
            L_BluetoothDevices.Show()
        Else
            LB_BluetoothDevices.Hide()
            L_BluetoothDevices.Hide()
        End If
    End Sub

#End Region


    ''' <summary>
    ''' Turns a displayed protocol text into its stored value. Unknown text is returned unchanged.
    ''' </summary>
    Private Function GetProtocolTypeValue(ByVal strProtocolTypeShown As String) As String

        Select Case strProtocolTypeShown
            Case Strings.txt_ListProtocol_Vario
                Return "vario"

            Case Else
                Return strProtocolTypeShown
        End Select

    End Function

    ''' <summary>
    ''' Turns a displayed connection text into its stored value. Unknown text is returned unchanged.
    ''' </summary>
    Private Function GetConnectionTypeValue(ByVal strConnectionTypeShown As String) As String

        Select Case strConnectionTypeShown
            Case Strings.txt_ListConnection_Bluetooth
                Return "bluetooth"

            Case Strings.txt_ListConnection_Serial
                Return "serial"

            Case Else
                Return strConnectionTypeShown
        End Select

    End Function

#End Region
#Region "Event done"

    ''' <summary>
    ''' Raised with True and the saved profile's ID on OK, or with False and 0 on Cancel.
    ''' </summary>
    Public Event Event_Done(ByVal boOK As Boolean, ByVal intProfileID As Integer)

#End Region

#Region "Handle buttons"

    Private Sub BT_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_OK.Click

        OnOK()

    End Sub

    ''' <summary>
    ''' Builds a new profile from the controls and always marks it as in use. Both type lists need a
    ''' selection, since SelectedItem.ToString is called with no guard.
    ''' </summary>
    Private Sub OnOK()

        Dim ProfileBrailleDeviceSelectedProfile As New ProfileBrailleDevice

        ProfileBrailleDeviceSelectedProfile.ID = m_intProfileID

        ProfileBrailleDeviceSelectedProfile.ProfileName = TB_Name.Text

        ProfileBrailleDeviceSelectedProfile.ProfileInUse = True

        ProfileBrailleDeviceSelectedProfile.ConnetionType = GetConnectionTypeValue(LB_ConnectionType.SelectedItem.ToString)

        ProfileBrailleDeviceSelectedProfile.ProtocolType = GetProtocolTypeValue(LB_ProtocolType.SelectedItem.ToString)

        If ProfileBrailleDeviceSelectedProfile.ConnetionType = "bluetooth" Then
            ' With no device selected, the cast or the field read throws. If the list is empty, a
            ' message box explains why; in every failing case the method returns, so nothing is
            ' saved, no event is raised and the dialog stays open.
            Try

                ProfileBrailleDeviceSelectedProfile.BluetoothAddress = CType(LB_BluetoothDevices.SelectedItem, clsProfileBluetoothDeviceDisplay).BTAddress

            Catch ex As Exception

                If LB_BluetoothDevices.Items.Count = 0 Then
                    MsgBox.Show(Strings.txt_MSG_NoRegisteredBluetoothDevices, MsgBox.enButtons.OK, MsgBox.enDefaultBt.Bt1, AddressOf MB_NoRegisteredBluetoothDevice)
                    Exit Sub
                End If

                Exit Sub

            End Try
        Else
            ProfileBrailleDeviceSelectedProfile.BluetoothAddress = ""
        End If

        ' The profile is saved before Event_Done is raised, so handlers already see the stored
        ' profile.
        ProfileBrailleDeviceContainer.ChangeProfile(ProfileBrailleDeviceSelectedProfile)

        RaiseEvent Event_Done(True, m_intProfileID)

        Me.Hide()

    End Sub

    ''' <summary>
    ''' Runs after the message box closes and ignores its result. Focus goes back to the empty
    ''' device list.
    ''' </summary>
    Private Sub MB_NoRegisteredBluetoothDevice(ByVal result As System.Windows.Forms.DialogResult)

        LB_BluetoothDevices.Focus()

    End Sub

    Private Sub BT_Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click

        OnCancel()

    End Sub

    Private Sub OnCancel()

        RaiseEvent Event_Done(False, 0)

        Me.Hide()

    End Sub
#End Region

    ''' <summary>
    ''' Compares the displayed text with the localized Bluetooth string. When the selection is
    ''' cleared, Items(-1) throws; the Catch swallows it and the visibility stays as it was.
    ''' </summary>
    Private Sub LB_ConnectionType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LB_ConnectionType.SelectedIndexChanged
        Try

            Dim intSelIndex As Integer = LB_ConnectionType.SelectedIndex
            Dim strVal As String = CStr(LB_ConnectionType.Items(intSelIndex))
            Select Case strVal
                Case Strings.txt_ListConnection_Bluetooth
                    ManageShowBTDeviceList(True)
                Case Else
                    ManageShowBTDeviceList(False)
            End Select

        Catch ex As Exception

        End Try
    End Sub

End Class
