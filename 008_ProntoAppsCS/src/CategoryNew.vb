' Asks for a new category name and reports it through done. Show clears the box, OK sends OK with
' the typed text, and Cancel sends Cancel with an empty string. Both buttons then hide the form so
' it can be shown again.
Imports Pronto

Public Class CategoryNew

    Private WithEvents FormReader As Pronto.FormReader
    Event done(ByVal result As DialogResult, ByVal cat As String)


    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.
        MyNew()
    End Sub

    Private Sub MyNew()
        FormReader = New Pronto.FormReader(Me, False)
        With FormReader
            .LocalizeControls("Calendar.xml", Nothing)
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)
        End With
    End Sub

    Public Overloads Sub Show()
        ' Cleared on each Show so a reused form never offers the previous name.
        TB_NewCategory.Text = ""
        TB_NewCategory.Focus()
        ActiveControl = TB_NewCategory
        MyBase.Show()
    End Sub

    Private Sub Bt_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        RaiseEvent done(DialogResult.OK, TB_NewCategory.Text)
        Me.Hide()
    End Sub

    Private Sub BtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        RaiseEvent done(DialogResult.Cancel, "")
        Me.Hide()
    End Sub

End Class
