' Stand-in for the notetaker shell's file dialogs (Pronto.StandardDialogs SaveAsDlg and OpenFileDlg): a
' small window to type a file name (save) or to pick one of the folder's files (open). The choice goes to
' the done event as a full path.
Namespace Pronto.StandardDialogs

    Public Class SaveAsDlg
        Inherits Form

        Public Enum enButton
            OK
            Save = OK
            Cancel
        End Enum

        Public Event done(ByVal result As enButton, ByVal fullname As String)
        Public Directory As String = ""
        Private ReadOnly TB_Name As New TextBox

        Public Sub New()
            Text = "save as"
            ' The path is joined with the device's backslash, as the callers split it there.
            FileDialog.Build(Me, TB_Name, Sub(ok) RaiseEvent done(If(ok, enButton.OK, enButton.Cancel), IO.Path.Combine(Directory, TB_Name.Text).Replace("/"c, "\"c)))
        End Sub

        Public Overloads Sub Show(ByVal name As String)
            TB_Name.Text = name
            MyBase.Show()
            TB_Name.Focus()
        End Sub
    End Class

    Public Class OpenFileDlg
        Inherits Form

        Public Enum enButton
            OK
            Cancel
        End Enum

        Public Class clsFileFilter
            Public FileSearchPattern As String = "*"
        End Class

        Public Event done(ByVal result As enButton, ByVal fullname As String)
        Public Directory As String = ""
        Public ReadOnly FileFilter As New clsFileFilter
        Private ReadOnly LB_Files As New ListBox

        Public Sub New()
            Text = "open"
            FileDialog.Build(Me, LB_Files, Sub(ok) RaiseEvent done(If(ok AndAlso LB_Files.SelectedIndex >= 0, enButton.OK, enButton.Cancel), IO.Path.Combine(Directory, CStr(LB_Files.SelectedItem))))
        End Sub

        Public Overloads Sub Show()
            LB_Files.Items.Clear()
            If IO.Directory.Exists(Directory) Then
                For Each f As String In IO.Directory.GetFiles(Directory, FileFilter.FileSearchPattern)
                    LB_Files.Items.Add(IO.Path.GetFileName(f))
                Next
            End If
            If LB_Files.Items.Count > 0 Then LB_Files.SelectedIndex = 0
            MyBase.Show()
            LB_Files.Focus()
        End Sub
    End Class

    Friend Class FileDialog
        ''' <summary>Lays out the dialog's field with OK and cancel; a button hides the dialog and reports.</summary>
        Friend Shared Sub Build(ByVal dlg As Form, ByVal field As Control, ByVal answer As Action(Of Boolean))
            dlg.ClientSize = New Drawing.Size(320, 200)
            field.SetBounds(10, 10, 300, 140)
            dlg.Controls.Add(field)
            For Each ok As Boolean In New Boolean() {True, False}
                Dim bt As New Button
                Dim isOk As Boolean = ok
                bt.Text = If(ok, "OK", "cancel")
                bt.SetBounds(If(ok, 10, 110), 160, 90, 28)
                AddHandler bt.Click, Sub()
                                         dlg.Hide()
                                         answer(isOk)
                                     End Sub
                dlg.Controls.Add(bt)
                If ok Then dlg.AcceptButton = bt Else dlg.CancelButton = bt
            Next
            Dim reader As New FormReader(dlg)
        End Sub
    End Class

End Namespace
