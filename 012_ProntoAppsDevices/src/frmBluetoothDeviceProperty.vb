' Lets the user edit a Bluetooth device's PIN, user name and role-change setting, then reports the
' outcome through Event_Done. MyInit copies values from the device object it is given into the
' controls. OK checks the PIN, may ask for confirmation first, writes the values back onto that
' same object, raises Event_Done with the device address and hides the form. Cancel raises
' Event_Done with False and hides the form without writing anything. The message boxes take a
' callback and OnOK exits right after showing one, so the rest of the OK flow runs in
' MB_ChangePINDone and ContinueOnOK.
Option Strict On
Option Explicit On 
Imports ProntoLib.Shell.DeviceInfo
Imports Pronto

Imports ProntoLib
Imports Microsoft.WindowsCE.Forms
Imports Pronto.StandardDialogs

Public Class frmBluetoothDeviceProperty

    ''' <summary>
    ''' boOK is True after the values have been saved and False on cancel; strBTAddress holds the
    ''' device address on OK and is empty on cancel.
    ''' </summary>
    Public Event Event_Done(ByVal boOK As Boolean, ByVal strBTAddress As String)

    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        MyNew()
    End Sub
    ''' <summary>
    ''' Strings must be localized before the role list is filled, because the list items are taken
    ''' from its fields.
    ''' </summary>
    Private Sub MyNew()
        m_FormReader = New Pronto.FormReader(Me, False)
        Strings = New clsBluetoothDevicePropertyStrings
        AddHandler Deactivate, AddressOf Me.OnMyDeactivate
        With m_FormReader
            .LocalizeControls("BLUETOOTHDEVICESMANAGER_LANG.XML", Nothing)
            .LocalizeStrings(Strings, "BLUETOOTHDEVICESMANAGER_LANG.XML", "")
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With
        ' The order of these three items fixes the index mapping 0 = "not", 1 = "master", 2 =
        ' "slave" that MyInit and the save code rely on.
        LB_ChangeRole.Items.Add(Strings.txt_ChangeRole_Not)
        LB_ChangeRole.Items.Add(Strings.txt_ChangeRole_Master)
        LB_ChangeRole.Items.Add(Strings.txt_ChangeRole_Slave)

        'NonLiteraryContext - Eigenschaft des Pocket Outlook Controls TextBox aktivieren
        TB_UserName.NonLiteraryContext = True
        TB_PIN.NonLiteraryContext = True

        TB_DeviceName.Focus()
    End Sub
    ''' <summary>
    ''' Must run before OK is pressed, because OnOK and ContinueOnOK write to btd. Each value is
    ''' read in its own Try, so a missing user name or an unreadable PIN leaves that control as it
    ''' is and loading carries on.
    ''' </summary>
    Public Sub MyInit(ByRef btdPara As ProntoLib.BluetoothEx.BluetoothDevice, ByVal boEditModusPara As Boolean)
        '==>
        'Wird von frmBluetoothDevices aufgerufen
        'Die Nameneingabe ist hier readonly !!! wenn der Name verändert wird, dann wird
        'beim Bluetooth-Stack unter dem ein neuer Name angelegt.
        '<==
        m_boEditModus = boEditModusPara

        ' Reset so that a PIN from an earlier device cannot trigger the change warning; if reading
        ' the PIN fails it stays empty, and OnOK then saves without asking.
        m_strPINOld = ""

        Try
            btd = btdPara
            TB_DeviceName.Text = btd.Name
            Try
                'UserData abholen STF nicht vorhanden
                TB_UserName.Text = btd.UserData(frmBluetoothDevices.XMLKeyUserData_UserName)
            Catch exX2 As Exception
                'DeviceUser nicht vorhanden
            End Try
            Try
                'PIN abholen
                TB_PIN.Text = btd.PIN
                m_strPINOld = btd.PIN
            Catch exX3 As Exception
                'PIN nicht vorhanden oder nicht lesbar
            End Try
            Try
                'Parameter zur Veränderung der Rolle
                Dim strChangeRole As String = btd.UserData(frmBluetoothDevices.XMLKeyUserData_ChangeRole)
                ' A stored "master" selects index 1, for example, while an unknown value or a
                ' missing key falls back to index 0 ("not").
                Select Case strChangeRole
                    Case "not"
                        LB_ChangeRole.SelectedIndex = 0
                    Case "master"
                        LB_ChangeRole.SelectedIndex = 1
                    Case "slave"
                        LB_ChangeRole.SelectedIndex = 2
                    Case Else
                        LB_ChangeRole.SelectedIndex = 0
                End Select
            Catch exX2 As Exception
                'DeviceUser nicht vorhanden
                LB_ChangeRole.SelectedIndex = 0
            End Try

        Catch ex As Exception
            'Fehler
        End Try
        TB_DeviceName.Focus()
    End Sub

#Region " Button OK "
    '<==
    'Button OK - Click
    '<==
    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        OnOK()
    End Sub
    ''' <summary>
    ''' An empty PIN shows a notice and stops. In edit mode, if the old PIN was non-empty and
    ''' differs from the new one (old "1234", new "0000"), a Yes/No box with No as default is shown,
    ''' and saving continues only through MB_ChangePINDone. With an empty old PIN it saves directly.
    ''' </summary>
    Private Sub OnOK()
        '==>
        'Geänderte Daten zurückliefern
        '<==
        Try
            If TB_PIN.Text.Length = 0 Then
                StandardDialogs.MsgBox.Show(Strings.txt_MSGSetPIN, MsgBox.enButtons.btOK, MsgBox.enDefaultBt.btNone, AddressOf MB_SetPINDone)
                Exit Sub
            End If
            If m_boEditModus = True Then
                'Änderungsmodus

                If m_strPINOld.Length > 0 AndAlso m_strPINOld <> TB_PIN.Text Then
                    StandardDialogs.MsgBox.Show(Strings.txt_MSGChangePIN, MsgBox.enButtons.btJaNein, MsgBox.enDefaultBt.btNo2, AddressOf MB_ChangePINDone)
                    Exit Sub
                End If
            End If

            ' The role index is turned back into the same strings MyInit reads, so the two
            ' mappings must stay in step.
            btd.PIN = TB_PIN.Text
            btd.UserData(frmBluetoothDevices.XMLKeyUserData_UserName) = TB_UserName.Text

            Try
                'Parameter zur Veränderung der Rolle
                Select Case LB_ChangeRole.SelectedIndex
                    Case 1
                        btd.UserData(frmBluetoothDevices.XMLKeyUserData_ChangeRole) = "master"
                    Case 2
                        btd.UserData(frmBluetoothDevices.XMLKeyUserData_ChangeRole) = "slave"
                    Case Else
                        btd.UserData(frmBluetoothDevices.XMLKeyUserData_ChangeRole) = "not"
                End Select
            Catch ex As Exception
            End Try

            'Event auslösen
            RaiseEvent Event_Done(True, btd.Address.ToString)
            'Form ausblenden
            Me.Hide()

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Repeats the save steps of OnOK without the PIN checks and is reached only after Yes in the
    ''' change-PIN box; any change to the saving must be made in both places.
    ''' </summary>
    Private Sub ContinueOnOK()
        '==>
        'Geänderte Daten zurückliefern
        '<==
        Try

            btd.PIN = TB_PIN.Text
            btd.UserData(frmBluetoothDevices.XMLKeyUserData_UserName) = TB_UserName.Text

            Try
                'Parameter zur Veränderung der Rolle
                Select Case LB_ChangeRole.SelectedIndex
                    Case 1
                        btd.UserData(frmBluetoothDevices.XMLKeyUserData_ChangeRole) = "master"
                    Case 2
                        btd.UserData(frmBluetoothDevices.XMLKeyUserData_ChangeRole) = "slave"
                    Case Else
                        btd.UserData(frmBluetoothDevices.XMLKeyUserData_ChangeRole) = "not"
                End Select
            Catch ex As Exception
            End Try

            'Event auslösen
            RaiseEvent Event_Done(True, btd.Address.ToString)
            'Form ausblenden
            Me.Hide()

        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Any result other than Yes leaves the form open with the user's edits intact.
    ''' </summary>
    Private Sub MB_ChangePINDone(ByVal result As System.Windows.Forms.DialogResult)
        Select Case result
            Case Windows.Forms.DialogResult.Yes
                ContinueOnOK()
        End Select
    End Sub
    ''' <summary>
    ''' The form stays open after the empty-PIN notice, with focus back on the PIN box for input.
    ''' </summary>
    Private Sub MB_SetPINDone(ByVal result As System.Windows.Forms.DialogResult)
        TB_PIN.Focus()
    End Sub
#End Region

#Region " Button Cancel "
    '<==
    'Button Cancel - Click
    '<==
    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        OnCancel()
    End Sub
    ''' <summary>
    ''' btd is written only in OnOK and ContinueOnOK, so cancelling leaves the device object as
    ''' MyInit found it.
    ''' </summary>
    Private Sub OnCancel()
        '==>
        'Keine Daten zurückliefern da keine Änderungen vorgenommen wurden
        '<==

        'Event auslösen
        RaiseEvent Event_Done(False, "")
        'Form ausblenden
        Me.Hide()
    End Sub
#End Region

#Region " Property "
    '==>
    'Soll der Status angezeigt werden
    '<==
    Public boStatusDlgActivate As Boolean = False
#End Region

#Region " Methoden "
#Region " Form "
    '<==
    'Form aktiviert
    '<==
    Private Sub frmAddBluetoothDevice_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Set True here and False in OnMyDeactivate, which MyNew hooks to Deactivate, so it
        ' follows whether the form is active.
        boStatusDlgActivate = True
    End Sub
#End Region
#End Region

#Region " Pronto "

    ''' <summary>
    ''' Created in MyNew for this form; it applies the XML texts to controls and Strings and sets
    ''' the default and cancel buttons.
    ''' </summary>
    Private WithEvents m_FormReader As FormReader

#Region " Events "
    Private Sub OnMyDeactivate(ByVal sender As Object, ByVal e As System.EventArgs)
        boStatusDlgActivate = False
    End Sub
#End Region
#End Region

#Region " Variablen "

    Private btd As ProntoLib.BluetoothEx.BluetoothDevice

    Private m_boEditModus As Boolean = False
    ''' <summary>
    ''' Empty means no earlier PIN is known, which turns off the change confirmation in OnOK.
    ''' </summary>
    Private m_strPINOld As String = ""
#End Region

#Region " Language "
    Private Strings As clsBluetoothDevicePropertyStrings

    ''' <summary>
    ''' The English defaults remain unless LocalizeStrings replaces them from the language XML.
    ''' </summary>
    Private Class clsBluetoothDevicePropertyStrings
        Public txt_MSGSetPIN As String = "Please set the PIN"
        Public txt_MSGChangePIN As String = "Warning if there was a former bluetooth connection between this pronto and the selected device with a different PIN. Then there could be a connecting problem depents on the extern device software. Do you want to change the PIN?"
        Public txt_ChangeRole_Not As String = "Do not change role ( default)"
        Public txt_ChangeRole_Master As String = "Try to change role to master"
        Public txt_ChangeRole_Slave As String = "Try to change role to slave"
    End Class
#End Region

End Class
