' Stand-in for the notetaker shell's audio arbiter (Pronto.Audio.clsAudioIfc, pause, Callback), which the
' voice recorder (010) calls: one queue of audio jobs for all apps, played one after the other. A job
' asked for with request gets the audio by StartAud and hands it back with released; a pause job waits
' its milliseconds and then calls its callback. A PT_0_NOTIFY request (the FM radio's) only registers
' to be told and does not wait in the queue. Nothing here takes the audio away from a job (no PauseAud
' or StopAud).
Namespace Pronto.Audio

    Public Delegate Sub Callback(ByVal oCookie As Object)

    Public Class clsAudioIfc

        Public Event StartAud(ByVal num As Integer)
        Public Event PauseAud(ByVal num As Integer)
        Public Event StopAud(ByVal num As Integer)
        Public Event SetVolume(ByVal num As Integer, ByVal vol As Integer)

        Private Class Job
            Public Num As Integer
            Public Owner As clsAudioIfc
            Public Ms As Integer
            Public Done As Callback
            Public Cookie As Object
        End Class

        Private Shared ReadOnly Queue As New List(Of Job)
        Private Shared Active As Job
        Private Shared LastNum As Integer
        Private Shared Running As Boolean

        ''' <summary>Queues an audio job of this owner; StartAud(num) tells when it has the audio (at once when the queue is free).</summary>
        Public Function request(ByVal priority As enPriority, ByVal unerasable As Boolean, ByVal wait As Boolean, ByVal cookie As Object) As Integer
            If priority = enPriority.PT_0_NOTIFY Then LastNum += 1 : Return LastNum
            Return Add(New Job With {.Owner = Me})
        End Function

        ''' <summary>The job hands the audio back: done (remove) or to be started again later.</summary>
        Public Sub released(ByVal num As Integer, ByVal remove As Boolean)
            Dim j As Job = Queue.Find(Function(x) x.Num = num)
            If j Is Nothing Then Return
            If remove Then Queue.Remove(j)
            If Active Is j Then Active = Nothing
            Advance()
        End Sub

        Private Shared Function Add(ByVal j As Job) As Integer
            LastNum += 1
            j.Num = LastNum
            Queue.Add(j)
            Advance()
            Return j.Num
        End Function

        ''' <summary>Starts the first waiting job once the audio is free; pause jobs run their callback and leave.</summary>
        Private Shared Sub Advance()
            If Running Then Return
            Running = True
            Try
                While Active Is Nothing AndAlso Queue.Count > 0
                    Dim j As Job = Queue(0)
                    If j.Owner IsNot Nothing Then
                        Active = j
                        j.Owner.Raise(j.Num)
                    ElseIf j.Ms > 0 Then
                        Active = j
                        Dim t As New Timer With {.Interval = j.Ms}
                        AddHandler t.Tick, Sub()
                                               t.Dispose()
                                               j.Ms = 0
                                               Active = Nothing
                                               Advance()
                                           End Sub
                        t.Start()
                    Else
                        Queue.Remove(j)
                        If j.Done IsNot Nothing Then j.Done(j.Cookie)
                    End If
                End While
            Finally
                Running = False
            End Try
        End Sub

        Private Sub Raise(ByVal num As Integer)
            RaiseEvent StartAud(num)
        End Sub

        Friend Shared Function NewPause(ByVal ms As Integer, ByVal done As Callback, ByVal cookie As Object) As Integer
            Return Add(New Job With {.Ms = ms, .Done = done, .Cookie = cookie})
        End Function

    End Class

    Partial Public Module AudioFunctions

        ''' <summary>Queues a pause of ms milliseconds behind the audio jobs; then the callback gets the cookie.</summary>
        Public Sub pause(ByVal ms As Integer, ByVal done As Callback, ByVal cookie As Object)
            clsAudioIfc.NewPause(ms, done, cookie)
        End Sub

    End Module

End Namespace
