''' <summary>
''' A non-modal search dialog. Show copies a clsFindParam into the text box and check boxes and
''' focuses the search text. OK builds a new clsFindParam from the controls and raises done with OK.
''' Cancel raises done with Cancel and Nothing, so handlers must check the result before reading the
''' parameter. The form does not close itself; the done handler decides what happens next.
''' </summary>
Public Class Find

    Public Event done(ByVal result As DialogResult, ByVal param As clsFindParam)




    Private WithEvents FormReader As Pronto.FormReader

    Public Sub New()
        InitializeComponent()
        MyNew()
    End Sub

    Private Sub MyNew()
        ' Loads the control texts from Calendar.xml and binds the OK and Cancel buttons as the
        ' default and cancel buttons.
        FormReader = New Pronto.FormReader(Me, False)

        With FormReader
            .LocalizeControls("Calendar.xml", Nothing)
            .SetDefaultButton(BT_OK)
            .SetCancelButton(BT_Cancel)

        End With
    End Sub

    Public Sub Show(ByVal p As clsFindParam)
        TB_SearchFor.Text = p.SearchFor
        CB_Subject.Checked = p.InSubject
        CB_Location.Checked = p.InLocation
        CB_backwards.Checked = p.backw
        Focus()
        TB_SearchFor.Focus()
        ActiveControl = TB_SearchFor
        MyBase.Show()
    End Sub


    Private Sub Bt_OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_OK.Click
        SaveAndExit()
    End Sub

    Private Sub BtCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BT_Cancel.Click
        cancel()
    End Sub

    Private Sub SaveAndExit()
        Dim p As New clsFindParam
        With p
            .SearchFor = TB_SearchFor.Text
            .InSubject = CB_Subject.Checked
            .InLocation = CB_Location.Checked
            .backw = CB_backwards.Checked
        End With
        RaiseEvent done(DialogResult.OK, p)
    End Sub
    Private Sub cancel()
        RaiseEvent done(DialogResult.Cancel, Nothing)
    End Sub

End Class
''' <summary>
''' The defaults search forward in both subject and location.
''' </summary>
Public Class clsFindParam
    Public SearchFor As String = ""
    Public InSubject As Boolean = True
    Public InLocation As Boolean = True
    Public backw As Boolean = False
End Class
