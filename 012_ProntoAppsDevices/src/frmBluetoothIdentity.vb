' Dialog for viewing and changing the Bluetooth identity name. The constructor localizes the
' controls and messages from an XML language file. MyInit loads the current identity into the text
' box and remembers it. OK rejects an empty name, writes the name back only when it changed, then
' raises Event_Done and hides; Cancel does the same without writing. MyInit must run before the
' dialog is shown so the comparison uses the current value.
Option Explicit On

Imports ProntoLib
Imports Pronto

Public Class frmBluetoothIdentity

    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        MyNew()
    End Sub

    Private WithEvents m_FormReader As Pronto.FormReader
    Public Event Event_Done()
    Private Sub MyNew()
        '-- localisation initialization
        m_FormReader = New FormReader(Me)
        ' Strings is created before LocalizeStrings so there is an object to receive the localized
        ' texts.
        Strings = New clsBluetoothIdentityStrings
        With m_FormReader
            .LocalizeControls("BLUETOOTHDEVICESMANAGER_LANG.XML")
            .LocalizeStrings(Strings, "BLUETOOTHDEVICESMANAGER_LANG.XML")
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With
        TB_BluetoothIdentity.Focus()
    End Sub

    ''' <summary>
    ''' The identity as loaded by MyInit; OnOK compares against it so an unchanged name is not
    ''' written again.
    ''' </summary>
    Dim m_strBTIdentityOld As String = ""

    Public Sub MyInit()
        Try
            ' A Nothing identity is shown as an empty box, which OnOK then refuses until a name is
            ' typed.
            If ProntoLib.BluetoothEx.Identity Is Nothing Then
                m_strBTIdentityOld = ""
            Else
                m_strBTIdentityOld = ProntoLib.BluetoothEx.Identity
            End If
            TB_BluetoothIdentity.Text = m_strBTIdentityOld
            TB_BluetoothIdentity.Focus()
        Catch ex As Exception

        End Try
    End Sub
  Private Sub BT_OK_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_OK.Click
    OnOK()
  End Sub
  Private Sub BT_Cancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
    RaiseEvent Event_Done()
    Me.Hide()
  End Sub


    Private Sub OnOK()
        Try
            ' With an empty name the dialog stays open and Event_Done is not raised; the message
            ' callback puts focus back in the text box.
            If TB_BluetoothIdentity.Text.Length = 0 Then
                Pronto.StandardDialogs.MsgBox.Show(Strings.txt_MSGSetIdentity, StandardDialogs.MsgBox.enButtons.OK, , AddressOf MB_SetIdentityDone)
                Exit Sub
            Else
                If TB_BluetoothIdentity.Text <> m_strBTIdentityOld Then
                    ProntoLib.BluetoothEx.Identity = TB_BluetoothIdentity.Text
                End If
            End If

            RaiseEvent Event_Done()
            Me.Hide()

        Catch ex As Exception
            ' Any failure while setting the identity keeps the dialog open and shows the exception
            ' text instead.
            Pronto.StandardDialogs.MsgBox.Show(ex.Message, StandardDialogs.MsgBox.enButtons.OK, , AddressOf MB_SetIdentityDone)
        End Try
    End Sub

    Private Sub MB_SetIdentityDone(ByVal result As System.Windows.Forms.DialogResult)
        TB_BluetoothIdentity.Focus()
    End Sub

    Private Class clsBluetoothIdentityStrings
        Public txt_MSGSetIdentity As String = "Please set a identity name"
    End Class
    Private Strings As clsBluetoothIdentityStrings
End Class
