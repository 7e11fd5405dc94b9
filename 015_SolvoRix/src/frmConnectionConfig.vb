' Edits numbered mobile-phone connection profiles in a form opened from an application menu entry.
' A profile is loaded from a ConnectionConfigData store into structConnectinProfileShown, pushed
' into the controls by SetFormComponentsData, read back by GetFormComponentsData, and written on
' OK or on reset to defaults. Each setting has a Fill routine that builds its list once on first
' Load, a Set routine that turns a stored value into a list index, and a Get routine that turns
' the selection back into a value, so list order and mapping order must stay in step. The chosen
' port decides whether the serial settings or the Bluetooth device and channel controls are shown.
' Before the form is shown, Bluetooth profiles whose device is not found with a PIN have their
' name and address cleared in storage.
Imports Pronto
Imports ProntoLib

Public Class frmConnectionConfig

  ''' <summary>
  ''' List item for LB_RegisteredBluetoothDevice that carries the device address with its display
  ''' texts; GetRegisteredBluetoothDeviceAddress casts the selected item back to this class to read
  ''' BTAddress.
  ''' </summary>
  Public Class clsPhoneProfileBluetoothDeviceDisplay
    Public Name As String
    Public UserName As String
    Public BTAddress As String
    Public Sub New(ByVal NamePara As String, ByVal BTAddressPara As String, ByVal UserNamePara As String)
      Name = NamePara
      BTAddress = BTAddressPara
      UserName = UserNamePara
    End Sub
    ''' <summary>
    ''' The ListBox shows this text, so a non-empty user name wins over the device name; if UserName
    ''' is Nothing, the exception from Length is swallowed and Name is shown.
    ''' </summary>
    Public Overrides Function ToString() As String
      Try
        If UserName.Length > 0 Then Return UserName
      Catch ex As Exception
      End Try
      Return Name
    End Function
  End Class

  ''' <summary>
  ''' Display texts for lists and messages; the literal values are the fallbacks, and the instance
  ''' is handed to LocalizeStrings, so list entries and the Get mappings compare against whatever
  ''' text ends up here.
  ''' </summary>
  Private Class PhoneConnectionConfig_Strings
    Public SMSMODE_PDU7BIT As String = "PDU 7 Bit"
    Public SMSMODE_PDU8BIT As String = "PDU 8 Bit"
    Public SMSMODE_PDUUNICODE As String = "PDU UNICODE"

    Public PARITIES_NOPARITY As String = "NOPARITY"
    Public PARITIES_ODDPARITY As String = "ODDPARITY"
    Public PARITIES_EVENPARITY As String = "EVENPARITY"
    Public PARITIES_MARKPARITY As String = "MARKPARITY"
    Public PARITIES_SPACEPARITY As String = "SPACEPARITY"

    Public PHONEMODEL_0 As String = "default"
    Public PHONEMODEL_1 As String = "NOKIA 6310 i"
    Public PHONEMODEL_2 As String = "SIEMENS S 55"

    Public strConfigPort_BLUETOOTH As String = "Bluetooth"
    Public strConfigPort_SERIAL As String = "RS232"

    Public txt_ChannelChoice_Automatic As String = "automatic"
    Public txt_ChannelChoice_Manual As String = "manual"

    Public txt_Unregistered_Bluetooth_Device As String = "unregistered Bluetooth device"
    Public txt_ProfileNotSaved As String = "error profile not saved"
  End Class
  ''' <summary>
  ''' Must be created before the Fill and Get routines run, because they all read their texts from
  ''' it.
  ''' </summary>
  Private str As PhoneConnectionConfig_Strings


  ''' <summary>
  ''' Store used for loading and writing profiles; shared with clsPhoneGlobal when that already
  ''' holds one.
  ''' </summary>
  Private objConnectionConfigData As ConnectionConfigData

  ''' <summary>
  ''' Makes the Fill routines run only on the first Load, so a later Load does not add duplicate
  ''' list entries.
  ''' </summary>
  Private boInitForm As Boolean = False
  ''' <summary>
  ''' True while SetFormComponentsData fills the controls; ProfileNrListBox_SelectedIndexChanged
  ''' returns at once while it is set, so a selection change during filling does not reload a
  ''' profile over the one being shown.
  ''' </summary>
  Private boFunctionSetFormComponentsData_Run As Boolean = False
  ''' <summary>
  ''' 1-based profile number last loaded into the form.
  ''' </summary>
  Private intProfileNrShownLast As Integer = 1
  ''' <summary>
  ''' Working copy of the shown profile: filled by LoadConnectionProfile, edited through Get/Set,
  ''' and the value written on OK or reset.
  ''' </summary>
  Private structConnectinProfileShown As ConnectionConfigData.CONNECTIONPROFILE_STRUCT
  Private boStatusDlgActivate As Boolean = False
  Private boSpeakProfileName As Boolean = True

  ''' <summary>
  ''' Key passed to a device's UserData to get the user name shown in the device list.
  ''' </summary>
  Public Const C_LOCAL_BLUETOOTH_XML_KEY_USERNAME As String = "username"

  ''' <summary>
  ''' The profile and GPRS entries go under the folder only when their localized XML files exist, so
  ''' the folder can end up with no sub-items.
  ''' </summary>
  Private Sub CommonNew()
    MI_MobilePhoneFolder = New System.Windows.Forms.MenuItem
    MI_MiobilePhoneProfile = New System.Windows.Forms.MenuItem
    MI_GPRS = New System.Windows.Forms.MenuItem

    MI_MobilePhoneFolder.Text = "mobile phone>"
    MI_MiobilePhoneProfile.Text = "mobile phone profiles..."
    MI_GPRS.Text = "GPRS..."

    If System.IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) + "\Phone.XML") Then
      MI_MobilePhoneFolder.MenuItems.Add(MI_MiobilePhoneProfile)
    End If
    If System.IO.File.Exists(Pronto.Strings.Pathes.Localize(-1) + "\GPRS_LANG.XML") Then
      MI_MobilePhoneFolder.MenuItems.Add(MI_GPRS)
    End If
  End Sub

  ''' <summary>
  ''' Shared dispatcher for the menu items created in CommonNew; the GPRS entry does nothing while
  ''' ProntoMobilePhoneMenu.TheGPRS is Nothing.
  ''' </summary>
  Private Sub Common_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem)
    If mi Is MI_MiobilePhoneProfile Then
      ShowMe()
    ElseIf mi Is MI_GPRS Then
      If ProntoMobilePhoneMenu.TheGPRS IsNot Nothing Then
        ProntoMobilePhoneMenu.TheGPRS.ShowMeOnMenu()
      End If
    End If
  End Sub

  Public Sub New()

    'This call is required by the Windows Form Designer.

    InitializeComponent()
    ' Add any initialization after the InitializeComponent() call
    MyNew()
  End Sub

  ''' <summary>
  ''' Order matters here: the menu items must exist before AppManager registers the folder, and str
  ''' must exist before LocalizeStrings receives it.
  ''' </summary>
  Private Sub MyNew()
    CommonNew()

    AddHandler Me.Deactivate, AddressOf Me.OnMyDeactivate

    ' Reuse the globally held store so this form and other users see the same profile data; fall
    ' back to a private store otherwise.
    objConnectionConfigData = clsPhoneGlobal.objConnectionConfigData
    If objConnectionConfigData Is Nothing Then
      objConnectionConfigData = New ConnectionConfigData
    End If


    str = New PhoneConnectionConfig_Strings
    AppManager = New Pronto.AppManager(Me)

    ' Registers the folder in the applications section of the host menu; 1000 is the position
    ' value passed to AppManager.
    AppManager.AddMenuItem(MI_MobilePhoneFolder, Pronto.AppManager.MenuSection.ApplicationsSection, 1000)


    ' -----------------------------------------------------------
    ' -- If using localized strings it is done now...
    ' -----------------------------------------------------------
    FormReader = New Pronto.FormReader(Me, False)
    With FormReader
      .LocalizeControls("PhoneConnectionConfig.XML", Nothing)
      .LocalizeStrings(str, "PhoneConnectionConfig.XML", "")
      .SetDefaultButton(ButtonOK)
      .SetCancelButton(ButtonCancel)
    End With


    ' Channel and Bluetooth device controls start hidden; PortListBox_SelectedIndexChanged and
    ' ManageChannelControlShown show them once a Bluetooth port is selected.
    L_ChannelChoice.Hide()
    LB_ChannelChoice.Hide()
    ChannelLabel.Hide()
    ChannelTextBox.Hide()
    LB_RegisteredBluetoothDevice.Hide()
    L_RegisteredBluetoothDevice.Hide()
  End Sub

  ''' <summary>
  ''' Clears stale Bluetooth profiles before showing, so the form never opens on a profile whose
  ''' device has no PIN; any failure there is ignored and the form still shows.
  ''' </summary>
  Private Sub ShowMe()
    Try
      CheckUnregisteredBluetoothDevicesInProfiles(structConnectinProfileShown)
    Catch ex As Exception
    End Try

    If Not Me.Visible Then Me.Show()

    Me.BringToFront()

    ProfileNrListBox.Focus()
  End Sub

  ''' <summary>
  ''' Lists are filled before OnCancelReset because SetFormComponentsData selects indices inside
  ''' them; any exception here is swallowed and leaves the form partly set.
  ''' </summary>
  Private Sub frmConnectionConfig_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Try
      If Not boInitForm Then
        boInitForm = True

        FillProfileNrList()
        FillPhoneModelList()
        FillBaudrateList()
        FillParitiesList()
        FillStopBits()
        FillPortList()
        FillChannelChoiceList()
        FillSMSModeList()
      End If
      OnCancelReset()
      ProfileNrListBox.Focus()
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Reloads the stored profile, dropping unsaved edits; Cancel and every Load go through here.
  ''' </summary>
  Private Sub OnCancelReset()
    intProfileNrShownLast = objConnectionConfigData.ProfileNrShown
    objConnectionConfigData.Reset_ConnectionProfileData(structConnectinProfileShown)
    objConnectionConfigData.LoadConnectionProfile(intProfileNrShownLast, structConnectinProfileShown)

    ' Turns the 1-based profile number into a list index: profile 3 gives index 2, 0 or less gives
    ' 0, and a number beyond the list length also gives 0.
    Dim intProfileNrPara As Integer = structConnectinProfileShown.intProfileNr
    If intProfileNrPara > 0 Then
      intProfileNrPara -= 1
    Else
      intProfileNrPara = 0
    End If
    If intProfileNrPara >= ProfileNrListBox.Items.Count Then
      intProfileNrPara = 0
    End If
    ' When the index changes, this raises ProfileNrListBox_SelectedIndexChanged, which loads the
    ' same profile again; SetFormComponentsData then runs in any case.
    ProfileNrListBox.SelectedIndex = intProfileNrPara

    SetFormComponentsData()
  End Sub

  ''' <summary>
  ''' Copies the controls into structConnectinProfileShown; the whole body sits in one Try, so an
  ''' exception midway keeps the fields already read and leaves the later ones as they were.
  ''' </summary>
  Private Sub GetFormComponentsData()
    Try
      ' Index back to 1-based number: index 2 gives profile 3, no selection (-1) gives profile 1,
      ' and a number above C_CONNECTIONPROFILE_MAX becomes 0.
      Dim intProfileNrPara As Integer = ProfileNrListBox.SelectedIndex
      If intProfileNrPara < 0 Then intProfileNrPara = 0
      intProfileNrPara += 1
      If intProfileNrPara > ConnectionConfigData.C_CONNECTIONPROFILE_MAX Then intProfileNrPara = 0
      structConnectinProfileShown.intProfileNr = intProfileNrPara
      structConnectinProfileShown.strProfileName = ProfileNameTextBox.Text
      ' The model list has three entries, so an index outside 0..2 is stored as model 0.
      intProfileNrPara = ModelListBox.SelectedIndex
      If intProfileNrPara < 0 Then intProfileNrPara = 0
      If intProfileNrPara >= 3 Then intProfileNrPara = 0
      structConnectinProfileShown.enPhoneModel = CType(intProfileNrPara, ConnectionConfigData.PhoneModel)
      GetSMSModeList(structConnectinProfileShown)
      GetPortList(structConnectinProfileShown)
      GetChannelChoiceList(structConnectinProfileShown)
      ' Empty or non-numeric text keeps the earlier channel or data bits, and the later steps still
      ' take the BT address, parity, stop bits and baud rate.
      If Integer.TryParse(ChannelTextBox.Text, intProfileNrPara) Then structConnectinProfileShown.intChannel = intProfileNrPara
      GetRegisteredBluetoothDeviceAddress(structConnectinProfileShown)
      If Integer.TryParse(DatabitsTextBox.Text, intProfileNrPara) Then structConnectinProfileShown.intDataBits = intProfileNrPara
      GetParitiesList(structConnectinProfileShown)
      GetStopBits(structConnectinProfileShown)
      GetBaudrate(structConnectinProfileShown)
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Pushes structConnectinProfileShown into the controls. Setting the port raises
  ''' PortListBox_SelectedIndexChanged, which shows or hides controls using the channel choice still
  ''' selected at that moment; SetChannelChoiceList then settles the channel box through its own
  ''' change event.
  ''' </summary>
  Private Sub SetFormComponentsData()
    Try
      boFunctionSetFormComponentsData_Run = True
      ProfileNameTextBox.Text = structConnectinProfileShown.strProfileName
      ModelListBox.SelectedIndex = structConnectinProfileShown.enPhoneModel

      SetSMSModeList(structConnectinProfileShown)
      SetPortList(structConnectinProfileShown.strPhonePort)
      SetChannelChoiceList(structConnectinProfileShown.strChannelChoice)
      ChannelTextBox.Text = structConnectinProfileShown.intChannel.ToString
      FillAndSet__RegisteredBluetoothDevice(structConnectinProfileShown)

      DatabitsTextBox.Text = structConnectinProfileShown.intDataBits.ToString
      SetParitiesList(structConnectinProfileShown)
      SetStopBits(structConnectinProfileShown)
      SetBaudrate(structConnectinProfileShown)
      boFunctionSetFormComponentsData_Run = False
    Catch ex As Exception
      ' The flag is also cleared on failure so the profile list does not stay blocked.
      boFunctionSetFormComponentsData_Run = False
    End Try
  End Sub

  ''' <summary>
  ''' Maps an SMS coding mode to its display text; an unmapped value gives an empty string.
  ''' </summary>
  Public Function GetStringSMSMode(ByVal enSMSCodeMode As ConnectionConfigData.enSMSCODEMODUS) As String
    Try
      Select Case enSMSCodeMode
        Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_7BIT
          Return str.SMSMODE_PDU7BIT
        Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_8BIT
          Return str.SMSMODE_PDU8BIT
        Case ConnectionConfigData.enSMSCODEMODUS.EN_SMSCODEMODUS_PDU_UNICODE
          Return str.SMSMODE_PDUUNICODE
        Case Else
          Return ""
      End Select
    Catch ex As Exception
      Return ""
    End Try
  End Function

  ''' <summary>
  ''' Entries are "1" to C_CONNECTIONPROFILE_MAX, so list index + 1 is the profile number.
  ''' </summary>
  Private Sub FillProfileNrList()
    For Nr As Integer = 1 To ConnectionConfigData.C_CONNECTIONPROFILE_MAX
      ProfileNrListBox.Items.Add(Nr.ToString)
    Next
  End Sub

  Private Sub FillPhoneModelList()
    ModelListBox.Items.Add(str.PHONEMODEL_0)
    ModelListBox.Items.Add(str.PHONEMODEL_1)
    ModelListBox.Items.Add(str.PHONEMODEL_2)
  End Sub

  ''' <summary>
  ''' Order must match the index cases in GetBaudrate and SetBaudrate.
  ''' </summary>
  Private Sub FillBaudrateList()
    BaudrateListBox.Items.Add("9600")
    BaudrateListBox.Items.Add("14400")
    BaudrateListBox.Items.Add("19200")
    BaudrateListBox.Items.Add("38400")
    BaudrateListBox.Items.Add("56000")
    BaudrateListBox.Items.Add("57600")
    BaudrateListBox.Items.Add("115200")
    BaudrateListBox.Items.Add("128000")
    BaudrateListBox.Items.Add("256000")
  End Sub

  ''' <summary>
  ''' Order must match GetParitiesList, and SetParitiesList uses the Paritie value directly as the
  ''' index.
  ''' </summary>
  Private Sub FillParitiesList()
    ParityListBox.Items.Add(str.PARITIES_NOPARITY)
    ParityListBox.Items.Add(str.PARITIES_ODDPARITY)
    ParityListBox.Items.Add(str.PARITIES_EVENPARITY)
    ParityListBox.Items.Add(str.PARITIES_MARKPARITY)
    ParityListBox.Items.Add(str.PARITIES_SPACEPARITY)
  End Sub

  Private Sub FillSMSModeList()
    SMSModeListBox.Items.Add(str.SMSMODE_PDU7BIT)
    SMSModeListBox.Items.Add(str.SMSMODE_PDU8BIT)
    SMSModeListBox.Items.Add(str.SMSMODE_PDUUNICODE)
  End Sub

  ''' <summary>
  ''' Order must match GetStopBits, and SetStopBits uses the StopBit value directly as the index.
  ''' </summary>
  Private Sub FillStopBits()
    StopbitsListBox.Items.Add("1")
    StopbitsListBox.Items.Add("1.5")
    StopbitsListBox.Items.Add("2")
  End Sub

  ''' <summary>
  ''' Bluetooth is index 0, which SetPortList also uses for unknown port values.
  ''' </summary>
  Private Sub FillPortList()
    PortListBox.Items.Add(str.strConfigPort_BLUETOOTH)
    PortListBox.Items.Add(str.strConfigPort_SERIAL)
  End Sub

  Private Sub FillChannelChoiceList()
    LB_ChannelChoice.Items.Add(str.txt_ChannelChoice_Automatic)
    LB_ChannelChoice.Items.Add(str.txt_ChannelChoice_Manual)
  End Sub

  ''' <summary>
  ''' Stores the list index 0..2 as the SMS coding number; no selection gives 0.
  ''' </summary>
  Private Sub GetSMSModeList(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Try
      Select Case SMSModeListBox.SelectedIndex
        Case 0
          structConnectinProfilePara.intSMSCodeModus = 0
        Case 1
          structConnectinProfilePara.intSMSCodeModus = 1
        Case 2
          structConnectinProfilePara.intSMSCodeModus = 2
        Case Else
          structConnectinProfilePara.intSMSCodeModus = 0
      End Select
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' The stored number is used as the index; an out-of-range value makes the ListBox throw and
  ''' selection falls back to the first mode.
  ''' </summary>
  Private Sub SetSMSModeList(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Try
      SMSModeListBox.SelectedIndex = structConnectinProfilePara.intSMSCodeModus
    Catch ex As Exception
      Try
        SMSModeListBox.SelectedIndex = 0
      Catch lex As Exception
      End Try
    End Try
  End Sub

  ''' <summary>
  ''' No selection or an unexpected index is stored as no parity.
  ''' </summary>
  Private Sub GetParitiesList(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Try
      Select Case ParityListBox.SelectedIndex
        Case 0
          structConnectinProfilePara.enParities = ConnectionConfigData.Paritie.NOPARITY
        Case 1
          structConnectinProfilePara.enParities = ConnectionConfigData.Paritie.ODDPARITY
        Case 2
          structConnectinProfilePara.enParities = ConnectionConfigData.Paritie.EVENPARITY
        Case 3
          structConnectinProfilePara.enParities = ConnectionConfigData.Paritie.MARKPARITY
        Case 4
          structConnectinProfilePara.enParities = ConnectionConfigData.Paritie.SPACEPARITY
        Case Else
          structConnectinProfilePara.enParities = ConnectionConfigData.Paritie.NOPARITY
      End Select
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' An out-of-range value throws and is swallowed, leaving the previous selection in place.
  ''' </summary>
  Private Sub SetParitiesList(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Try
      ParityListBox.SelectedIndex = structConnectinProfilePara.enParities
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' No selection is stored as one stop bit.
  ''' </summary>
  Private Sub GetStopBits(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Try
      Select Case StopbitsListBox.SelectedIndex
        Case 0
          structConnectinProfilePara.enStopBits = ConnectionConfigData.StopBit.ONESTOPBIT
        Case 1
          structConnectinProfilePara.enStopBits = ConnectionConfigData.StopBit.ONE5STOPBIT
        Case 2
          structConnectinProfilePara.enStopBits = ConnectionConfigData.StopBit.TWOSTOPBIT
        Case Else
          structConnectinProfilePara.enStopBits = ConnectionConfigData.StopBit.ONESTOPBIT
      End Select
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' As with parity, an out-of-range value leaves the earlier selection.
  ''' </summary>
  Private Sub SetStopBits(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Try
      StopbitsListBox.SelectedIndex = structConnectinProfilePara.enStopBits
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Index to rate, e.g. index 5 gives 57600; no selection gives 9600.
  ''' </summary>
  Private Sub GetBaudrate(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Try
      Select Case BaudrateListBox.SelectedIndex
        Case 0
          structConnectinProfilePara.intBaudrate = 9600
        Case 1
          structConnectinProfilePara.intBaudrate = 14400
        Case 2
          structConnectinProfilePara.intBaudrate = 19200
        Case 3
          structConnectinProfilePara.intBaudrate = 38400
        Case 4
          structConnectinProfilePara.intBaudrate = 56000
        Case 5
          structConnectinProfilePara.intBaudrate = 57600
        Case 6
          structConnectinProfilePara.intBaudrate = 115200
        Case 7
          structConnectinProfilePara.intBaudrate = 128000
        Case 8
          structConnectinProfilePara.intBaudrate = 256000
        Case Else
          structConnectinProfilePara.intBaudrate = 9600
      End Select
    Catch ex As Exception
      structConnectinProfilePara.intBaudrate = 9600
    End Try
  End Sub

  ''' <summary>
  ''' Rate to index; a rate not in the list, e.g. 4800, selects index 0, so a later OK stores 9600.
  ''' </summary>
  Private Sub SetBaudrate(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Select Case structConnectinProfilePara.intBaudrate
      Case 9600
        BaudrateListBox.SelectedIndex = 0
      Case 14400
        BaudrateListBox.SelectedIndex = 1
      Case 19200
        BaudrateListBox.SelectedIndex = 2
      Case 38400
        BaudrateListBox.SelectedIndex = 3
      Case 56000
        BaudrateListBox.SelectedIndex = 4
      Case 57600
        BaudrateListBox.SelectedIndex = 5
      Case 115200
        BaudrateListBox.SelectedIndex = 6
      Case 128000
        BaudrateListBox.SelectedIndex = 7
      Case 256000
        BaudrateListBox.SelectedIndex = 8
      Case Else
        BaudrateListBox.SelectedIndex = 0
    End Select
  End Sub

  ''' <summary>
  ''' No selection stores an empty address; the placeholder entry for an unregistered device carries
  ''' the stored address, so choosing it keeps that address.
  ''' </summary>
  Private Sub GetRegisteredBluetoothDeviceAddress(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Try
      If LB_RegisteredBluetoothDevice.SelectedIndex < 0 Then
        structConnectinProfilePara.strBTAddress = ""
      Else
        structConnectinProfilePara.strBTAddress = (CType(LB_RegisteredBluetoothDevice.SelectedItem, clsPhoneProfileBluetoothDeviceDisplay)).BTAddress
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Adds and selects a placeholder that keeps the profile's address; its UserName is the localized
  ''' text, so ToString shows that text instead of the constant name.
  ''' </summary>
  Private Sub FillAndSet__UnregisteredBluetoothDeviceEntry(ByVal strBTAddress As String)
    Dim ProfileDeviceDisplay As New clsPhoneProfileBluetoothDeviceDisplay(C_UNREGISTERED_BLUETOOTH_DEVICE, strBTAddress, str.txt_Unregistered_Bluetooth_Device)
    Dim intIndexPara As Integer = LB_RegisteredBluetoothDevice.Items.Add(ProfileDeviceDisplay)
    LB_RegisteredBluetoothDevice.SelectedIndex = intIndexPara
  End Sub

  ''' <summary>
  ''' Rebuilds the device list from the devices known to BluetoothEx, listing only those with a
  ''' non-empty PIN, and selects the one whose address matches the profile; with no match it selects
  ''' the first entry.
  ''' </summary>
  Private Sub FillAndSet__RegisteredBluetoothDevice(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Dim boAddressFound As Boolean = False
    Dim intSelectedIndex As Integer = 0
    Dim intIndex As Integer = 0
    Try
      LB_RegisteredBluetoothDevice.Items.Clear()
      For Each objPronto_BluetoothDevice As ProntoLib.BluetoothEx.BluetoothDevice In ProntoLib.BluetoothEx.Devices.Values
        If Not (objPronto_BluetoothDevice Is Nothing) Then
          Dim strPin As String
          ' A PIN read that throws counts as no PIN, so that device is left out of the list.
          Try
            strPin = objPronto_BluetoothDevice.PIN
          Catch ex As Exception
            strPin = ""
          End Try
          If strPin.Length > 0 Then
            Dim ProfileDeviceDisplay As New clsPhoneProfileBluetoothDeviceDisplay(objPronto_BluetoothDevice.Name, objPronto_BluetoothDevice.Address.ToString, objPronto_BluetoothDevice.UserData(C_LOCAL_BLUETOOTH_XML_KEY_USERNAME))
            intIndex = LB_RegisteredBluetoothDevice.Items.Add(ProfileDeviceDisplay)
            If structConnectinProfilePara.strBTAddress <> "" Then
              If objPronto_BluetoothDevice.Address.ToString = structConnectinProfilePara.strBTAddress Then
                intSelectedIndex = intIndex
                boAddressFound = True
              End If
            End If
          End If
        End If
      Next
      ' When the profile has an address that is not among the listed devices, a placeholder is
      ' added and selected instead; when the list is empty nothing is added or selected, even if
      ' an address is stored.
      If LB_RegisteredBluetoothDevice.Items.Count > 0 Then
        If structConnectinProfilePara.strBTAddress <> "" AndAlso Not boAddressFound Then
          FillAndSet__UnregisteredBluetoothDeviceEntry(structConnectinProfilePara.strBTAddress)
          Exit Sub
        End If
        LB_RegisteredBluetoothDevice.SelectedIndex = intSelectedIndex
      End If
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Walks every profile number and, for a Bluetooth profile whose address is not registered,
  ''' blanks its name and address and writes it back; a failure on one profile is swallowed and the
  ''' loop moves on.
  ''' </summary>
  Private Sub CheckUnregisteredBluetoothDevicesInProfiles(ByRef structConnectinProfileShown As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Dim structConnectinProfilePara As New ConnectionConfigData.CONNECTIONPROFILE_STRUCT
    Try
      Try
        ' Seeds the working variable from the shown profile before LoadConnectionProfile fills it
        ' for each number.
        structConnectinProfilePara = structConnectinProfileShown
      Catch ex As Exception
      End Try
      For Nr As Integer = 1 To ConnectionConfigData.C_CONNECTIONPROFILE_MAX
        Try
          objConnectionConfigData.LoadConnectionProfile(Nr, structConnectinProfilePara)
          ' Compares with the fixed stored value written by Get_PortListSelectedItem, not the
          ' localized display text.
          If structConnectinProfilePara.strPhonePort = "Bluetooth" Then
            If Not IsBTDeviceRegistered(structConnectinProfilePara.strBTAddress) Then
              structConnectinProfilePara.strProfileName = ""
              structConnectinProfilePara.strBTAddress = ""
              objConnectionConfigData.WriteConnectionProfile(structConnectinProfilePara)
              ' If the cleared profile is the one on screen, the shown copy is blanked too and the
              ' controls refreshed, so an OK does not write the old address back.
              If structConnectinProfilePara.intProfileNr = structConnectinProfileShown.intProfileNr Then
                structConnectinProfileShown.strProfileName = ""
                structConnectinProfileShown.strBTAddress = ""
                SetFormComponentsData()
              End If
            End If
          End If
        Catch ex As Exception
        End Try
      Next
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Registered means found by address with a non-empty PIN; any exception, including one from
  ''' building the address, gives False.
  ''' </summary>
  Private Function IsBTDeviceRegistered(ByVal strBTAddress As String) As Boolean
    Try
      Dim objBT_ADDR As New ProntoLib.BluetoothEx.BT_ADDR(strBTAddress)
      Dim objPronto_BluetoothDevice As ProntoLib.BluetoothEx.BluetoothDevice = ProntoLib.BluetoothEx.Devices.FindDeviceFromAddress(objBT_ADDR)
      If objPronto_BluetoothDevice Is Nothing Then Return False
      If objPronto_BluetoothDevice.PIN.Length > 0 Then
        Return True
      Else
        Return False
      End If
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Maps the stored port value to a list index; any other value selects Bluetooth.
  ''' </summary>
  Private Sub SetPortList(ByVal strPhonePortPara As String)
    Select Case strPhonePortPara
      Case "Bluetooth"
        PortListBox.SelectedIndex = 0
      Case "Serial"
        PortListBox.SelectedIndex = 1
      Case Else
        PortListBox.SelectedIndex = 0
    End Select
  End Sub

  Private Sub GetPortList(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Get_PortListSelectedItem(structConnectinProfilePara.strPhonePort)
  End Sub

  ''' <summary>
  ''' Turns the localized display text back into the fixed value "Bluetooth" or "Serial"; a
  ''' selection matching neither leaves the ByRef value unchanged, and an exception sets Bluetooth.
  ''' </summary>
  Private Sub Get_PortListSelectedItem(ByRef strPortPara As String)
    Try
      Dim strSelectItem As String = PortListBox.SelectedItem
      Select Case strSelectItem
        Case str.strConfigPort_BLUETOOTH
          strPortPara = "Bluetooth"
        Case str.strConfigPort_SERIAL
          strPortPara = "Serial"
      End Select
    Catch ex As Exception
      strPortPara = "Bluetooth"
    End Try
  End Sub

  ''' <summary>
  ''' Maps the stored choice to an index; any other value selects automatic.
  ''' </summary>
  Private Sub SetChannelChoiceList(ByVal strChannelChoicePara As String)
    Select Case strChannelChoicePara
      Case "automatic"
        LB_ChannelChoice.SelectedIndex = 0
      Case "manual"
        LB_ChannelChoice.SelectedIndex = 1
      Case Else
        LB_ChannelChoice.SelectedIndex = 0
    End Select
  End Sub

  Private Sub GetChannelChoiceList(ByRef structConnectinProfilePara As ConnectionConfigData.CONNECTIONPROFILE_STRUCT)
    Get_ChannelChoiceListSelectedItem(structConnectinProfilePara.strChannelChoice)
  End Sub

  ''' <summary>
  ''' Like Get_PortListSelectedItem, converts the localized text to a fixed value and leaves the
  ''' argument unchanged when nothing matches.
  ''' </summary>
  Private Sub Get_ChannelChoiceListSelectedItem(ByRef strChannelChoicePara As String)
    Try
      Dim strSelectItem As String = LB_ChannelChoice.SelectedItem
      Select Case strSelectItem
        Case str.txt_ChannelChoice_Automatic
          strChannelChoicePara = "automatic"
        Case str.txt_ChannelChoice_Manual
          strChannelChoicePara = "manual"
      End Select
    Catch ex As Exception
      strChannelChoicePara = "automatic"
    End Try
  End Sub

  Private Sub ButtonOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonOK.Click
    On_OK()
  End Sub

  Private Sub ButtonCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonCancel.Click
    On_Cancel()
  End Sub

  Private Sub PhoneFoundButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
  End Sub

  ''' <summary>
  ''' Writes the form contents; on success the form hides.
  ''' </summary>
  Private Sub On_OK()
    GetFormComponentsData()
    Try
      objConnectionConfigData.WriteConnectionProfile(structConnectinProfileShown)
    Catch ex As Exception
      ' A failed write keeps the form and its edits open.
      Pronto.StandardDialogs.MsgBox.Show(str.txt_ProfileNotSaved)
      Exit Sub
    End Try
    Me.Hide()
  End Sub

  ''' <summary>
  ''' Discards edits by reloading the stored profile before hiding, so the next show starts from
  ''' saved data.
  ''' </summary>
  Private Sub On_Cancel()
    OnCancelReset()
    ProfileNrListBox.Focus()
    Me.Hide()
  End Sub

  ''' <summary>
  ''' Resets to defaults and saves at once without OK; the Set-then-Get round trip makes the written
  ''' profile match what the controls can hold.
  ''' </summary>
  Private Sub On_ResetValues()
    ResetValues()
    SetFormComponentsData()
    GetFormComponentsData()
    Try
      objConnectionConfigData.WriteConnectionProfile(structConnectinProfileShown)
    Catch ex As Exception
      Pronto.StandardDialogs.MsgBox.Show(str.txt_ProfileNotSaved)
    End Try
  End Sub

  ''' <summary>
  ''' Defaults: SMS mode 0, 9600 baud, 8 data bits, one stop bit, no parity, channel 1 and no
  ''' Bluetooth address; name, port and model stay as they are.
  ''' </summary>
  Private Sub ResetValues()
    structConnectinProfileShown.intSMSCodeModus = 0
    structConnectinProfileShown.intBaudrate = 9600
    structConnectinProfileShown.intDataBits = CType("8", Integer)
    structConnectinProfileShown.enStopBits = ConnectionConfigData.StopBit.ONESTOPBIT
    structConnectinProfileShown.enParities = ConnectionConfigData.Paritie.NOPARITY
    structConnectinProfileShown.intChannel = CType("1", Integer)
    structConnectinProfileShown.strBTAddress = ""
  End Sub

  ''' <summary>
  ''' Hides every port-specific control.
  ''' </summary>
  Private Sub OnSelectPortNone()
    StopbitsLabel.Enabled = False
    StopbitsLabel.Visible = False
    StopbitsListBox.Enabled = False
    StopbitsListBox.Visible = False
    DatabitsLabel.Enabled = False
    DatabitsLabel.Visible = False
    DatabitsTextBox.Enabled = False
    DatabitsTextBox.Visible = False
    BaudrateLabel.Enabled = False
    BaudrateLabel.Visible = False
    BaudrateListBox.Enabled = False
    BaudrateListBox.Visible = False
    ParityLabel.Enabled = False
    ParityLabel.Visible = False
    ParityListBox.Enabled = False
    ParityListBox.Visible = False
    LB_RegisteredBluetoothDevice.Enabled = False
    LB_RegisteredBluetoothDevice.Visible = False
    L_RegisteredBluetoothDevice.Enabled = False
    L_RegisteredBluetoothDevice.Visible = False
    ChannelTextBox.Enabled = False
    ChannelTextBox.Visible = False
    ChannelLabel.Enabled = False
    ChannelLabel.Visible = False
    LB_ChannelChoice.Enabled = False
    LB_ChannelChoice.Visible = False
    L_ChannelChoice.Enabled = False
    L_ChannelChoice.Visible = False
  End Sub

  ''' <summary>
  ''' Shows the serial settings and hides the Bluetooth device and channel controls.
  ''' </summary>
  Private Sub OnSelectPortSerial()
    StopbitsLabel.Enabled = True
    StopbitsLabel.Visible = True
    StopbitsListBox.Enabled = True
    StopbitsListBox.Visible = True
    DatabitsLabel.Enabled = True
    DatabitsLabel.Visible = True
    DatabitsTextBox.Enabled = True
    DatabitsTextBox.Visible = True
    BaudrateLabel.Enabled = True
    BaudrateLabel.Visible = True
    BaudrateListBox.Enabled = True
    BaudrateListBox.Visible = True
    ParityLabel.Enabled = True
    ParityLabel.Visible = True
    ParityListBox.Enabled = True
    ParityListBox.Visible = True
    LB_RegisteredBluetoothDevice.Enabled = False
    LB_RegisteredBluetoothDevice.Visible = False
    L_RegisteredBluetoothDevice.Enabled = False
    L_RegisteredBluetoothDevice.Visible = False
    ChannelTextBox.Enabled = False
    ChannelTextBox.Visible = False
    ChannelLabel.Enabled = False
    ChannelLabel.Visible = False
    LB_ChannelChoice.Enabled = False
    LB_ChannelChoice.Visible = False
    L_ChannelChoice.Enabled = False
    L_ChannelChoice.Visible = False
  End Sub

  ''' <summary>
  ''' Shows the device list and channel choice; the channel number box is then shown or hidden by
  ''' the current choice.
  ''' </summary>
  Private Sub OnSelectPortBluetooth()
    StopbitsLabel.Enabled = False
    StopbitsLabel.Visible = False
    StopbitsListBox.Enabled = False
    StopbitsListBox.Visible = False
    DatabitsLabel.Enabled = False
    DatabitsLabel.Visible = False
    DatabitsTextBox.Enabled = False
    DatabitsTextBox.Visible = False
    BaudrateLabel.Enabled = False
    BaudrateLabel.Visible = False
    BaudrateListBox.Enabled = False
    BaudrateListBox.Visible = False
    ParityLabel.Enabled = False
    ParityLabel.Visible = False
    ParityListBox.Enabled = False
    ParityListBox.Visible = False
    LB_RegisteredBluetoothDevice.Enabled = True
    LB_RegisteredBluetoothDevice.Visible = True
    L_RegisteredBluetoothDevice.Enabled = True
    L_RegisteredBluetoothDevice.Visible = True
    LB_ChannelChoice.Enabled = True
    LB_ChannelChoice.Visible = True
    L_ChannelChoice.Enabled = True
    L_ChannelChoice.Visible = True
    ManageChannelControlShown()
  End Sub

  Private Sub LB_ChannelChoice_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LB_ChannelChoice.SelectedIndexChanged
    ManageChannelControlShown()
  End Sub

  ''' <summary>
  ''' Automatic hides the channel number; manual or an unrecognized choice shows it.
  ''' </summary>
  Private Sub ManageChannelControlShown()
    Try
      Dim strChannelChoice As String = ""
      Get_ChannelChoiceListSelectedItem(strChannelChoice)
      Select Case strChannelChoice
        Case "automatic"
          ChannelLabel.Visible = False
          ChannelLabel.Enabled = False
          ChannelTextBox.Visible = False
          ChannelTextBox.Enabled = False
        Case "manual"
          ChannelLabel.Visible = True
          ChannelLabel.Enabled = True
          ChannelTextBox.Visible = True
          ChannelTextBox.Enabled = True
        Case Else
          ChannelLabel.Visible = True
          ChannelLabel.Enabled = True
          ChannelTextBox.Visible = True
          ChannelTextBox.Enabled = True
      End Select
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' The fixed value from Get_PortListSelectedItem picks the layout; with no match strPort stays
  ''' empty and every port-specific control is hidden, as for "None".
  ''' </summary>
  Private Sub PortListBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PortListBox.SelectedIndexChanged
    Try
      Dim strPort As String = ""
      Get_PortListSelectedItem(strPort)
      Select Case strPort
        Case "None"
          OnSelectPortNone()
        Case "Bluetooth"
          OnSelectPortBluetooth()
        Case "Serial"
          OnSelectPortSerial()
        Case Else
          OnSelectPortNone()
      End Select
    Catch ex As Exception
    End Try
  End Sub

  ''' <summary>
  ''' Loads the chosen profile and records it as the shown number in the store, so the next Load
  ''' opens the same profile.
  ''' </summary>
  Private Sub ProfileNrListBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProfileNrListBox.SelectedIndexChanged
    If boFunctionSetFormComponentsData_Run Then Exit Sub
    Dim intProfileNrPara As Integer
    Try
      intProfileNrPara = ProfileNrListBox.SelectedIndex
    Catch ex As Exception
      intProfileNrPara = 1
    End Try
    ' Index to number: index 0 gives profile 1; no selection (-1) gives 0, which is raised to 1.
    intProfileNrPara += 1
    If intProfileNrPara <= 0 Then intProfileNrPara = 1
    If intProfileNrPara > ConnectionConfigData.C_CONNECTIONPROFILE_MAX Then intProfileNrPara = 1

    intProfileNrShownLast = intProfileNrPara
    objConnectionConfigData.ProfileNrShown = intProfileNrShownLast
    ' Fields are reset before loading, so values from the previous profile do not carry over.
    objConnectionConfigData.Reset_ConnectionProfileData(structConnectinProfileShown)
    objConnectionConfigData.LoadConnectionProfile(intProfileNrShownLast, structConnectinProfileShown)

    SetFormComponentsData()
    ProfileNrListBox.Focus()
  End Sub

  Private Sub frmConnectionConfig_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
    boStatusDlgActivate = True
  End Sub

  ''' <summary>
  ''' Deactivation clears the active flag and sets boSpeakProfileName back to True.
  ''' </summary>
  Private Sub OnMyDeactivate(ByVal sender As Object, ByVal e As System.EventArgs)
    boStatusDlgActivate = False
    boSpeakProfileName = True
  End Sub

  ''' <summary>
  ''' Leaving the name box also sets boSpeakProfileName back to True.
  ''' </summary>
  Private Sub ProfileNameTextBox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ProfileNameTextBox.LostFocus
    boSpeakProfileName = True
  End Sub

  ''' <summary>
  ''' Name given to the placeholder entry for a profile address with no registered device.
  ''' </summary>
  Private Const C_UNREGISTERED_BLUETOOTH_DEVICE As String = "UNREGISTERED BLUETOOTH DEVICE"

  Friend MI_MobilePhoneFolder As System.Windows.Forms.MenuItem
  Friend MI_MiobilePhoneProfile As System.Windows.Forms.MenuItem
  Friend MI_GPRS As System.Windows.Forms.MenuItem

  ''' <summary>
  ''' WithEvents lets AppManager_On_MenuItemClick receive the host menu clicks.
  ''' </summary>
  Private WithEvents AppManager As Pronto.AppManager
  Private WithEvents FormReader As Pronto.FormReader


  Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ResetToDefaultValues.Click
    On_ResetValues()
  End Sub

  ''' <summary>
  ''' Host menu clicks arrive here and go through the shared dispatcher.
  ''' </summary>
  Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles AppManager.On_MenuItemClick
    Common_On_MenuItemClick(mi)
  End Sub

End Class
