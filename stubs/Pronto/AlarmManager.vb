' Stand-in for the notetaker shell's alarm manager (Pronto.AlarmManager): apps set alarms, each with a
' callback and a cookie. When an alarm's time has come, its callback gets all of its due alarms at once, on
' the interface thread. Between BeginUpdate and EndUpdate no alarm fires.
Namespace Pronto

    Public Class AlarmManager

        Public Delegate Sub AlarmCallback(ByVal items() As clsAlarmItem)

        Public Class clsAlarmItem
            Implements IComparable

            Public ReadOnly time As Date
            Public ReadOnly cookie As Object
            Friend ReadOnly callback As AlarmCallback

            Friend Sub New(ByVal time As Date, ByVal callback As AlarmCallback, ByVal cookie As Object)
                Me.time = time
                Me.callback = callback
                Me.cookie = cookie
            End Sub

            ''' <summary>Alarms are ordered by their time.</summary>
            Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
                Return time.CompareTo(DirectCast(obj, clsAlarmItem).time)
            End Function
        End Class

        Private Shared ReadOnly Alarms As New List(Of clsAlarmItem)
        Private Shared Updating As Integer
        Private Shared Clock As Timer

        Public Shared Sub BeginUpdate()
            Updating += 1
        End Sub

        Public Shared Sub EndUpdate()
            Updating -= 1
            Arm()
        End Sub

        Public Shared Sub ClearAlarms(ByVal callback As AlarmCallback)
            Alarms.RemoveAll(Function(a) a.callback.Equals(callback))
            Arm()
        End Sub

        Public Shared Sub SetAlarm(ByVal time As Date, ByVal callback As AlarmCallback, ByVal cookie As Object)
            Alarms.Add(New clsAlarmItem(time, callback, cookie))
            Arm()
        End Sub

        ''' <summary>Sets the clock to the next alarm, at most a minute ahead so that a changed clock is seen.</summary>
        Private Shared Sub Arm()
            If Updating > 0 Then Return
            If Clock Is Nothing Then
                Clock = New Timer
                AddHandler Clock.Tick, AddressOf Clock_Tick
            End If
            Clock.Enabled = False
            If Alarms.Count = 0 Then Return
            Dim first As Date = Alarms(0).time
            For Each a As clsAlarmItem In Alarms
                If a.time < first Then first = a.time
            Next
            Clock.Interval = CInt(Math.Max(1, Math.Min((first - DateTime.GetLocalTime()).TotalMilliseconds, 60000)))
            Clock.Enabled = True
        End Sub

        Private Shared Sub Clock_Tick(ByVal sender As Object, ByVal e As EventArgs)
            Clock.Enabled = False
            Dim now As Date = DateTime.GetLocalTime()
            Dim due As List(Of clsAlarmItem) = Alarms.FindAll(Function(a) a.time <= now)
            Alarms.RemoveAll(Function(a) a.time <= now)
            While due.Count > 0
                Dim callback As AlarmCallback = due(0).callback
                Dim items As List(Of clsAlarmItem) = due.FindAll(Function(a) a.callback.Equals(callback))
                due.RemoveAll(Function(a) a.callback.Equals(callback))
                callback(items.ToArray())
            End While
            Arm()
        End Sub

    End Class

End Namespace
