' Members of the notetaker shell's file dialogs (stand-in) that the playlist editor (004) sets beyond
' stubs/Pronto/FileDialogs.vb: the open dialog can list the folder's subfolders to pick one, and the
' save dialog takes the folders it allows, its default extension and whether it asks before
' overwriting; the stand-in saves where the name says.
Namespace Pronto.StandardDialogs

    Partial Public Class OpenFileDlg

        Partial Public Class clsFileFilter
            Public ShowFoldersOnly As Boolean
        End Class

        Protected Overrides Sub OnVisibleChanged(ByVal e As EventArgs)
            If Visible AndAlso FileFilter.ShowFoldersOnly Then
                LB_Files.Items.Clear()
                If IO.Directory.Exists(Directory) Then
                    For Each d As String In IO.Directory.GetDirectories(Directory)
                        LB_Files.Items.Add(IO.Path.GetFileName(d))
                    Next
                End If
                If LB_Files.Items.Count > 0 Then LB_Files.SelectedIndex = 0
            End If
            MyBase.OnVisibleChanged(e)
        End Sub

    End Class

    Partial Public Class SaveAsDlg

        Public Class clsFileFilter
            Public AllowedPathes As ArrayList
            Public ShowAllowedPathOnly As Boolean
        End Class

        Public ReadOnly FileFilter As New clsFileFilter
        Public OverwritePrompt_SaveButton As Boolean
        Public DefaultExt As String

    End Class

End Namespace
