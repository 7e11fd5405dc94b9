' Stand-in for the notetaker shell's text editor as apps drive it (module Pronto.Editor.API), used by the
' e-mail client (013): the open files and the foreground one, a window that shows the foreground file's
' text (read out by the FormReader) and holds the menu items apps insert, and the editor's file events.
Namespace Pronto.Editor

    Public Module API

        Public Enum FileFormat
            PlainText
            txtFmt = PlainText
            Microsoft_Rich_Text
            htmlFmt
        End Enum

        ''' <summary>An open file of the editor: its name, format and text.</summary>
        Public Class FileParameters
            Public Enum enFileStatus
                FF_CmdMode = 0
                FF_Neutral = 2
            End Enum

            Public Status As enFileStatus = enFileStatus.FF_Neutral
            Friend Name As String
            Friend Format As FileFormat
            Friend Text As String

            Public Function FullName() As String
                Return Name
            End Function

            Public Function GetText(ByVal format As FileFormat) As String
                If Me Is Foreground Then Text = Window.Box.Text
                Return Text
            End Function

            ''' <summary>Brings the file to the foreground of the editor.</summary>
            Public Sub Show()
                ShowFile(Me)
            End Sub
        End Class

        Public Event On_ForegroundFileChanged(ByVal File As FileParameters)
        Public Event On_FileClosed(ByVal File As FileParameters)
        Public Event Menu_FileClose_Click(ByVal File As FileParameters, ByRef Handled As Boolean)

        Private ReadOnly Files As New List(Of FileParameters)
        Private Foreground As FileParameters
        Private m_Window As EditorWindow

        Private ReadOnly Property Window() As EditorWindow
            Get
                If m_Window Is Nothing Then m_Window = New EditorWindow
                Return m_Window
            End Get
        End Property

        Private Sub ShowFile(ByVal fp As FileParameters)
            Foreground = fp
            Window.Box.Text = fp.Text
            Window.Text = fp.Name
            Window.Show()
            Window.BringToFront()
            Window.Box.Focus()
            RaiseEvent On_ForegroundFileChanged(fp)
        End Sub

        Public Function NewFile(ByVal name As String, ByVal format As FileFormat, ByVal text As String, ByVal bReadOnly As Boolean, ByVal bShow As Boolean) As FileParameters
            Dim fp As New FileParameters
            fp.Name = name
            fp.Format = format
            fp.Text = If(text, "")
            Files.Add(fp)
            fp.Show()
            Return fp
        End Function

        ''' <summary>A new file: the start text, then the file's lines, each behind the line tag.</summary>
        Public Function CreateAnswerFile(ByVal fp As FileParameters, ByVal name As String, ByVal startText As String, ByVal lineTag As String, ByVal lineLength As Integer) As FileParameters
            Dim quoted As New System.Text.StringBuilder(startText)
            For Each line As String In fp.GetText(fp.Format).Replace(vbCrLf, vbCr).Split(CChar(vbCr))
                quoted.Append(lineTag & line & vbCr)
            Next
            Return NewFile(name, fp.Format, quoted.ToString(), False, True)
        End Function

        Public Function GetForegroundFile() As FileParameters
            Return Foreground
        End Function

        ''' <summary>The app takes over the foreground file; the editor keeps it open.</summary>
        Public Sub OccupyForegroundFile()
        End Sub

        Public Sub CloseFile(ByVal fp As FileParameters)
            If fp Is Nothing OrElse Not Files.Remove(fp) Then Return
            If fp Is Foreground Then
                Foreground = Nothing
                If Files.Count > 0 Then
                    Files(Files.Count - 1).Show()
                Else
                    Window.Hide()
                    RaiseEvent On_ForegroundFileChanged(Nothing)
                End If
            End If
            RaiseEvent On_FileClosed(fp)
        End Sub

        ''' <summary>Puts an app's menu item into the editor's menu.</summary>
        Public Sub InsertMenuItem(ByVal mi As MenuItem, ByVal locFile As String, ByVal key As String)
            Window.Menu.MenuItems.Add(mi)
        End Sub

        Private Sub FileCloseClicked()
            Dim handled As Boolean = False
            RaiseEvent Menu_FileClose_Click(Foreground, handled)
            If Not handled Then CloseFile(Foreground)
        End Sub

        ''' <summary>The editor's window: the foreground file's text and the editor's menu.</summary>
        Private Class EditorWindow
            Inherits Form

            Public ReadOnly Box As New Controls.TextBox

            Public Sub New()
                Name = "Editor"
                ClientSize = New Drawing.Size(320, 200)
                Box.Multiline = True
                Box.Dock = DockStyle.Fill
                Controls.Add(Box)
                Menu = New MainMenu
                Dim miFile As New MenuItem("File")
                miFile.MenuItems.Add("Close", AddressOf FileClose_Click)
                Menu.MenuItems.Add(miFile)
                Dim reader As New FormReader(Me)
            End Sub

            Private Sub FileClose_Click(ByVal sender As Object, ByVal e As EventArgs)
                FileCloseClicked()
            End Sub
        End Class

    End Module

End Namespace
