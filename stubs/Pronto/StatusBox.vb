' Stand-in for the notetaker shell's status box (Pronto.StandardDialogs.StatusBox): it speaks its text,
' runs the caller's work on the interface thread, asks at each poll whether the work is done, and calls
' the caller back when it is (and the box has been up for its minimum time).
Namespace Pronto.StandardDialogs

    Public Class StatusBox

        Public Delegate Sub fnDoWork(ByVal cookie As Object)
        Public Delegate Function fnStatusBox_WorkDone() As Boolean
        Public Delegate Sub fnStatusBoxDone(ByVal result As DialogResult)

        Public Shared Sub Show(ByVal text As String, ByVal speech As String, ByVal doWork As fnDoWork, ByVal cookie As Object, _
                               ByVal isWorkDone As fnStatusBox_WorkDone, ByVal callback As fnStatusBoxDone, _
                               ByVal minimumMs As Integer, ByVal timeoutMs As Integer, ByVal pollMs As Integer)
            Output.Speech(speech)
            Dim until As Date = Date.Now.AddMilliseconds(minimumMs)
            Dim started As Boolean = False
            Dim poll As New Timer
            poll.Interval = Math.Max(1, pollMs)
            AddHandler poll.Tick, Sub()
                                      If Not started Then
                                          started = True
                                          If doWork IsNot Nothing Then doWork(cookie)
                                      End If
                                      If Date.Now < until OrElse (isWorkDone IsNot Nothing AndAlso Not isWorkDone()) Then Return
                                      poll.Dispose()
                                      If callback IsNot Nothing Then callback(DialogResult.OK)
                                  End Sub
            poll.Start()
        End Sub

    End Class

End Namespace
