' Stand-in for the notetaker shell's file list box (FormReader.InitFileListBox, clsFileListBox), which the
' voice recorder (010) shows its recordings in: a list box that holds the folders and then the files of
' a folder, each in name order, and tells its owner when one is activated (Enter or a double click).
Imports System.Linq

Namespace Pronto

    Partial Public Class FormReader

        Public Function InitFileListBox(ByVal lb As ListBox) As clsFileListBox
            Return New clsFileListBox(lb)
        End Function

        Public Class clsFileListBox

            ''' <summary>An entry of the list: a folder or a file; the list shows its name.</summary>
            Public Class clsFileProps
                Public ReadOnly isFolder As Boolean
                Public ReadOnly fi As IO.FileSystemInfo
                Public Sub New(ByVal fi As IO.FileSystemInfo)
                    Me.fi = fi
                    isFolder = TypeOf fi Is IO.DirectoryInfo
                End Sub
                Public Overrides Function ToString() As String
                    Return fi.Name
                End Function
            End Class

            Public Class FilterSettings
                Public FileSearchPattern As String = "*"
            End Class

            Public Event File_Activated(ByVal fp As clsFileProps, ByRef consumed As Boolean)

            Public AllowMarking As Boolean = True
            Public RefreshOnFilelistChange As Boolean
            ''' <summary>The folder shown, with a trailing backslash.</summary>
            Public actualpath As String = "\"
            Public ReadOnly FileFilter As New FilterSettings
            Private WithEvents LB As ListBox

            Public Sub New(ByVal lb As ListBox)
                Me.LB = lb
            End Sub

            Public Function GetListBox() As ListBox
                Return LB
            End Function

            ''' <summary>Reads the folder again; the selected name stays selected when asked and still there.</summary>
            Public Sub refresh(ByVal TryKeepSelection As Boolean, ByVal announce As Boolean)
                Dim selected As String = If(TryKeepSelection AndAlso LB.SelectedItem IsNot Nothing, LB.SelectedItem.ToString(), Nothing)
                LB.Items.Clear()
                Dim dir As New IO.DirectoryInfo(actualpath)
                If dir.Exists Then
                    For Each d As IO.DirectoryInfo In dir.GetDirectories().OrderBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase)
                        LB.Items.Add(New clsFileProps(d))
                    Next
                    For Each f As IO.FileInfo In dir.GetFiles(FileFilter.FileSearchPattern).OrderBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase)
                        LB.Items.Add(New clsFileProps(f))
                    Next
                End If
                For i As Integer = 0 To LB.Items.Count - 1
                    If LB.Items(i).ToString() = selected Then LB.SelectedIndex = i
                Next
            End Sub

            Private Sub Activate()
                If LB.SelectedItem Is Nothing Then Return
                Dim consumed As Boolean = False
                RaiseEvent File_Activated(DirectCast(LB.SelectedItem, clsFileProps), consumed)
            End Sub

            Private Sub LB_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles LB.KeyDown
                If e.KeyCode = Keys.Enter Then Activate()
            End Sub

            Private Sub LB_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles LB.DoubleClick
                Activate()
            End Sub

        End Class

    End Class

End Namespace
