' Stand-in for the notetaker's speech synthesizer and braille display output: what the shell would
' speak or show is printed as "speech: <text>" and "braille: <text>" lines, so a run can be read.
Namespace Pronto

    Public NotInheritable Class Output

        Private Shared ReadOnly Lock As New Object

        Public Shared Sub Speech(ByVal text As String)
            Write("speech: ", text)
        End Sub

        Public Shared Sub Braille(ByVal text As String)
            Write("braille: ", text)
        End Sub

        Private Shared Sub Write(ByVal prefix As String, ByVal text As String)
            SyncLock Lock
                Console.WriteLine(prefix & text)
                Console.Out.Flush()
            End SyncLock
        End Sub

    End Class

End Namespace
