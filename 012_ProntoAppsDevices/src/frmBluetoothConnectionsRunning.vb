' Shows the Bluetooth devices that are currently connected, each with a signal-strength suffix,
' and lets the user refresh the list, close one connection after a yes/no confirmation, or dismiss
' the form. Refresh_RunningBluetoothDevices rebuilds the list box from ConnectedDevices and then
' reselects the address held in m_strBTDeviceAddrSelectedOld, which OK and Refresh fill before
' they act. Closing runs in three steps: OnCloseBTConnection stores the chosen address in a field
' and shows a dialog, the dialog's callback MB_CloseBTConnection reacts only to Yes, and
' ContinueCloseBTConnection finds that address among the baseband connections. OK and Cancel raise
' Event_Done and hide the form rather than close it, so the same instance can be shown again after
' MyInit.
Option Strict Off
Option Explicit On

Public Class frmBluetoothConnectionsRunning
    ''' <summary>
    ''' Address to reselect after the list is rebuilt; when it is empty or no longer listed, the
    ''' first entry is selected instead.
    ''' </summary>
    Private m_strBTDeviceAddrSelectedOld As String = ""
    ''' <summary>
    ''' Carries the chosen address from OnCloseBTConnection, across the confirmation dialog, to
    ''' ContinueCloseBTConnection.
    ''' </summary>
    Private m_strBTDeviceAddrCloseConnection As String = ""
    Public Event Event_Done()
    Private Strings As clsBluetoothConnectionsRunningStrings
    Private WithEvents m_FormReader As Pronto.FormReader
    ''' <summary>
    ''' One list-box entry; the list box shows the text that ToString returns.
    ''' </summary>
    Public Class clsRunningBluetoothDeviceDisplay
        Public Name As String
        Public UserName As String
        Public PIN As String
        Public BTAddress As String
        Public EXT As String
        Public Sub New(ByVal NamePara As String, ByVal PINPara As String, ByVal BTAddressPara As String, ByVal UserNamePara As String, ByVal EXTPara As String)
            Name = NamePara
            PIN = PINPara
            BTAddress = BTAddressPara
            UserName = UserNamePara
            EXT = EXTPara
        End Sub

        ''' <summary>
        ''' Prefers UserName. If UserName is Nothing, .Length throws, the empty Catch swallows it,
        ''' and Name is used. Example: UserName "", Name "Pen", EXT "Fieldstrengh 5" gives "Pen
        ''' Fieldstrengh 5".
        ''' </summary>
        Public Overrides Function ToString() As String
            Try
                If UserName.Length > 0 Then
                    Return UserName & " " & EXT
                End If
            Catch ex As Exception
            End Try
            Return Name & " " & EXT
        End Function
    End Class

    ''' <summary>
    ''' Default texts, which LocalizeStrings in MyNew may overwrite from the language file.
    ''' </summary>
    Private Class clsBluetoothConnectionsRunningStrings
        Public txt_SignalStrength As String = "Fieldstrengh"
        Public txt_SignalStrengthQuality_Unknown As String = "unknown"
        Public txt_SignalStrengthQuality_Bad As String = "bad"
        Public txt_SignalStrengthQuality_Middle As String = "middle"
        Public txt_SignalStrengthQuality_Good As String = "good"
        Public txt_MSGCloseBTConnection As String = "Do you want to close the Bluetooth connection with device"
    End Class
    Public Sub New()
        MyBase.New()
        'This call is required by the Win Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        MyNew()
    End Sub

    Private Sub MyNew()
        ' Strings must exist before LocalizeStrings is called on it, so this order matters.
        m_FormReader = New Pronto.FormReader(Me, False)
        Strings = New clsBluetoothConnectionsRunningStrings
        With m_FormReader
            .LocalizeControls("BLUETOOTHDEVICESMANAGER_LANG.XML", Nothing)
            .LocalizeStrings(Strings, "BLUETOOTHDEVICESMANAGER_LANG.XML", "")
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With
    End Sub

    ''' <summary>
    ''' Called by the host each time before it shows the form; it reloads the devices and restores
    ''' the last stored selection.
    ''' </summary>
    Public Sub MyInit()
        Try
            Refresh_RunningBluetoothDevices()
            LB_RunningBluetoothDevices.Focus()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Refresh_RunningBluetoothDevices()

        Try
            Dim BTDevice As ProntoLib.BluetoothEx.BluetoothDevice
            Dim BTDeviceDisplay As clsRunningBluetoothDeviceDisplay
            Dim strExt As String
            LB_RunningBluetoothDevices.Items.Clear()
            ' Reading SignalStrength may throw for a device; the device is then still listed, with
            ' the "unknown" quality text.
            For Each BTDevice In ProntoLib.BluetoothEx.ConnectedDevices
                Try
                    strExt = Strings.txt_SignalStrength & " " & BTDevice.SignalStrength.ToString
                Catch ex As Exception
                    strExt = Strings.txt_SignalStrength & " " & Strings.txt_SignalStrengthQuality_Unknown
                End Try
                ' UserData("username") may return no name; ToString and
                ' GetSelectedBTDeviceAddrAndName both fall back to Name.
                BTDeviceDisplay = New clsRunningBluetoothDeviceDisplay(BTDevice.Name, BTDevice.PIN, BTDevice.Address.ToString, BTDevice.UserData("username"), strExt)
                LB_RunningBluetoothDevices.Items.Add(BTDeviceDisplay)
            Next
            SelectDeviceInList(m_strBTDeviceAddrSelectedOld)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Selects the entry whose address matches. An empty address, no match, or an error falls
    ''' through to selecting the first entry. An empty list is left with no selection.
    ''' </summary>
    Private Sub SelectDeviceInList(ByVal strBTAdress As String)
        Dim i As Integer
        Try
            If strBTAdress <> "" Then
                For i = 0 To LB_RunningBluetoothDevices.Items.Count - 1
                    If CType(LB_RunningBluetoothDevices.Items(i), clsRunningBluetoothDeviceDisplay).BTAddress = strBTAdress Then
                        LB_RunningBluetoothDevices.SelectedIndex = i
                        Exit Sub
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Try
            If LB_RunningBluetoothDevices.Items.Count > 0 Then
                LB_RunningBluetoothDevices.SelectedIndex = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns "" when the list is empty, nothing is selected, or the cast fails.
    ''' </summary>
    Private Function GetSelectedBTDeviceAddr() As String
        Try
            If LB_RunningBluetoothDevices.Items.Count = 0 Then GetSelectedBTDeviceAddr = "" : Exit Function
            If LB_RunningBluetoothDevices.SelectedIndex < 0 Then GetSelectedBTDeviceAddr = "" : Exit Function
            GetSelectedBTDeviceAddr = CType(LB_RunningBluetoothDevices.SelectedItem, clsRunningBluetoothDeviceDisplay).BTAddress.ToString
        Catch ex As Exception
            GetSelectedBTDeviceAddr = ""
        End Try
    End Function

    ''' <summary>
    ''' Sets strName to UserName when that is non-empty, else to Name, and returns the address. Len
    ''' treats Nothing as 0, so a missing user name falls back to Name without an exception. On an
    ''' early exit strName is left unchanged.
    ''' </summary>
    Private Function GetSelectedBTDeviceAddrAndName(ByRef strName As String) As String
        Try
            If LB_RunningBluetoothDevices.Items.Count = 0 Then GetSelectedBTDeviceAddrAndName = "" : Exit Function
            If LB_RunningBluetoothDevices.SelectedIndex < 0 Then GetSelectedBTDeviceAddrAndName = "" : Exit Function
            If Len(CType(LB_RunningBluetoothDevices.SelectedItem, clsRunningBluetoothDeviceDisplay).UserName) > 0 Then
                strName = CType(LB_RunningBluetoothDevices.SelectedItem, clsRunningBluetoothDeviceDisplay).UserName
            Else
                strName = CType(LB_RunningBluetoothDevices.SelectedItem, clsRunningBluetoothDeviceDisplay).Name
            End If
            GetSelectedBTDeviceAddrAndName = CType(LB_RunningBluetoothDevices.SelectedItem, clsRunningBluetoothDeviceDisplay).BTAddress.ToString
        Catch ex As Exception
            GetSelectedBTDeviceAddrAndName = ""
        End Try
    End Function

    Private Sub OnCloseBTConnection()
        Try
            Dim strDeviceName As String = 0
            If LB_RunningBluetoothDevices.SelectedIndex < 0 Then LB_RunningBluetoothDevices.Focus() : Exit Sub
            m_strBTDeviceAddrCloseConnection = GetSelectedBTDeviceAddrAndName(strDeviceName)
            If m_strBTDeviceAddrCloseConnection.Length = 0 Then LB_RunningBluetoothDevices.Focus() : Exit Sub
            Dim strText As String = ""
            strText = Strings.txt_MSGCloseBTConnection
            If strDeviceName <> "" Then
                strText = strText & " " & strDeviceName
            End If
            ' The answer comes back through MB_CloseBTConnection, so the address must already be
            ' stored in m_strBTDeviceAddrCloseConnection.
            Pronto.StandardDialogs.MsgBox.Show(strText, Pronto.StandardDialogs.MsgBox.enButtons.btYesNo, Pronto.StandardDialogs.MsgBox.enDefaultBt.btDefault1, AddressOf MB_CloseBTConnection)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only Yes closes the connection; any other result leaves it open.
    ''' </summary>
    Private Sub MB_CloseBTConnection(ByVal result As System.Windows.Forms.DialogResult)
        Select Case result
            Case System.Windows.Forms.DialogResult.Yes
                ContinueCloseBTConnection()
            Case Else
        End Select
    End Sub

    Private Sub ContinueCloseBTConnection()
        Try
            Dim aBasebandConnections() As ProntoLib.BluetoothEx.BASEBAND_CONNECTION
            Dim bConnectionFound As Boolean = False
            ' Compares each baseband connection's address text with the stored address and closes
            ' only the first match. If nothing matches, the list is not refreshed.
            aBasebandConnections = ProntoLib.BluetoothEx.BasebandConnections
            Dim j As Int32 = aBasebandConnections.GetLength(0) - 1
            For i As Integer = 0 To j
                With aBasebandConnections(i)
                    If .baAddress.ToString = m_strBTDeviceAddrCloseConnection Then
                        ProntoLib.BluetoothEx.CloseConnection(aBasebandConnections(i))
                        bConnectionFound = True
                        Exit For
                    End If
                End With
            Next i
            If bConnectionFound = True Then
                ' The closed device is gone, so the stored selection is cleared and the rebuilt
                ' list selects its first entry.
                m_strBTDeviceAddrSelectedOld = ""
                Refresh_RunningBluetoothDevices()
                LB_RunningBluetoothDevices.Focus()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub BT_Refresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Refresh.Click
        ' Takes the selection before the rebuild clears the list, so the same device stays
        ' selected if it is still connected.
        m_strBTDeviceAddrSelectedOld = GetSelectedBTDeviceAddr()
        Refresh_RunningBluetoothDevices()
        LB_RunningBluetoothDevices.Focus()
    End Sub

    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        ' Stores the selection so that the next MyInit restores it.
        m_strBTDeviceAddrSelectedOld = GetSelectedBTDeviceAddr()
        RaiseEvent Event_Done()
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Does not update the stored selection, so the next MyInit restores the selection from the
    ''' last OK or Refresh.
    ''' </summary>
    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        RaiseEvent Event_Done()
        Me.Hide()
    End Sub

    Private Sub BT_CloseBTConnection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_CloseBTConnection.Click
        OnCloseBTConnection()
    End Sub

End Class
