' Dialog that shows which USB function client the device is running and lets the user switch
' between the serial class and the HID braille client. The constructor localizes the form, reads
' its user setting, fills the list and selects the running mode, and each activation repeats that
' selection. OK compares the list choice with the live client, switches through ProntoLib.USB only
' when they differ, and can also store the choice as the registry default. The form is shown
' through an AppManager menu item and is hidden, not closed, so the same instance is reused.
Option Explicit On

Imports Pronto
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports ProntoLib


Public Class frmUSBModus
   Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Const C_USBMODUS_LANGFILE As String = "USBMODUS_LANGFILE.XML"
    Public Const C_USBMODUS_USERFILE As String = "USBMODUS.XML"

    ''' <summary>
    ''' Client names as reported by ProntoLib.USB. The running mode is compared against these
    ''' strings, not against the localized list texts.
    ''' </summary>
    Private Const C_MODUS_INTERN_ACTIVESYNC As String = "Serial_Class"
    Private Const C_MODUS_INTERN_HID As String = "HID_Braille_Device"

    '###############################################################
    'Form für Display zu laden
    '###############################################################
    Private m_objclsUSBModusStrings As clsUSBModusStrings
    Private m_objclsUSBModusSettings As clsUSBModusSettings

    ''' <summary>
    ''' Last client name read from the device. It is refreshed before every selection and before OK
    ''' acts on it.
    ''' </summary>
    Private m_strUSBModusCurrent As String

#End Region

#Region " Initialisation "
    'Local definitions

    '###############################################
    'Variable für Klasse FormReader
    '###############################################
    Private WithEvents m_FormReader As Pronto.FormReader
    '
    'Class for handling menu items (from speakup) [use 2.8.0.8]
    '
    Private WithEvents m_AppManager As Pronto.AppManager
#End Region

#Region "Klassen von Variablen für Klasse"

    '###############################################################
    'Form Strings in Klasse laden
    '###############################################################
    Private Class clsUSBModusStrings
        Public txt_USBModus_ActiveSync As String = "Active Sync"
        Public txt_USBModus_HID As String = "HID"
        Public txt_USBModus_Unknown As String = "Unknown"
    End Class

    '###################################################
    'Settings, the user can change on Form
    '#################################################
    Private Class clsUSBModusSettings
        ''' <summary>
        ''' Any nonzero value also writes the chosen mode as the registry default on OK. Zero only
        ''' switches the running mode.
        ''' </summary>
        Public MakeUSBModusToDefaultOnChange As Integer = 0
    End Class

#End Region

#Region "Form Events"

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        MyNew()
    End Sub

    '###################################################################
    'Initialisierungen
    '###################################################################
    Private Sub MyNew()
        Try
            'Menu init
            m_AppManager = New Pronto.AppManager(Me)
            'Form Init
            m_FormReader = New FormReader(Me, False)

            ' Both objects must exist before the FormReader calls below, because those calls fill
            ' their fields from the language and user files.
            m_objclsUSBModusStrings = New clsUSBModusStrings
            m_objclsUSBModusSettings = New clsUSBModusSettings

            With m_FormReader
                .LocalizeControls(C_USBMODUS_LANGFILE, Nothing)
                .LocalizeStrings(m_objclsUSBModusStrings, C_USBMODUS_LANGFILE, "")
                .SetDefaultButton(BT_OK)
                .SetCancelButton(BT_Cancel)
            End With

            'Laden der User Daten
            FormReader.ReadUserData(m_objclsUSBModusSettings, C_USBMODUS_USERFILE, "")

            ' The order of the items sets the meaning of SelectedIndex: 0 is ActiveSync and 1 is
            ' HID. OnOK and SelectCurrentUSBModus both depend on it.
            LB_USBModus.Items.Add(m_objclsUSBModusStrings.txt_USBModus_ActiveSync)
            LB_USBModus.Items.Add(m_objclsUSBModusStrings.txt_USBModus_HID)
            m_strUSBModusCurrent = GetCurrentUSBModus()
            SelectCurrentUSBModus()

            LB_USBModus.Focus()

        Catch objException As Exception
        End Try
    End Sub

    '###################################################################
    'Cancel Button was clicked
    '###################################################################
    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        ' Hiding keeps the instance alive, so ShowMe can show it again with its state intact.
        Me.Hide()
    End Sub

    '###################################################################
    'OK Button was clicked
    '###################################################################
    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        ' The mode is applied before the form is hidden, so an error message from OnOK appears
        ' while the dialog is still on screen.
        OnOK()
        Me.Hide()
    End Sub

    '###################################################################
    'OnOK 
    '###################################################################
    Private Sub OnOK()
        'Settings werden hier zurückgeschreiben
        Try
            ' Re-reading the client just before switching avoids a ChangeFunction call when the
            ' device is already in the chosen mode.
            m_strUSBModusCurrent = GetCurrentUSBModus()
            ' Index 2 (Unknown) or no selection matches neither branch, so OK then changes
            ' nothing.
            If LB_USBModus.SelectedIndex = 0 Then
                If m_strUSBModusCurrent <> C_MODUS_INTERN_ACTIVESYNC Then ProntoLib.USB.ChangeFunction(C_MODUS_INTERN_ACTIVESYNC, False)
                ' The default is written even when the running mode was already correct.
                If m_objclsUSBModusSettings.MakeUSBModusToDefaultOnChange <> 0 Then SetDefaultUSBModus(C_MODUS_INTERN_ACTIVESYNC)
            End If

            If LB_USBModus.SelectedIndex = 1 Then
                If m_strUSBModusCurrent <> C_MODUS_INTERN_HID Then ProntoLib.USB.ChangeFunction(C_MODUS_INTERN_HID, False)
                If m_objclsUSBModusSettings.MakeUSBModusToDefaultOnChange <> 0 Then SetDefaultUSBModus(C_MODUS_INTERN_HID)
            End If

        Catch objException As Exception
            ' Errors from ChangeFunction and from SetDefaultUSBModus, which rethrows, end up here
            ' as a message box.
            Pronto.StandardDialogs.MsgBox.Show(objException.Message)
        End Try

    End Sub

    '###################################################################
    'Select current USB mode 
    '###################################################################
    Private Sub SelectCurrentUSBModus()
        Try
            If m_strUSBModusCurrent = C_MODUS_INTERN_ACTIVESYNC Then
                LB_USBModus.SelectedIndex = 0
            ElseIf m_strUSBModusCurrent = C_MODUS_INTERN_HID Then
                LB_USBModus.SelectedIndex = 1
            Else
                ' The Unknown item is added at most once, so the list never grows past three. It
                ' stays in the list after a known mode returns.
                If LB_USBModus.Items.Count < 3 Then LB_USBModus.Items.Add(m_objclsUSBModusStrings.txt_USBModus_Unknown)
                LB_USBModus.SelectedIndex = 2
            End If
        Catch objException As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns whatever clientName holds after the query, or an empty string if the query throws.
    ''' An empty result leads to the Unknown entry.
    ''' </summary>
    Private Function GetCurrentUSBModus() As String
        Dim r As Boolean, clientName As String = ""
        Try
            r = ProntoLib.USB.GetCurrentClient(clientName)
        Catch objException As Exception
        End Try
        Return clientName
    End Function

    Private Sub SetDefaultUSBModus(ByVal strModus As String)
        Try
            Dim regKey As RegistryKey
            ' If the key is missing, OpenSubKey returns Nothing. SetValue then throws, the error
            ' is passed on to the caller, and no default is saved.
            regKey = Registry.LocalMachine.OpenSubKey("Drivers\USB\FunctionDrivers", True)
            regKey.SetValue("DefaultClientDriver", strModus)
            regKey.Close()
        Catch objException As Exception
            ' Rethrowing lets OnOK report the failure instead of hiding it.
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Any failure, including a missing key or value, yields an empty string.
    ''' </summary>
    Private Function GetDefaultUSBModus() As String
        Dim ret As String = ""
        Try
            Dim regKey As RegistryKey
            regKey = Registry.LocalMachine.OpenSubKey("Drivers\USB\FunctionDrivers", False)
            ret = CStr(regKey.GetValue("DefaultClientDriver"))
            regKey.Close()
        Catch
        End Try
        Return ret
    End Function

    '###################################################################
    'wird bei jedem Aktivieren von Form ausgelöst
    '###################################################################
    Private Sub frmUSBModus_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Try
            m_strUSBModusCurrent = GetCurrentUSBModus()
            SelectCurrentUSBModus()
            LB_USBModus.Focus()
        Catch objException As Exception

        End Try
    End Sub

    '###################################################################
    'Show form
    '###################################################################
    Friend Sub ShowMe()
        LB_USBModus.Focus()
        ' Show is only called when hidden. BringToFront and the base Show then raise an already
        ' visible form.
        If Not Me.Visible Then
            Me.Show()
        End If

        Me.BringToFront()
        MyBase.Show()
    End Sub

#End Region

#Region "On_MenuItemClickEvent"

    ''' <summary>
    ''' Each click on the menu item registered by AppManager reopens this same form.
    ''' </summary>
    Private Sub AppManager_On_MenuItemClick(ByVal mi As System.Windows.Forms.MenuItem) Handles m_AppManager.On_MenuItemClick
        ShowMe()
    End Sub

#End Region

End Class
