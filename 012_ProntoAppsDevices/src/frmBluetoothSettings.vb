''' <summary>
''' Lets the user choose the device's Bluetooth scan visibility and stores it together with two
''' role-change limits. MyNew localizes the form, then loads stored values from
''' BLUETOOTHDEVICESMANAGER.XML and clamps them. It then applies the scan mask through
''' ProntoLib.BluetoothEx and fills and selects the list box. List rows are added in enumeration
''' order, so a row index equals an ENUM_SCANMASK_TYP value. OK maps the selection back, applies it
''' and saves it, while OK and Cancel both raise Event_Done and hide the form.
''' </summary>
Public Class frmBluetoothSettings

    ''' <summary>
    ''' These are the default captions, which LocalizeStrings may replace from the language file,
    ''' and they are listed in ENUM_SCANMASK_TYP order.
    ''' </summary>
    Private Class clsBluetoothSettingsStrings
        Public txt_ScanMask_NoScans As String
        Public txt_ScanMask_DeviceVisibleServicesUnvisible As String
        Public txt_ScanMask_DeviceUnvisibleServicesVisible As String
        Public txt_ScanMask_DeviceVisibleServicesVisible As String

        Public Sub New()
            txt_ScanMask_NoScans = "unvisible"
            txt_ScanMask_DeviceVisibleServicesUnvisible = "device visible, services unvisible"
            txt_ScanMask_DeviceUnvisibleServicesVisible = "device unvisible, services visible"
            txt_ScanMask_DeviceVisibleServicesVisible = "device visible, services visible"

        End Sub
    End Class


    ''' <summary>
    ''' Values start at these defaults, ReadUserData then fills them, and OK writes the whole object
    ''' back.
    ''' </summary>
    Private Class clsBluetoothSettings
        Public BluetoothScanVisibility As Integer
        Public ChangeRole_TrysMax As Integer
        Public ChangeRole_TimerTime As Integer

        Public Sub New()
            BluetoothScanVisibility = 0
            ChangeRole_TrysMax = 5
            ChangeRole_TimerTime = 1000
        End Sub
    End Class

    Private WithEvents m_FormReader As Pronto.FormReader


    Private Strings As clsBluetoothSettingsStrings
    Private Settings As clsBluetoothSettings

    ''' <summary>
    ''' Values 0 to 3 are the byte passed to ProntoLib.BluetoothEx.ScanMask, and LAST (4) serves
    ''' only as the exclusive upper bound for validation.
    ''' </summary>
    Public Enum ENUM_SCANMASK_TYP
        NOSCANS = 0
        INQUIRYSCAN_NOPAGESCAN
        NOINQUIRYSCAN_PAGESCAN
        INQUIRYSCAN_PAGESCAN
        LAST

    End Enum
    Public Event Event_Done()

    Public Sub New()
        MyBase.New()

        InitializeComponent()
        MyNew()
    End Sub

    Private Sub MyNew()
        Try
            m_FormReader = New Pronto.FormReader(Me, False)

            Strings = New clsBluetoothSettingsStrings

            Settings = New clsBluetoothSettings

            With m_FormReader
                .LocalizeControls("BLUETOOTHDEVICESMANAGER_LANG.XML", Nothing)
                .LocalizeStrings(Strings, "BLUETOOTHDEVICESMANAGER_LANG.XML", "")
                .SetDefaultButton(BT_OK)
                .SetCancelButton(BT_Cancel)
            End With

            Pronto.FormReader.ReadUserData(Settings, "BLUETOOTHDEVICESMANAGER.XML", "")

            Try
                ' The timer time is forced into the range 100 to 60000 ms, so 50 becomes 100 and
                ' 90000 becomes 60000. The try count only has an upper cap of 100.
                If Settings.ChangeRole_TimerTime < 100 Then   '100ms
                    Settings.ChangeRole_TimerTime = 100
                End If
                If Settings.ChangeRole_TimerTime > 60000 Then   '60s
                    Settings.ChangeRole_TimerTime = 60000
                End If
                If Settings.ChangeRole_TrysMax > 100 Then   '100
                    Settings.ChangeRole_TrysMax = 100
                End If
            Catch ex As Exception

            End Try
            ' Validation runs before SetScanMask, so a stored value such as 7 or -1 reaches the
            ' radio as 0 (NOSCANS).
            Settings.BluetoothScanVisibility = CheckPlausiScanMaskValue(Settings.BluetoothScanVisibility)
            SetScanMask()
            ' The list must be filled before ShowSettings, because setting SelectedIndex on an
            ' empty list box throws.
            Fill_LB_BluetoothScanVisibility()

            ShowSettings()

            LB_BluetoothScanVisibility.Focus()

        Catch ex As Exception
        End Try

    End Sub
    ''' <summary>
    ''' Called when the hidden form is reused, this reselects the stored value and discards any
    ''' change left after a Cancel.
    ''' </summary>
    Public Sub MyInit()
        Try
            ShowSettings()
            LB_BluetoothScanVisibility.Focus()
        Catch ex As Exception

        End Try
    End Sub
    Private Sub Fill_LB_BluetoothScanVisibility()
        Try
            LB_BluetoothScanVisibility.Items.Add(Strings.txt_ScanMask_NoScans)
            LB_BluetoothScanVisibility.Items.Add(Strings.txt_ScanMask_DeviceVisibleServicesUnvisible)
            LB_BluetoothScanVisibility.Items.Add(Strings.txt_ScanMask_DeviceUnvisibleServicesVisible)
            LB_BluetoothScanVisibility.Items.Add(Strings.txt_ScanMask_DeviceVisibleServicesVisible)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Returns the value unchanged when it lies in 0 to 3 and NOSCANS otherwise, so 4 (LAST) gives
    ''' 0. The argument itself is not modified.
    ''' </summary>
    Private Function CheckPlausiScanMaskValue(ByRef ScanMask As Integer) As Integer
        Try
            If ScanMask < ENUM_SCANMASK_TYP.NOSCANS Then
                Return ENUM_SCANMASK_TYP.NOSCANS

            End If
            If ScanMask >= ENUM_SCANMASK_TYP.LAST Then
                Return ENUM_SCANMASK_TYP.NOSCANS
            End If

            Return ScanMask

        Catch ex As Exception
            Return ENUM_SCANMASK_TYP.NOSCANS
        End Try
    End Function
    Private Sub SetScanMask()
        Try
            ' CByte stays in range because Settings only ever receives values from 0 to 3.
            ProntoLib.BluetoothEx.ScanMask = CByte(Settings.BluetoothScanVisibility)

        Catch ex As Exception

        End Try

    End Sub
    Private Sub ShowSettings()
        Try

            ' The row index mirrors the enumeration value, and any other value selects the last
            ' row.
            Select Case Settings.BluetoothScanVisibility 'wg Entwicklung, wenn Datei fehlt
                Case ENUM_SCANMASK_TYP.NOSCANS
                    LB_BluetoothScanVisibility.SelectedIndex = 0
                Case ENUM_SCANMASK_TYP.INQUIRYSCAN_NOPAGESCAN
                    LB_BluetoothScanVisibility.SelectedIndex = 1
                Case ENUM_SCANMASK_TYP.NOINQUIRYSCAN_PAGESCAN
                    LB_BluetoothScanVisibility.SelectedIndex = 2
                Case ENUM_SCANMASK_TYP.INQUIRYSCAN_PAGESCAN
                    LB_BluetoothScanVisibility.SelectedIndex = 3
                Case Else
                    LB_BluetoothScanVisibility.SelectedIndex = 3
            End Select

        Catch ex As Exception

        End Try
    End Sub

    Private Sub OnOK()
        Try
            ' With no selection (index -1), no case matches and the previous value is kept, yet it
            ' is still applied and saved.
            Select Case LB_BluetoothScanVisibility.SelectedIndex
                Case 0
                    Settings.BluetoothScanVisibility = ENUM_SCANMASK_TYP.NOSCANS
                Case 1
                    Settings.BluetoothScanVisibility = ENUM_SCANMASK_TYP.INQUIRYSCAN_NOPAGESCAN
                Case 2
                    Settings.BluetoothScanVisibility = ENUM_SCANMASK_TYP.NOINQUIRYSCAN_PAGESCAN
                Case 3
                    Settings.BluetoothScanVisibility = ENUM_SCANMASK_TYP.INQUIRYSCAN_PAGESCAN
            End Select

            ' Applied before saving. If the write throws, the mask is still applied and the error is shown.
            SetScanMask()

            ' This saves all three fields, including the role-change limits that this dialog never
            ' edits.
            Pronto.FormReader.WriteUserData(Settings, "BLUETOOTHDEVICESMANAGER.XML", "")
        Catch ex As Exception
            Pronto.StandardDialogs.MsgBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the limit as clamped when the form was constructed, since OK leaves it unchanged.
    ''' </summary>
    Public ReadOnly Property GetChangeRoleTrysMax() As Integer
        Get
            Return Settings.ChangeRole_TrysMax
        End Get
    End Property

    Public ReadOnly Property GetChangeRoleTimerTime() As Integer
        Get
            Return Settings.ChangeRole_TimerTime
        End Get
    End Property

    Private Sub BT_Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        Try

            RaiseEvent Event_Done()

            Me.Hide()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' OnOK catches its own errors, so Event_Done and Hide still run after a failed save.
    ''' </summary>
    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        OnOK()

        RaiseEvent Event_Done()

        Me.Hide()
    End Sub
End Class
