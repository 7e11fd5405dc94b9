' Shows the AT commands sent before dialing a RAS connection and lets the user change them,
' reporting the outcome through Event_Done. The caller first calls InitAdd_frmEditRASExt
' (editable) or InitEdit_frmEditRASExt (read-only, OK hidden) and then shows the form. Both
' buttons raise Event_Done and then hide the form instead of closing it, so the same instance can
' be initialised and shown again.
Option Explicit On 

Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO.Ports
Imports System.EventArgs
Imports System.Convert
Imports system.net
Imports system.net.Sockets


Imports Pronto
Imports ProntoLib.Win32
Imports Intelliprog.Net.CESerial
Imports Intelliprog.Net
Imports Pronto.Utils.CultureManager 'used for parsing double values according to specific culture


Imports ProntoLib

Public Class frmEditRASExt
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        MyNew()
    End Sub

#End Region

#Region " Private Storage "
    ''' <summary>
    ''' Localizes the controls from the GPRS language file and assigns the OK and Cancel buttons as
    ''' the form's default and cancel buttons.
    ''' </summary>
    Private WithEvents FormReader As Pronto.FormReader

    Private strRASConnectionName As String
    ''' <summary>
    ''' Text passed in at initialisation, kept so that OK can tell whether the user actually changed
    ''' anything.
    ''' </summary>
    Private strATCommandsBeforeDialingOrg As String

    ''' <summary>
    ''' Set by each Init method, and only when True can OK report a change.
    ''' </summary>
    Private boAddModus As Boolean = False

#End Region


#Region " Public Events "
    ''' <summary>
    ''' Whenever boOK is False, both strings are empty, so a handler should read them only when boOK
    ''' is True.
    ''' </summary>
    Public Event Event_Done(ByVal boOK As Boolean, ByVal strRASConnectionName As String, ByVal strPreDialATCommands As String)

#End Region

#Region " New "
    Private Sub MyNew()
        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("GPRS_LANG.XML", Nothing)
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With
        'MUST BE SET AFTER FormReader, else the dynamic context menu is not provided automatically
        TB_ATCommandsBeforeDialing.NonLiteraryContext = True
    End Sub
#End Region

#Region " InitForm AddModus "
    Public Sub InitAdd_frmEditRASExt(ByVal strRASConnectionNamePara As String, ByVal strATCommandsBeforeDialingPara As String)
        Try
            boAddModus = True

            BT_OK.Enabled = True
            BT_OK.Visible = True
            TB_ATCommandsBeforeDialing.ReadOnly = False

            strRASConnectionName = strRASConnectionNamePara
            strATCommandsBeforeDialingOrg = strATCommandsBeforeDialingPara

            TB_ATCommandsBeforeDialing.Text = strATCommandsBeforeDialingPara
            TB_ATCommandsBeforeDialing.Focus()

        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region " InitForm EditModus "
    Public Sub InitEdit_frmEditRASExt(ByVal strRASConnectionNamePara As String, ByVal strATCommandsBeforeDialingPara As String)
        Try
            boAddModus = False

            ' Here OK is hidden and the text box is read-only, so Cancel is the only way out and
            ' it reports no change.
            BT_OK.Enabled = False
            BT_OK.Visible = False
            TB_ATCommandsBeforeDialing.ReadOnly = True

            strRASConnectionName = strRASConnectionNamePara
            strATCommandsBeforeDialingOrg = strATCommandsBeforeDialingPara

            TB_ATCommandsBeforeDialing.Text = strATCommandsBeforeDialingPara
            TB_ATCommandsBeforeDialing.Focus()

        Catch ex As Exception
        End Try
    End Sub
#End Region


#Region " Control Buttons "
    Private Sub BT_Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        RaiseEvent Event_Done(False, "", "")
        ' Hiding keeps the instance and its FormReader alive for the next Init call.
        Me.Hide()
        Return
    End Sub

    Private Sub BT_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        If boAddModus = False Then
            RaiseEvent Event_Done(False, "", "")
            Me.Hide()
            Return
        End If
        ' With an original text of "ATZ", leaving it as is reports False, while changing it to
        ' "AT&F" reports True together with the connection name and "AT&F".
        If (strATCommandsBeforeDialingOrg = TB_ATCommandsBeforeDialing.Text) = True Then
            RaiseEvent Event_Done(False, "", "")
        Else
            RaiseEvent Event_Done(True, strRASConnectionName, TB_ATCommandsBeforeDialing.Text)
        End If
        Me.Hide()
        Return
    End Sub
#End Region

End Class
