' Stand-in for the notetaker shell's standard dialogs (namespace Pronto.StandardDialogs). A message box
' is a small modal window; its text is spoken ("speech: ..."), and the chosen button goes to the
' caller's callback and is returned.
Namespace Pronto.StandardDialogs

    Public Class MsgBox

        Public Delegate Sub MsgBoxDone(ByVal result As DialogResult)

        ' The callers spell the button sets in several ways; names that mean the same set share a value.
        Public Enum enButtons
            OK = 0
            MB_OK = 0
            _OK = 0
            btOK = 0
            bt_OK = 0
            only_ok = 0
            vbOKOnly = 0
            OKCancel = 1
            ok_cancel = 1
            vbYesNoCancel = 3
            YesNo = 4
            Yes = 4
            Yes_No = 4
            btYesNo = 4
            bt_YesNo = 4
            btJaNein = 4
            PositiveNegative = 4
        End Enum

        Public Enum enDefaultBt
            None = -1
            btNone = -1
            bt1 = 0
            Button1 = 0
            DEFBUTTON1 = 0
            btDefault1 = 0
            Yes = 0
            YesFirst = 0
            btYes = 0
            ok = 0
            bt2 = 1
            Button2 = 1
            Second = 1
            SecondBt = 1
            SecondButton = 1
            MsgB_DefaultButton2 = 1
            _2 = 1
            No = 1
            btNo = 1
            btNo2 = 1
            Negative = 1
            bt3 = 2
            Button3 = 2
            Third = 2
            MsgB_DefaultButton3 = 2
        End Enum

        Public Enum enMessageType
            Information
            InformationDone
            Warning
            WinWarning
            XWarning
            [Error]
        End Enum

        Public Shared Function Show(ByVal text As String, Optional ByVal buttons As enButtons = enButtons.OK, Optional ByVal defaultButton As enDefaultBt = enDefaultBt.bt1, Optional ByVal callback As MsgBoxDone = Nothing) As DialogResult
            Return Show(text, text, buttons, defaultButton, callback)
        End Function

        Public Shared Function Show(ByVal text As String, ByVal speech As String, Optional ByVal buttons As enButtons = enButtons.OK, Optional ByVal defaultButton As enDefaultBt = enDefaultBt.bt1, Optional ByVal callback As MsgBoxDone = Nothing) As DialogResult
            Dim results() As DialogResult
            Select Case buttons
                Case enButtons.OKCancel : results = New DialogResult() {DialogResult.OK, DialogResult.Cancel}
                Case enButtons.YesNo : results = New DialogResult() {DialogResult.Yes, DialogResult.No}
                Case enButtons.vbYesNoCancel : results = New DialogResult() {DialogResult.Yes, DialogResult.No, DialogResult.Cancel}
                Case Else : results = New DialogResult() {DialogResult.OK}
            End Select
            Output.Speech(speech)
            Dim result As DialogResult
            ' Owned by the form that was active when it opened, which gets the keyboard back when it closes.
            Using dlg As New MessageForm(text, results, CInt(defaultButton))
                result = dlg.ShowDialog(Form.ActiveForm)
            End Using
            If result = DialogResult.None Then result = results(results.Length - 1)
            If callback IsNot Nothing Then callback(result)
            Return result
        End Function

        Public Shared Sub ShowMessage(ByVal text As String, Optional ByVal type As enMessageType = enMessageType.Information)
            Show(text)
        End Sub

        ''' <summary>The window of a message box: its text and one button per answer.</summary>
        Public Class MessageForm
            Inherits Form

            Public Sub New(ByVal text As String, ByVal results() As DialogResult, ByVal defaultButton As Integer)
                Me.Name = "MsgBox"
                Me.Text = "Message"
                Me.StartPosition = FormStartPosition.CenterScreen
                Me.ClientSize = New Drawing.Size(320, 120)
                Dim lbl As New Label
                lbl.Text = text
                lbl.SetBounds(10, 10, 300, 60)
                Controls.Add(lbl)
                For i As Integer = 0 To results.Length - 1
                    Dim bt As New Button
                    bt.Text = results(i).ToString()
                    bt.DialogResult = results(i)
                    bt.SetBounds(10 + i * 100, 80, 90, 28)
                    Controls.Add(bt)
                    If i = defaultButton Then Me.AcceptButton = bt
                Next
            End Sub
        End Class

    End Class

End Namespace
