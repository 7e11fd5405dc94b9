
''' <summary>
''' Dialog for choosing the connection type and editing that type's settings, backed by an options
''' object the caller assigns. The caller sets RSRXMLOptions and oRSRLocalizationMessages and then
''' calls FormDisplayInit, which fills the type list and loads the stored settings. Selecting a type
''' refills and enables only that type's fields from the stored options. OK writes the selected
''' type's fields back and saves, while Cancel only hides the form.
''' </summary>
Public Class frmConnectionOptions

    Private WithEvents oFR As Pronto.FormReader

    Public oRSRLocalizationMessages As clsRSRMessages
    Public RSRXMLOptions As clsRSROptions

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        MyNew()

    End Sub


    ''' <summary>
    ''' Runs once from the constructor. It sets up the FormReader that gives the form its default
    ''' and cancel buttons and localizes the controls from RemoteScreenReader.xml.
    ''' </summary>
    Public Sub MyNew()
        'to prevent literary
        Me.txtIP.NonLiteraryContext = True
        Me.txtPassword.NonLiteraryContext = True
        Me.txtPort.NonLiteraryContext = True

        oFR = New Pronto.FormReader(Me, False)
        oFR.SetDefaultButton(btnOK)
        oFR.SetCancelButton(btnCancel)

        oFR.LocalizeControls("RemoteScreenReader.xml", Nothing)


    End Sub

    ''' <summary>
    ''' oRSRLocalizationMessages must be assigned first. List positions 0..3 are compared with
    ''' eRSRConnectiontype values elsewhere, so the insertion order must follow that enum.
    ''' </summary>
    Public Sub FormDisplayInit()

        '            Connection type listbox initialization   
        With Me.lstConnectionType
            .Items.Clear()
            .Items.Insert(0, oRSRLocalizationMessages.list_entry_ActiveSync)
            .Items.Insert(1, oRSRLocalizationMessages.list_entry_Bluetooth)
            .Items.Insert(2, oRSRLocalizationMessages.list_entry_Serial)
            .Items.Insert(3, oRSRLocalizationMessages.list_entry_TCPIP)
        End With


        ConnectionSettingsRefresh()

        Me.lstConnectionType.Focus()

    End Sub


    ''' <summary>
    ''' Bluetooth has no fields, so only its connection type is stored. The selected index is
    ''' written as the type whatever its value.
    ''' </summary>
    Private Sub SaveSettings()

        If RSRXMLOptions Is Nothing Then Exit Sub

        ' An empty or non-numeric port keeps the earlier port; the other settings are still saved.
        Dim iPort As Integer
        Select Case lstConnectionType.SelectedIndex
            Case modUtils.eRSRConnectiontype.ActiveSync
                If Integer.TryParse(Me.txtPort.Text, iPort) Then RSRXMLOptions.ActiveSyncOptions.Port = iPort
            Case modUtils.eRSRConnectiontype.TCPIP
                If Integer.TryParse(Me.txtPort.Text, iPort) Then RSRXMLOptions.TCPIPOptions.Port = iPort
                RSRXMLOptions.TCPIPOptions.Password = Me.txtPassword.Text
                RSRXMLOptions.TCPIPOptions.IPAddress = Me.txtIP.Text
            Case modUtils.eRSRConnectiontype.Serial_port
                RSRXMLOptions.SerialPortOptions.BaudRate = CStr(Me.lstSerialPortSpeed.SelectedItem)
            Case Else
        End Select

        RSRXMLOptions.GeneralOptions.ConnectionType = lstConnectionType.SelectedIndex

        RSRXMLOptions.Save()

    End Sub


    ''' <summary>
    ''' The guard keeps this handler inert while the list is filled before options are assigned.
    ''' Switching type reloads the fields from the stored options, so unsaved edits for the previous
    ''' type are replaced.
    ''' </summary>
    Private Sub lstConnectionType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstConnectionType.SelectedIndexChanged
        If RSRXMLOptions Is Nothing Then Exit Sub

        EnableControlsConnectionSettings(lstConnectionType.SelectedIndex)

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        SaveSettings()

        Me.Hide()

    End Sub

    ''' <summary>
    ''' Hides rather than closes, so the same instance can be shown again; edits remain in the
    ''' fields until a refresh reloads them.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click

        Me.Hide()

    End Sub


    Private Sub DisableAllConnectionSettingsControls()

        With Me
            .txtIP.Enabled = False
            .txtPassword.Enabled = False
            .txtPort.Enabled = False
            .lstSerialPortSpeed.Enabled = False
        End With

    End Sub


    ''' <summary>
    ''' Every field is disabled first, then only those of the given type are filled and enabled;
    ''' Bluetooth leaves them all disabled.
    ''' </summary>
    Private Sub EnableControlsConnectionSettings(ByVal ConnectionType As Integer)

        DisableAllConnectionSettingsControls()

        Select Case ConnectionType
            Case modUtils.eRSRConnectiontype.ActiveSync
                txtPort.Text = RSRXMLOptions.ActiveSyncOptions.Port.ToString
                txtPort.Enabled = True
            Case modUtils.eRSRConnectiontype.Bluetooth

            Case modUtils.eRSRConnectiontype.Serial_port
                lstSerialPortSpeed.SelectedItem = RSRXMLOptions.SerialPortOptions.BaudRate
                lstSerialPortSpeed.Enabled = True
            Case modUtils.eRSRConnectiontype.TCPIP
                txtPort.Text = RSRXMLOptions.TCPIPOptions.Port.ToString
                txtPort.Enabled = True

                txtPassword.Text = RSRXMLOptions.TCPIPOptions.Password
                txtPassword.Enabled = True

                txtIP.Text = RSRXMLOptions.TCPIPOptions.IPAddress
                txtIP.Enabled = True
            Case Else
        End Select

    End Sub


    ''' <summary>
    ''' Load fires before the form is first shown; later displays rely on FormDisplayInit to refresh
    ''' the fields.
    ''' </summary>
    Private Sub frmConnectionOptions_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ConnectionSettingsRefresh()

    End Sub

    ''' <summary>
    ''' Setting SelectedIndex raises SelectedIndexChanged only when the index actually changes. The
    ''' explicit call below therefore also refreshes the fields when the stored type is already
    ''' selected.
    ''' </summary>
    Private Sub ConnectionSettingsRefresh()

        If RSRXMLOptions Is Nothing Then Exit Sub

        Me.lstConnectionType.SelectedIndex = RSRXMLOptions.GeneralOptions.ConnectionType

        EnableControlsConnectionSettings(RSRXMLOptions.GeneralOptions.ConnectionType)

    End Sub

End Class
