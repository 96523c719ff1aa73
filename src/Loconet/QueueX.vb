Namespace Loconet

    ''' <summary>A first-in first-out queue from which a queued item can also be removed.</summary>
    Friend Class QueueX(Of T)
        Inherits LinkedList(Of T)

        Public Sub Enqueue(ByVal objItem As T)
            AddLast(objItem)
        End Sub

        Public Function Dequeue() As T
            ' Callers check Count first.
            Dim objItem As T = First.Value
            RemoveFirst()
            Return objItem
        End Function

    End Class

End Namespace
