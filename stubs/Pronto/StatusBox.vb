' Stand-in for the notetaker shell's status box (Pronto.StandardDialogs.StatusBox): a small window that
' shows and speaks its text while a piece of work runs. Show returns at once; on the interface thread the
' box runs the work, keeps showing for at least minTime ms, then asks fnIsDone every pollTime ms (until
' maxTime ms have passed, when maxTime > 0) and closes, calling the callback with OK.
Namespace Pronto.StandardDialogs

    Public Class StatusBox
        Inherits Form

        Public Delegate Sub fnDoWork(ByVal objCookie As Object)
        Public Delegate Function fnStatusBox_WorkDone() As Boolean
        Public Delegate Sub fnStatusBoxDone(ByVal result As DialogResult)

        Private ReadOnly m_Work As fnDoWork
        Private ReadOnly m_Cookie As Object
        Private ReadOnly m_IsDone As fnStatusBox_WorkDone
        Private ReadOnly m_Done As fnStatusBoxDone
        Private ReadOnly m_MinTime, m_MaxTime As Integer
        Private ReadOnly m_Timer As New Timer
        Private m_Started As Date

        Public Overloads Shared Sub Show(ByVal caption As String, ByVal text As String, ByVal work As fnDoWork, ByVal cookie As Object, ByVal isDone As fnStatusBox_WorkDone, ByVal callback As fnStatusBoxDone, ByVal minTime As Integer, ByVal maxTime As Integer, ByVal pollTime As Integer)
            Output.Speech(text)
            Dim box As New StatusBox(caption, text, work, cookie, isDone, callback, minTime, maxTime, pollTime)
            box.Show()
        End Sub

        Private Sub New(ByVal caption As String, ByVal text As String, ByVal work As fnDoWork, ByVal cookie As Object, ByVal isDone As fnStatusBox_WorkDone, ByVal callback As fnStatusBoxDone, ByVal minTime As Integer, ByVal maxTime As Integer, ByVal pollTime As Integer)
            Me.Name = "StatusBox"
            Me.Text = caption
            Me.ClientSize = New Drawing.Size(320, 60)
            Dim lbl As New Label
            lbl.Text = text
            lbl.SetBounds(10, 10, 300, 40)
            Controls.Add(lbl)
            m_Work = work : m_Cookie = cookie : m_IsDone = isDone : m_Done = callback
            m_MinTime = minTime : m_MaxTime = maxTime
            m_Timer.Interval = Math.Max(1, pollTime)
            AddHandler m_Timer.Tick, AddressOf Poll
            AddHandler Me.Shown, AddressOf RunWork
        End Sub

        Private Sub RunWork(ByVal sender As Object, ByVal e As EventArgs)
            m_Started = Now
            If m_Work IsNot Nothing Then m_Work(m_Cookie)
            m_Timer.Start()
        End Sub

        Private Sub Poll(ByVal sender As Object, ByVal e As EventArgs)
            Dim elapsed As Double = (Now - m_Started).TotalMilliseconds
            If elapsed < m_MinTime Then Return
            If m_IsDone IsNot Nothing AndAlso Not m_IsDone() AndAlso (m_MaxTime <= 0 OrElse elapsed < m_MaxTime) Then Return
            m_Timer.Stop()
            Close()
            If m_Done IsNot Nothing Then m_Done(DialogResult.OK)
        End Sub

    End Class

End Namespace
