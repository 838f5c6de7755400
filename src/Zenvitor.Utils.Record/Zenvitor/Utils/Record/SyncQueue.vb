' Wraps a queue so that enqueueing and dequeueing share one lock. Dequeue returns the default
' value of T on an empty queue instead of throwing.
Namespace Zenvitor.Utils.Record
Public Class SyncQueue(Of T)
    Private dataQueue As New Queue(Of T)
    Private mutexObj As New DataObject

    Public Class DataObject
        Public value As Integer
    End Class

    Public ReadOnly Property Count() As Integer
        Get
            Return dataQueue.Count
        End Get
    End Property

    Public Sub Enqueue(ByRef data As T)
        SyncLock mutexObj
            dataQueue.Enqueue(data)
        End SyncLock
    End Sub

    Public Function Dequeue() As T
        SyncLock mutexObj
            If dataQueue.Count > 0 Then
                Return dataQueue.Dequeue()
            End If
        End SyncLock

        Return Nothing
    End Function
End Class
End Namespace
