' Shows a pick list of phone numbers for sending an SMS or placing a call, and reports the choice
' through an event. Init_frmAppPhoneNumbers must run before showing: it fills the list from the
' shared current-number collection and remembers the mode. On_OK stores the chosen index as that
' collection's current id, raises the event with number, name and mode, then hides the form for
' reuse.
Imports Pronto
Imports ProntoLib

Public Class frmPhoneNumbers
    Inherits System.Windows.Forms.Form

    Private WithEvents FormReader As Pronto.FormReader

    Private boInitStrings As Boolean = False

    ''' <summary>
    ''' Set by Init_frmAppPhoneNumbers and passed back unchanged in the OK event, so the listener
    ''' knows which action the pick is for.
    ''' </summary>
    Private enCurrentModus As enModus = enModus.UNINIT

    Enum enModus
        UNINIT
        SMSSEND
        PHONECALL
    End Enum


    Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()


        MyNew()

    End Sub

    Private Sub MyNew()
        ' Create a new FormReader for this form
        FormReader = New Pronto.FormReader(Me, False)
        ' Tell the form where the XML file can be found, Localize the Controls, Set the Default Button, use Default Cancel Button
        With FormReader
            .LocalizeControls("Phone.XML", Nothing)

            .SetDefaultButton(OKButton)
            .SetCancelButton(CancelButton)

        End With

    End Sub


    Public Event Event_PhoneNumbers_OnOK(ByVal strPhoneNo As String, ByVal strShow As String, ByVal enModusPara As enModus)


    Public Sub Init_frmAppPhoneNumbers(ByVal enModusPara As enModus)
        Dim objclsCurrentPhoneNumberData As clsCurrentPhoneNumberData

        Try

            enCurrentModus = enModusPara

            ListBoxPhoneNo.Items.Clear()

            ' List positions match collection positions one to one, which On_OK relies on to map
            ' the selected index back to an entry.
            For Each objclsCurrentPhoneNumberData In clsPhoneGlobal.objvsclsCurrentPhoneNumber.aryLiCurrentPhoneNumber
                ListBoxPhoneNo.Items.Add(vsclsCurrentPhoneNumber.MakePhoneNoDisplay(objclsCurrentPhoneNumberData.PhoneNumber, objclsCurrentPhoneNumberData.PhoneNumberName))
            Next

            ' Restores the last chosen entry; if the stored id is out of range the exception is
            ' swallowed and the list keeps no selection.
            ListBoxPhoneNo.SelectedIndex = clsPhoneGlobal.objvsclsCurrentPhoneNumber.intCurrentPhoneNumberId

        Catch
        End Try


        If boInitStrings = False Then
            boInitStrings = True
        End If


        ListBoxPhoneNo.Focus()
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        On_Cancel()
    End Sub

    Private Sub On_Cancel()
        Me.Hide()
    End Sub

    Private Sub OKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKButton.Click
        On_OK()
    End Sub


    Private Sub On_OK()
        Dim intIndex As Integer
        Dim str As String = ""
        Dim strShow As String = ""

        intIndex = ListBoxPhoneNo.SelectedIndex

        Try
            ' With nothing selected, the event is still raised but carries empty strings.
            If intIndex <> -1 Then
                clsPhoneGlobal.objvsclsCurrentPhoneNumber.intCurrentPhoneNumberId = intIndex
                str = CType(clsPhoneGlobal.objvsclsCurrentPhoneNumber.aryLiCurrentPhoneNumber(intIndex), clsCurrentPhoneNumberData).PhoneNumber

                strShow = CType(clsPhoneGlobal.objvsclsCurrentPhoneNumber.aryLiCurrentPhoneNumber(intIndex), clsCurrentPhoneNumberData).PhoneNumberName
            End If
        Catch
        End Try

        RaiseEvent Event_PhoneNumbers_OnOK(str, strShow, enCurrentModus)

        ' Hiding rather than closing keeps the instance alive for the next Init call.
        Me.Hide()
    End Sub

    Private Sub SCOnListBoxPhoneNo()
        ListBoxPhoneNo.Focus()
    End Sub

    Private Sub MenuItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On_OK()
    End Sub

    Private Sub MenuItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        On_Cancel()
    End Sub

    Private Sub MenuItem4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MI_PhonenumberChoice.Click
        ListBoxPhoneNo.Focus()
    End Sub

End Class
