' Runs a form that links a remote Braille display to the device over Bluetooth, serial, ActiveSync
' or HID, and lets the user start or stop that link. The chosen connection is read from and saved
' to a user XML file. Menu state and the shared CONN field decide which start path StartAll takes.
' Window activation and FormReader menu events pause output to the display while the form is
' hidden or a menu is open, and resume it afterwards. The flags m_Started, m_ForeGround,
' m_ActiveStatus and m_RemoteShowing carry that state between handlers. When a marker file exists,
' every step is also written to a log file on the storage card.
Imports ProntoLib
Imports Pronto
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Partial Public Class clsAppTFBrailleDisp

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' InitializeComponent must run before MyNew, because MyNew sets the Enabled state of the menu
    ''' items that the designer creates.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'Dieser Aufruf ist für den Windows Form-Designer erforderlich.
        InitializeComponent()

        'Code für die Initialisierung nach dem Aufruf von InitializeComponent hinzufügen
        MyNew()
    End Sub

    ''' <summary>
    ''' Name of the localization file that FormReader uses for control texts. The user's connection
    ''' choice is kept in a separate file so that it can be rewritten without touching the texts.
    ''' </summary>
    Public Const C_XMLFILENAME As String = "BRDISPLANG.XML"
    Private Const C_XMLFILENAME_SETTING As String = "BRDISPLANGUSER.XML"
    Private Const C_BLUETOOTH As String = "BLUETOOTH"   'Connection Cybermate
    Private Const C_SERIAL As String = "SERIAL"         'Connection serial
    Private Const C_ACTIVESYNC As String = "ACTIVESYNC" 'Connection ActiveSync
    Private Const C_HID As String = "HID"               'Connection HID
#End Region

#Region "Form variables"

    ''' <summary>
    ''' FormReader localizes the form, loads and saves user settings, and raises the menu opened and
    ''' closed events that pause and resume the display.
    ''' </summary>
    Private WithEvents FormReader As FormReader
    Private WithEvents AppManager As Pronto.AppManager

    ''' <summary>
    ''' Holds the last chosen connection. CheckMenus fills it from the settings file, and the
    ''' connection menu handlers write it back.
    ''' </summary>
    Private objBrailleDisplay_Settings As clsAppTFBrailleDisp.BrailleDisplay_Settings

    ''' <summary>
    ''' Created together with the form, so BrailleObject can be used in MyNew before any connection
    ''' is started.
    ''' </summary>
    Private WithEvents objRemoteBraille As New ProntoLib.RemoteBraille
    '
    Private m_Started As Boolean = False
    ''' <summary>
    ''' m_ActiveStatus is true while a started link should be driving the display, and false while
    ''' the form is deactivated, a menu is open or the link is stopped. m_ForeGround tracks
    ''' activation alone and decides whether SetDisplayName writes anything.
    ''' </summary>
    Private m_ActiveStatus As Boolean = False
    Private m_ForeGround As Boolean = False
    '
    Private CONN As String = C_ACTIVESYNC
    '

    Private m_RemoteShowing As Boolean
    '
    Private m_intWriteLog As Integer
    ''' <summary>
    ''' Stays Nothing unless logging was switched on in MyNew. LogBrailleDisplayWrite checks for
    ''' this, so log calls do nothing when logging is off.
    ''' </summary>
    Private StreamWriterLog As StreamWriter
    '
    ' Call the dll to get the foreground window
    Private Declare Function GetForegroundWindow Lib "CoreDLL" Alias "GetForegroundWindow" () As IntPtr
    ' Allocate and free memory for the window text
    Private Declare Function LocalAlloc Lib "CoreDLL.DLL" (ByVal uFlags As Int32, ByVal uBytes As Int32) As IntPtr
    ''' <summary>
    ''' LocalAlloc and LocalFree are paired in GetWindowText, which frees the buffer it allocates
    ''' before returning.
    ''' </summary>
    Private Declare Function LocalFree Lib "CoreDLL.DLL" (ByVal hMem As IntPtr) As IntPtr

    ''' <summary>
    ''' Fills processId with the process that owns the window. GetChildWindows and MyEnumWindowProc
    ''' compare these IDs to find windows of one process.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="GetWindowThreadProcessId")> _
    Private Shared Function GetWindowThreadProcessId(ByVal hwnd As IntPtr, ByRef processId As Int32) As Int32
    End Function
    '
    <DllImport("CoreDLL.dll", EntryPoint:="EnumWindows")> _
    Private Shared Function EnumWindows(ByVal Callback As IntPtr, ByVal lParam As UInt32) As Boolean
    End Function
    '
    '
    Public Shared strChildWindows As String
    '
    Public Shared intProcessID As Integer
    '
    ' Add some delegates for defining the call-back functions
    Public Delegate Function EnumWindowProcess(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Integer
    '
    Public Shared boChildWindowsDone As Boolean = False

#End Region

#Region "Form properties"

#End Region

#Region "Form code"

    ''' <summary>
    ''' A new object starts with serial as its connection. CheckMenus turns an empty value into
    ''' ActiveSync and any value it does not recognise into Bluetooth.
    ''' </summary>
    Private Class BrailleDisplay_Settings
        Public LastConnection As String
        Public Sub New()
            LastConnection = C_SERIAL
        End Sub
    End Class

    ''' <summary>
    ''' Called once from the constructor. FormReader must exist before CheckMenus runs, because
    ''' CheckMenus reads the settings through it. The translation table has to be chosen before any
    ''' connection is started.
    ''' </summary>
    Private Sub MyNew()
        '
        m_RemoteShowing = False
        '
        ' eigene OnDeactivate nutzen
        ' wird sonst durch AppManager überladen
        AddHandler Me.Deactivate, AddressOf OnMyDeactivate
        '
        objBrailleDisplay_Settings = New clsAppTFBrailleDisp.BrailleDisplay_Settings
        ' The AppManager menu entry added here raises On_MenuItemClick, which brings the form to
        ' the front through ShowMe.
        AppManager = New Pronto.AppManager(Me)
        AppManager.AddMenuItem("braille display  b+B9B7B8", AppManager.MenuSection.Start, 1000)

        ' Every start item begins disabled. CheckMenus then enables only the one for the current
        ' connection.
        MI_StartBluetooth.Enabled = False
        MI_StartSerial.Enabled = False
        MI_StartActiveSync.Enabled = False
        MI_StartHID.Enabled = False
        '
        FormReader = New FormReader(Me, False)
        With FormReader
            .LocalizeControls(C_XMLFILENAME, Nothing)
        End With

        CheckMenus()
        '
        Dim strTable As String
        Dim SearchTable As String
        ' The configured table path is made relative by removing the flash disk Pronto folder. For
        ' example, with the flash disk at \Flash and the table at \Flash\Pronto\Tables\de.tbl, the
        ' name passed on is \Tables\de.tbl. Replace removes every occurrence of that text, not
        ' only a leading one.
        SearchTable = Pronto.Strings.Pathes.Flashdisk
        SearchTable = SearchTable & "\Pronto"
        strTable = Pronto.Config.BrailleTableFileU2B
        strTable = strTable.Replace(SearchTable, "")
        With objRemoteBraille.BrailleObject
            .SelectTranslationTable(strTable)
        End With
        'check whether extra BrailleDisplay_Log_Active.xml is existing
        'if so, loggin process is started
        Try
            ' Logging is switched on only by the presence of the marker file in the user folder.
            ' The file's contents are never read.
            m_intWriteLog = 0
            If File.Exists(Pronto.Strings.Pathes.User & "\BrailleDisplay_Log_Active.xml") Then
                m_intWriteLog = 1
            End If
        Catch Ex As Exception
        End Try
        '
        Try
            ' LogBrailleDisplayStart must open the writer before the first write, or
            ' LogBrailleDisplayWrite sees Nothing and drops the line.
            If m_intWriteLog > 0 Then
                LogBrailleDisplayStart()
                LogBrailleDisplayWrite("MyNew:: RemoteShowing = " & m_RemoteShowing.ToString)

            End If
        Catch Ex As Exception
        End Try
        '''''  ''''' TESTCODE
        Try
            If m_intWriteLog > 0 Then
                ' The test timer runs only while logging is on.
                Me.TimerTest.Enabled = True
            End If
        Catch Ex As Exception
        End Try
        '''''  ''''' TESTCODE
    End Sub

    ''' <summary>
    ''' Shows the form if it is hidden and raises it in either case. Activation then arrives through
    ''' the Activated handler, which resumes the display.
    ''' </summary>
    Private Sub ShowMe()
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("ShowMe::")
        End If
        If Me.Visible = False Then
            Show()
        End If
        Me.BringToFront()

    End Sub

    ''' <summary>
    ''' Puts the newest entry at the top and selects it, so the latest status is the first list item
    ''' and can be read at once.
    ''' </summary>
    Private Sub Add2List(ByVal S As String)
        ListBox1.Items.Insert(0, S)
        ListBox1.SelectedIndex = 0
        ListBox1.TopIndex = 0
    End Sub

    ''' <summary>
    ''' Works the same way as Add2List. It is used for the device key strings that arrive in
    ''' On_GlobalKeys.
    ''' </summary>
    Private Sub ShowInList(ByVal S As String)
        ListBox1.Items.Insert(0, S)
        ListBox1.SelectedIndex = 0
        ListBox1.TopIndex = 0
    End Sub

    ''' <summary>
    ''' Reloads the stored connection on every call, including each activation, so CONN always
    ''' follows the settings file rather than a value set earlier in memory. The Select keeps
    ''' exactly one connection item checked and enables at most one start item.
    ''' </summary>
    Private Sub CheckMenus()
        MI_StartBluetooth.Enabled = False
        MI_StartSerial.Enabled = False
        MI_StartActiveSync.Enabled = False
        MI_StartHID.Enabled = False
        '
        FormReader.ReadUserData(objBrailleDisplay_Settings, C_XMLFILENAME_SETTING, "")
        '
        If objBrailleDisplay_Settings.LastConnection = "" Then
            ' An empty stored value falls back to ActiveSync, which is also the default value of
            ' the CONN field.
            CONN = C_ACTIVESYNC
        Else
            CONN = objBrailleDisplay_Settings.LastConnection
        End If
        '
        Select Case CONN
            Case C_SERIAL
                MI_ConnBT.Checked = False
                MI_ConnSER.Checked = True
                MI_ConnActiveSync.Checked = False
                MI_ConnHID.Checked = False
                MI_StartSerial.Enabled = True             'Connection serial
            Case C_ACTIVESYNC
                MI_ConnBT.Checked = False
                MI_ConnSER.Checked = False
                MI_ConnActiveSync.Checked = True
                MI_ConnHID.Checked = False
                MI_StartActiveSync.Enabled = True           'Connection ActiveSync
            Case C_HID
                MI_ConnBT.Checked = False
                MI_ConnSER.Checked = False
                MI_ConnActiveSync.Checked = False
                MI_ConnHID.Checked = True
                MI_StartHID.Enabled = True                  'Connection HID
            ' Any other stored value, for example a misspelt name, is turned into Bluetooth here.
            ' CONN is rewritten so StartAll follows the same path.
            Case Else   'C_BLUETOOTH falls sonst unklar
                CONN = C_BLUETOOTH
                MI_ConnBT.Checked = True
                MI_ConnSER.Checked = False
                MI_ConnActiveSync.Checked = False
                MI_ConnHID.Checked = False                'Connection Cybermate
                ' Bluetooth can be started only while the radio is running. Otherwise every start
                ' item stays disabled.
                If BluetoothEx.IsBluetoothRunning() Then
                    MI_StartBluetooth.Enabled = True
                Else
                    MI_StartBluetooth.Enabled = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Opens the link for the current CONN once. If m_Started is already true, it only rewrites the
    ''' display name. A failed Start, or Bluetooth that is not running, returns before m_Started,
    ''' the active status and the power timer are set, so the next start click tries again.
    ''' </summary>
    Private Sub StartAll()
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("StartAll:: Begin")
        End If
        Try
            If m_Started = False Then
                '
                SetDisplayName()
                '

                Select Case CONN
                    ' If Bluetooth is not running, it returns before any item is checked or any
                    ' flag is changed.
                    Case C_BLUETOOTH ' cybermate
                        If Not BluetoothEx.IsBluetoothRunning() Then
                            Add2List("Bluetooth not running")
                            Return
                        End If
                        MI_StartBluetooth.Checked = True
                    Case C_SERIAL    ' serial
                        MI_StartSerial.Checked = True
                    Case C_ACTIVESYNC    ' activesync
                        MI_StartActiveSync.Checked = True
                        If m_intWriteLog > 0 Then
                            LogBrailleDisplayWrite("StartAll::USB.ChangeFunction ActiveSync")
                        End If
                        ' For ActiveSync, the USB port is switched with ChangeFunction before
                        ' RemoteBraille.Start opens the link.
                        USB.ChangeFunction("Serial_Class", False)
                    Case C_HID    ' HID
                        MI_StartHID.Checked = True
                End Select
                '
                Try
                    If m_intWriteLog > 0 Then
                        LogBrailleDisplayWrite("StartAll::objRemoteBraille.Start")
                    End If
                    '
                    If CONN = C_HID Then
                        If m_intWriteLog > 0 Then
                            LogBrailleDisplayWrite("StartAll::objRemoteBraille.Start USB, CONN Begin")
                        End If
                        Try
                            objRemoteBraille.Start("USB", CONN)
                        Catch ex As Exception
                            If m_intWriteLog > 0 Then
                                LogBrailleDisplayWrite("StartAll::objRemoteBraille.Start USB, CONN Exception")
                            End If
                            ' A HID failure clears only the HID mark, because StartAll checked
                            ' only that one.
                            MI_StartHID.Checked = False
                            Add2List(ex.Message)
                            Add2List("Error in Start")
                            Return
                        End Try
                        If m_intWriteLog > 0 Then
                            LogBrailleDisplayWrite("StartAll::objRemoteBraille.Start USB, CONN End")
                        End If
                    Else
                        If m_intWriteLog > 0 Then
                            LogBrailleDisplayWrite("StartAll::objRemoteBraille.Start  CONN Begin")
                        End If
                        Try
                            objRemoteBraille.Start(CONN, "EVVELIO")
                        Catch ex As Exception
                            If m_intWriteLog > 0 Then
                                LogBrailleDisplayWrite("StartAll::objRemoteBraille.Start  CONN Exception")
                            End If
                            ' Clears all three non-HID marks, because at this point it is not
                            ' known which of them StartAll checked.
                            MI_StartBluetooth.Checked = False
                            MI_StartSerial.Checked = False
                            MI_StartActiveSync.Checked = False
                            Add2List(ex.Message)
                            Add2List("Error in Start")
                            Return
                        End Try
                        If m_intWriteLog > 0 Then
                            LogBrailleDisplayWrite("StartAll::objRemoteBraille.Start  CONN End")
                        End If
                    End If
                    ' Reached only when Start succeeded, because a failed Start returns from its
                    ' own Catch. The outer Catch only sees errors from the logging and Select
                    ' code.
                    Call Set_RemoteShowing(True)
                    '
                    If CONN <> C_HID Then
                        If m_intWriteLog > 0 Then
                            LogBrailleDisplayWrite("StartAll::objRemoteBraille.Resumee Begin")
                        End If
                        Try
                            objRemoteBraille.Resumee()
                        Catch ex As Exception
                            If m_intWriteLog > 0 Then
                                LogBrailleDisplayWrite("StartAll::objRemoteBraille.Resumee Exception")
                            End If
                        End Try
                        If m_intWriteLog > 0 Then
                            LogBrailleDisplayWrite("StartAll::objRemoteBraille.Resumee End")
                        End If
                    End If
                Catch ex As Exception
                    Add2List(ex.Message)
                    Add2List("Error in Start")
                    If m_intWriteLog > 0 Then
                        LogBrailleDisplayWrite("StartAll:: Error in Start")
                    End If
                End Try
                '
                MI_Stop.Checked = False
                ' m_Started is set even if Resumee failed, so StopAll must still be used
                ' to clear it.
                m_Started = True
                Call Set_ActiveStatus(True)
                ' Shows the connection and the flag, for example "SERIAL True".
                Add2List(CONN & " " & m_Started)
                '
                ' for what do we really need the autopower off?
                Call TimerAutoPowerOff_Enable(True)
                '

            Else
                ' Already started: only refreshes the name on the display, which SetDisplayName
                ' writes only while the form is in the foreground.
                SetDisplayName()
            End If
        Catch Ex As Exception
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("StartAll:: Error in StartAll")
            End If
        End Try
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("StartAll:: End")
        End If
    End Sub

    ''' <summary>
    ''' Closes the link only if it was started. The active status, the display name and the power
    ''' timer are reset in every case, so a stop click on an idle form still leaves these in their
    ''' stopped state.
    ''' </summary>
    Private Sub StopAll()
        '
        Try
            '
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("StopAll::  Begin")
            End If
            If m_Started Then
                ' RemoteShowing is cleared before Stopp is called, so the flag shows the display
                ' as hidden while the link shuts down.
                Call Set_RemoteShowing(False)
                If m_intWriteLog > 0 Then
                    LogBrailleDisplayWrite("StopAll::objRemoteBraille.Stopp Begin")
                End If
                Try
                    objRemoteBraille.Stopp()
                Catch ex As Exception
                    LogBrailleDisplayWrite("StopAll::objRemoteBraille.Stopp Exception")
                End Try
                If m_intWriteLog > 0 Then
                    LogBrailleDisplayWrite("StopAll::objRemoteBraille.Stopp End")
                End If
                '
                Select Case CONN
                    Case C_BLUETOOTH ' cybermate
                        MI_StartBluetooth.Checked = False
                    Case C_SERIAL    ' serial
                        MI_StartSerial.Checked = False
                    Case C_ACTIVESYNC    ' activesync
                        MI_StartActiveSync.Checked = False                'Connection ActiveSync
                    Case C_HID    ' HID
                        MI_StartHID.Checked = False
                        Try
                        Catch ex As Exception
                        End Try
                End Select
                '
                MI_Stop.Checked = True
                ' Cleared last, after Stopp and the menu updates, so StartAll can open a new link
                ' afterwards.
                m_Started = False
                Add2List("Stopped")
            End If
            Call Set_ActiveStatus(False)
            Call SetDisplayName()
            Call TimerAutoPowerOff_Enable(False)
            '
        Catch Ex As Exception
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("StopAll:: Error in StopAll")
            End If
        End Try
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("StopAll::  End")
        End If
    End Sub

    ''' <summary>
    ''' Called when the form loses the foreground or a menu opens while started. Pause is sent only
    ''' while the link status is Working. The display is cleared in every case, so no stale text
    ''' stays on the Braille cells.
    ''' </summary>
    Private Sub PauseBrailleDisp()
        '
        Try
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("PauseBrailleDisp::Begin")
            End If
            Add2List("Braille Paused")
            ' The flag is cleared before the link is paused, so it shows the display as hidden
            ' while Pause runs.
            Call Set_RemoteShowing(False)
            '
            If objRemoteBraille.Status = RemoteBraille.REMOTE_BRAILLE_STATUS.Working Then
                If m_intWriteLog > 0 Then
                    LogBrailleDisplayWrite("PauseBrailleDisp::objRemoteBraille.Pause Begin")
                End If
                Try
                    objRemoteBraille.Pause()
                Catch ex As Exception
                    If m_intWriteLog > 0 Then
                        LogBrailleDisplayWrite("PauseBrailleDisp::objRemoteBraille.Pause Exception")
                    End If
                End Try
                If m_intWriteLog > 0 Then
                    LogBrailleDisplayWrite("PauseBrailleDisp::objRemoteBraille.Pause End")
                End If
            End If
            '
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("PauseBrailleDisp::objRemoteBraille.ClearDisplay")
            End If
            Try
                objRemoteBraille.BrailleObject.ClearDisplay()
            Catch ex As Exception
                If m_intWriteLog > 0 Then
                    LogBrailleDisplayWrite("PauseBrailleDisp::objRemoteBraille.ClearDisplay Exception")
                End If
            End Try
            '
        Catch Ex As Exception
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("PauseBrailleDisp:: Error in PauseBrailleDisp")
            End If
        End Try
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("PauseBrailleDisp::End")
        End If
    End Sub

    ''' <summary>
    ''' The reverse of PauseBrailleDisp. It redraws the dots, marks the display as showing, and
    ''' calls Resumee only when started and not already Working.
    ''' </summary>
    Private Sub ResumeBrailleDisp()
        ' 
        Static nevertwice As Boolean = True
        '
        Try
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("ResumeBrailleDisp::Begin")
            End If
            '
            If nevertwice Then
                nevertwice = False
                SetDisplayName()
            End If
            '
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("ResumeBrailleDisp::objRemoteBraille.UpdateDots ")
            End If
            Try
                ' The dots are redrawn before Resumee, so the display shows its content again even
                ' if Resumee fails or is skipped.
                objRemoteBraille.BrailleObject.UpdateDots()
            Catch ex As Exception
                If m_intWriteLog > 0 Then
                    LogBrailleDisplayWrite("ResumeBrailleDisp::objRemoteBraille.UpdateDots Exception")
                End If
            End Try
            '
            Call Set_RemoteShowing(True)
            If m_Started Then
                If objRemoteBraille.Status <> RemoteBraille.REMOTE_BRAILLE_STATUS.Working Then
                    If m_intWriteLog > 0 Then
                        LogBrailleDisplayWrite("ResumeBrailleDisp::objRemoteBraille.Resumee Begin")
                    End If
                    Try
                        objRemoteBraille.Resumee()
                    Catch ex As Exception
                        If m_intWriteLog > 0 Then
                            LogBrailleDisplayWrite("ResumeBrailleDisp::objRemoteBraille.Resumee Exception")
                        End If
                    End Try
                    If m_intWriteLog > 0 Then
                        LogBrailleDisplayWrite("ResumeBrailleDisp::objRemoteBraille.Resumee End")
                    End If
                End If
            End If
            '
            Add2List("Braille Resumed")
            '
        Catch Ex As Exception
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("ResumeBrailleDisp Error in ResumeBrailleDisp")
            End If
        End Try
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("ResumeBrailleDisp::End")
        End If
        '
    End Sub

    ''' <summary>
    ''' Writes the fixed name text to the display only while the form is in the foreground. In the
    ''' background the display is left as it is.
    ''' </summary>
    Private Sub SetDisplayName()
        ' 
        With objRemoteBraille.BrailleObject
            If m_ForeGround Then
                If m_intWriteLog > 0 Then
                    LogBrailleDisplayWrite("SetDisplayName::objRemoteBraille.SetText EVVELIO Pronto")
                End If
                '
                .SetText("EVVELIO Pronto ", -1, ProntoLib.Braille.enBrailleAttribute.None, 0, True, True)
            End If
        End With
    End Sub

    ''' <summary>
    ''' State changes go through this setter so that each change appears in the log with the link
    ''' status.
    ''' </summary>
    Private Sub Set_RemoteShowing(ByVal RemoteShowingPara As Boolean)
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("Set_RemoteShowing:: " & RemoteShowingPara.ToString)
        End If
        m_RemoteShowing = RemoteShowingPara
    End Sub

    Private Sub Set_ActiveStatus(ByVal ActiveStatusPara As Boolean)
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("Set_ActiveStatus:: " & ActiveStatusPara.ToString)
        End If
        m_ActiveStatus = ActiveStatusPara
    End Sub

#End Region

#Region "Events"

    ''' <summary>
    ''' While the link status is Working, each device key is shown in the list and marked as
    ''' consumed, so the rest of the system does not act on it. The listed exceptions return with
    ''' consumed unchanged and still reach other handlers. For example "B935" passes through, while
    ''' "S5" is consumed. When the link is not Working, no key is consumed.
    ''' </summary>
    Private Sub APPManager_On_GlobalKeys(ByVal ie As Pronto.Keyboard.clsDeviceKeys, ByRef consumed As Boolean) Handles AppManager.On_GlobalKeys
        '
        Dim strDeviceKYString As String
        Dim strLogEntry As String
        Try
            ' Logs both flags together with the key on one line, for example "**** On_GlobalKeys::
            ' m_ActiveStatus = True m_RemoteShowing = False S1".
            If m_intWriteLog > 0 Then
                If m_ActiveStatus = False Then
                    strLogEntry = "**** On_GlobalKeys::  m_ActiveStatus = False"
                Else
                    strLogEntry = "**** On_GlobalKeys::  m_ActiveStatus = True"
                End If
                If m_RemoteShowing = False Then
                    strLogEntry = strLogEntry & " m_RemoteShowing = False " & ie.DeviceKeyString.ToString
                Else
                    strLogEntry = strLogEntry & " m_RemoteShowing = True " & ie.DeviceKeyString.ToString
                End If
                LogBrailleDisplayWrite(strLogEntry)
            End If
            If objRemoteBraille.Status = RemoteBraille.REMOTE_BRAILLE_STATUS.Working Then
                strDeviceKYString = ie.DeviceKeyString.ToString
                ShowInList(strDeviceKYString)
                '
                ' to catch all global deviceKey messages
                Select Case strDeviceKYString
                    Case "S1", "S2", "S3", "S4", "B935", "B9035"
                        Return
                    Case Else
                End Select
                consumed = True
            End If
        Catch ex As Exception
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("On_GlobalKeys:: Error")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' m_ForeGround must be true before ResumeBrailleDisp or SetDisplayName runs, because both
    ''' write to the display only in the foreground. CheckMenus runs again here, so the menus match
    ''' the stored connection whenever the form comes back.
    ''' </summary>
    Private Sub AppTFBrailleDisp_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        '

        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("OnActivated Begin")
        End If
        m_ForeGround = True
        Add2List("Activated")
        CheckMenus()
        ' If started, it restores the active status, restarts the power timer and resumes the
        ' display. If not, it only shows the name.
        If m_Started Then
            Call Set_ActiveStatus(True)
            Call TimerAutoPowerOff_Enable(True)
            ResumeBrailleDisp()
        Else
            SetDisplayName()
        End If
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("OnActivated End")
        End If
    End Sub

    ''' <summary>
    ''' Attached with AddHandler in MyNew rather than through Handles. It mirrors the Activated
    ''' handler: the foreground flag is cleared first, and output is paused only if the link is
    ''' started.
    ''' </summary>
    Private Sub OnMyDeactivate(ByVal sender As Object, ByVal e As System.EventArgs)
        '
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("OnDeactivate Begin")
        End If
        ' Cleared first, so any later SetDisplayName call leaves the display untouched while
        ' another window is active.
        m_ForeGround = False
        Add2List("Deactivated")
        If m_Started Then
            Call Set_ActiveStatus(False)
            PauseBrailleDisp()
        End If
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("OnDeactivate End")
        End If
    End Sub

    ''' <summary>
    ''' Only adds a list entry. Pausing and resuming are done in the Activated and Deactivate
    ''' handlers.
    ''' </summary>
    Private Sub AppTFBrailleDisp_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.GotFocus
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("GotFocus")
        End If
        Add2List("Got Focus")

    End Sub

    ''' <summary>
    ''' The Static OldStatus persists for the form and starts as Nothing, which never matches a
    ''' status name. Only the first event and real changes are listed, so repeated reports of one
    ''' status add no lines.
    ''' </summary>
    Private Sub RemoteBraille_OnStatusChange(ByVal Status As ProntoLib.RemoteBraille.REMOTE_BRAILLE_STATUS) Handles objRemoteBraille.OnStatusChange
        Static OldStatus As String
        '
        If OldStatus <> Status.ToString Then
            OldStatus = Status.ToString
            Add2List("Status:" & OldStatus)
            If m_intWriteLog > 0 Then
                LogBrailleDisplayWrite("RemoteBraille_OnStatusChange:: Status " & OldStatus)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Errors are only listed and logged. The link and the flags are not changed here.
    ''' </summary>
    Private Sub RemoteBraille_OnError(ByVal ErorCode As ProntoLib.RemoteBraille.ErrorCodes) Handles objRemoteBraille.OnError
        '
        Add2List("Error:" & ErorCode.ToString)
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("RemoteBraille_OnError:: Error " & ErorCode.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Resumes output after a FormReader menu closes, but only in the foreground. Deactivation, not
    ''' this handler, controls what happens in the background.
    ''' </summary>
    Private Sub FormReader_ON_MenuClosed(ByVal manually As Boolean) Handles FormReader.ON_MenuClosed
        '
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("FormReader_ON_MenuClosed::  Begin")
        End If
        If m_ForeGround Then
            If m_Started Then
                Call Set_ActiveStatus(True)
                ResumeBrailleDisp()
            Else
                SetDisplayName()
            End If
        End If
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("FormReader_ON_MenuClosed::  End")
        End If
        '
    End Sub

    ''' <summary>
    ''' Pauses output while a FormReader menu is open, so the menu and the Braille output do not
    ''' compete for the display.
    ''' </summary>
    Private Sub FormReader_ON_MenuOpened() Handles FormReader.ON_MenuOpened
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("FormReader_ON_MenuOpened::  Begin")
        End If
        If m_ForeGround Then
            If m_Started Then
                Call Set_ActiveStatus(False)
                PauseBrailleDisp()
            End If
        End If
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("FormReader_ON_MenuOpened::  End")
        End If
    End Sub

    ''' <summary>
    ''' The four start items run the same StartAll. Which path it takes depends on CONN, not on
    ''' which item was clicked. CheckMenus enables only the item that matches CONN.
    ''' </summary>
    Private Sub MI_StartActiveSync_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_StartActiveSync.Click
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("MI_StartActiveSync_Click::  ")
        End If
        StartAll()
    End Sub

    Private Sub MI_StartBluetooth_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_StartBluetooth.Click
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("MI_StartBluetooth_Click::  ")
        End If
        StartAll()
    End Sub

    Private Sub MI_StartSerial_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_StartSerial.Click
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("MI_StartSerial_Click::  ")
        End If
        StartAll()
    End Sub

    Private Sub MI_StartHID_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_StartHID.Click
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("MI_StartHID_Click::  ")
        End If
        StartAll()
    End Sub

    ''' <summary>
    ''' Stop works for any connection, because StopAll reads CONN.
    ''' </summary>
    Private Sub MI_Stop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MI_Stop.Click
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("MI_Stop_Click::  ")
        End If
        StopAll()
    End Sub

    ''' <summary>
    ''' Each connection handler sets CONN, saves it, then calls CheckMenus, which reads the file
    ''' back and updates the checks and start items. A running link is not stopped by this.
    ''' </summary>
    Private Sub menConnBT_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ConnBT.Click
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("menConnBT_Click::  ")
        End If
        CONN = C_BLUETOOTH    ' cybermate
        objBrailleDisplay_Settings.LastConnection = CONN
        FormReader.WriteUserData(objBrailleDisplay_Settings, C_XMLFILENAME_SETTING, "")
        Call CheckMenus()
        SetDisplayName()
    End Sub

    Private Sub menConnSER_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ConnSER.Click
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("menConnSER_Click::  ")
        End If
        CONN = C_SERIAL    ' serial
        objBrailleDisplay_Settings.LastConnection = CONN
        FormReader.WriteUserData(objBrailleDisplay_Settings, C_XMLFILENAME_SETTING, "")
        Call CheckMenus()
        SetDisplayName()
    End Sub

    Private Sub menConnAS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ConnActiveSync.Click
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("menConnAS_Click::  ")
        End If
        CONN = C_ACTIVESYNC    ' activesync
        objBrailleDisplay_Settings.LastConnection = CONN
        FormReader.WriteUserData(objBrailleDisplay_Settings, C_XMLFILENAME_SETTING, "")
        Call CheckMenus()
        SetDisplayName()
    End Sub

    Private Sub menConnHID_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_ConnHID.Click
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("menConnHID_Click::  ")
        End If
        CONN = C_HID    ' HID
        objBrailleDisplay_Settings.LastConnection = CONN
        FormReader.WriteUserData(objBrailleDisplay_Settings, C_XMLFILENAME_SETTING, "")
        Call CheckMenus()
        SetDisplayName()
    End Sub

    ''' <summary>
    ''' While a link is started, each tick resets the device's automatic power-off counter, so the
    ''' device stays on while the Braille display is in use.
    ''' </summary>
    Private Sub TimerAutoPowerOff_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerAutoPowerOff.Tick
        Call UnableAutoPowerOff(True)
    End Sub

    ''
    Private Sub TimerAutoPowerOff_Enable(ByVal boEnable As Boolean)
        Try
            Me.TimerAutoPowerOff.Enabled = boEnable
            If boEnable Then
                Add2List("TimerAutoPowerOff ResetCounter enabled")
            Else
                Add2List("TimerAutoPowerOff ResetCounter disabled")
            End If
            Call UnableAutoPowerOff(False)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Resets the power-off counter through AppManager and lists the time. Hour and minute are not
    ''' zero-padded, so 9:05 is shown as "9:5". Any failure is ignored.
    ''' </summary>
    Private Sub UnableAutoPowerOff(ByVal boOnTick As Boolean)
        Try
            AppManager.AutoPowerOff_ResetCounter()
            If boOnTick Then
                Add2List("On Tick TimerAutoPowerOff" & "  " & DateTime.Now.Hour.ToString & ":" & DateTime.Now.Minute.ToString)
            Else
                Add2List("Enable/Disable TimerAutoPowerOff" & "  " & DateTime.Now.Hour.ToString & ":" & DateTime.Now.Minute.ToString)
            End If
        Catch Ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Reached through the menu item added in MyNew. It brings the form forward.
    ''' </summary>
    Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles AppManager.On_MenuItemClick
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("AppManager_On_MenuItemClick::  ")
        End If
        ShowMe()
    End Sub

    ''' <summary>
    ''' Only logs. deny is left unchanged, so the suspend request is not refused here.
    ''' </summary>
    Private Sub OnSuspendRequest(ByRef deny As Boolean) Handles AppManager.On_RequestSuspend
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("OnSuspendRequest")
        End If
    End Sub

    Private Sub OnWakeUp() Handles AppManager.On_WakeUp
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("OnWakeUp")
        End If
    End Sub

#End Region

#Region "Logging"

    ''' <summary>
    ''' Opens the log file on the storage card in append mode, so entries from earlier runs are
    ''' kept. A writer that is already open is flushed and closed first. AutoFlush writes out every
    ''' line at once. If the storage card is missing or the file cannot be opened, the error is
    ''' swallowed and logging stays off.
    ''' </summary>
    Private Sub LogBrailleDisplayStart()
        '
        Dim LogFileName As String
        '
        Try
            LogFileName = Pronto.Strings.Pathes.StorageCard & "\Pronto_BrailleDisplay_Log.txt"
            ' 
            ' if we already have a streamwriter close it then reopen it
            If Not StreamWriterLog Is Nothing Then
                StreamWriterLog.Flush()
                StreamWriterLog.Close()
            End If
            ' Create and write the header.
            StreamWriterLog = File.AppendText(LogFileName)
            StreamWriterLog.AutoFlush = True
            StreamWriterLog.WriteLine("************************** Log Start **************************")
            StreamWriterLog.WriteLine("****************************************************************")
            StreamWriterLog.WriteLine("****************************************************************")
            '
        Catch Ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each line is wrapped in Start_ and _End and carries the current link status, so every entry
    ''' shows the state at the moment it was written. Write errors are ignored, so logging never
    ''' stops the caller.
    ''' </summary>
    Public Sub LogBrailleDisplayWrite(ByVal strInfo As String)
        '
        Try
            If Not StreamWriterLog Is Nothing Then
                StreamWriterLog.WriteLine("Start_ " & strInfo & " ***objRemoteBraille.Status = " & objRemoteBraille.Status.ToString & "*** " & "_End")
            End If
            '
        Catch Ex As Exception
        End Try
    End Sub

#End Region

#Region "Shared Functions"

    Private Sub TimerTest_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerTest.Tick

    End Sub

    ''' <summary>
    ''' Logs the foreground window's text and handle, together with whatever strChildWindows holds
    ''' at that point.
    ''' </summary>
    Public Sub Test_GetForegroundWindow()
        If m_intWriteLog > 0 Then
            LogBrailleDisplayWrite("ForegroundWindow = " & CheckForegroundWindow)
        End If
    End Sub

    ''' <summary>
    ''' Shared, so it can run without a form instance. If GetForegroundWindow throws, WindowHandle
    ''' keeps its default of zero and the string keeps "unknown window". The handle and
    ''' strChildWindows are appended in every case.
    ''' </summary>
    Friend Shared Function CheckForegroundWindow() As String
        Dim WindowHandle As IntPtr
        Dim ReturnString As String
        ReturnString = "unknown window"
        ' 
        ' Get a handle to the foreground window
        Try
            WindowHandle = GetForegroundWindow()
            ' 
            ' Return the handle
            If WindowHandle = IntPtr.Zero Then
                ReturnString = "Unknown window (got no handle)"
            Else
                ReturnString = GetWindowText(WindowHandle)
            End If
        Catch Ex As Exception

        End Try
        ReturnString = ReturnString & " HWND = " & WindowHandle.ToString & strChildWindows
        Return ReturnString
    End Function

    ''' <summary>
    ''' Asks the window for its text with SendMessage, passing a 100-byte buffer. PtrToStringUni
    ''' reads two-byte characters, so the buffer holds at most 50 of them. The buffer is freed on
    ''' every path that allocated it, including the error path.
    ''' </summary>
    Private Shared Function GetWindowText(ByVal hwnd As IntPtr) As String
        ' 
        ' Allocate room in memory for the string
        Dim buffer As IntPtr = LocalAlloc(&H40, 100)
        ' 
        ' Check for failed operations
        Dim Result As String
        If buffer = IntPtr.Zero Then
            Return ("allocation problem in GetWindowText")
        End If

        ' 
        ' Get the string
        Result = ""
        Dim WindowMessage As New Microsoft.WindowsCE.Forms.Message
        With WindowMessage
            .HWnd = hwnd
            .Msg = &HD
            .WParam = New IntPtr(50)
            .LParam = buffer
        End With
        Try
            Microsoft.WindowsCE.Forms.MessageWindow.SendMessage(WindowMessage)
            Result = Marshal.PtrToStringUni(buffer)
            ' 
            ' Catch bad stuff
        Catch
            Result = "error in GetWindowText"
        End Try

        ' 
        ' Always free memory
        LocalFree(buffer)
        Return Result
    End Function

    ''' <summary>
    ''' Stores the owning process of ParentHandle in the shared intProcessID, then lets EnumWindows
    ''' call MyEnumWindowProc for every top-level window. The results are added to strChildWindows.
    ''' The callback is Shared and receives no state of its own, so it works only through these
    ''' shared fields.
    ''' </summary>
    Public Shared Sub GetChildWindows(ByVal ParentHandle As IntPtr)
        Try
            '  
            ' Tell the call-back functions what we are looking for and define the callback functions
            Dim EnumProc As New EnumWindowProcess(AddressOf MyEnumWindowProc)
            '
            ' Get a proc instance                                                                   
            Dim pAddress As IntPtr = Marshal.GetFunctionPointerForDelegate(EnumProc)
            '
            Try
                Dim threadID As Integer = GetWindowThreadProcessId(ParentHandle, intProcessID)
            Catch ex As Exception
                strChildWindows = "Error ProcessID"
            End Try
            '
            ' Find the window
            EnumWindows(pAddress, 0)
            ' Only the pointer goes to EnumWindows, so the delegate is kept alive until it returns.
            GC.KeepAlive(EnumProc)
            '
        Catch
            strChildWindows = "Error"
        End Try

    End Sub

    ''' <summary>
    ''' Adds a line with the process ID and text of each window whose owner matches intProcessID.
    ''' Lines are appended to the existing contents of strChildWindows. Returning 1 lets EnumWindows
    ''' continue with the next window.
    ''' </summary>
    Private Shared Function MyEnumWindowProc(ByVal Handle As IntPtr, ByVal Parameter As IntPtr) As Integer
        Dim processID As Int32
        Dim threadID As Int32 = GetWindowThreadProcessId(Handle, processID)

        If intProcessID = processID Then
            strChildWindows = strChildWindows & " Child-ProcessID = " & processID.ToString & " " & GetWindowText(Handle) & ControlChars.NewLine
        End If
        ' (Keep it going)
        Return 1

    End Function
#End Region


End Class
