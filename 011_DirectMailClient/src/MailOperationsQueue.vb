''' <summary>
''' The operations waiting for the agent, first in first out. RunNextOperation hands the next one to
''' the client (PerformOperation) when the client has none running.
''' </summary>
<CLSCompliant(False)> Public Class MailOperationsQueue
    Private ReadOnly oQueue As New Queue(Of MailOperation)

    Public Event PerformOperation(ByVal emailOperation As MailOperation)

    Public Sub EnqueueOperation(ByVal operation As MailOperation, ByVal oMailClient As MailClient)
        SyncLock oQueue
            oQueue.Enqueue(operation)
        End SyncLock
    End Sub

    Public Function RunNextOperation(ByVal oMailClient As MailClient) As Boolean
        If oMailClient.currentOperation IsNot Nothing OrElse oMailClient.oDirectMUA IsNot Nothing Then Return False
        Dim operation As MailOperation
        SyncLock oQueue
            If oQueue.Count = 0 Then Return False
            operation = oQueue.Dequeue()
        End SyncLock
        RaiseEvent PerformOperation(operation)
        Return True
    End Function

    Public Sub Clear()
        SyncLock oQueue
            oQueue.Clear()
        End SyncLock
    End Sub
End Class
