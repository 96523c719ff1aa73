' Lets other code run delegates on the CTC thread through the standard ISynchronizeInvoke
' contract. BeginInvoke wraps the call in an unstarted task and queues a command that runs it.
' EndInvoke waits on that task for its result. Invoke chains the two unless the caller is already
' on the CTC thread.
Imports System.Runtime.InteropServices
Namespace CTC
<ComVisible(False)> _
Partial Public NotInheritable Class CtcService
    Friend NotInheritable Class SynchronizeInvoke
        Implements ComponentModel.ISynchronizeInvoke

        Friend ReadOnly Property InvokeRequired() As Boolean Implements System.ComponentModel.ISynchronizeInvoke.InvokeRequired
            Get
                Return (Not IsCurrentThread())
            End Get
        End Property

        Friend Function BeginInvoke(ByVal method As System.Delegate, _
               ByVal args() As Object) As IAsyncResult Implements System.ComponentModel.ISynchronizeInvoke.BeginInvoke
            ' The call runs later on the CTC thread, not on the caller's stack; the returned task
            ' ends with its result.
            Dim tskCall As New Task(Of Object)(Function() method.DynamicInvoke(args))
            SubmitCmd(New CmdInvokeDelegate(New Action(AddressOf tskCall.RunSynchronously), Nothing))
            Return tskCall
        End Function

        Friend Function EndInvoke(ByVal result As System.IAsyncResult) As Object Implements System.ComponentModel.ISynchronizeInvoke.EndInvoke
            ' Blocks until the queued task has run. GetAwaiter.GetResult rethrows the task's
            ' exception as is rather than inside an AggregateException. The cast fails for any
            ' result not made by BeginInvoke.
            Return DirectCast(result, Task(Of Object)).GetAwaiter.GetResult
        End Function

        Friend Function Invoke(ByVal method As System.Delegate, _
               ByVal args() As Object) As Object Implements System.ComponentModel.ISynchronizeInvoke.Invoke
            ' On the CTC thread itself, queuing and then waiting would block the very thread that
            ' must run the queue, so the delegate runs directly.
            If Not InvokeRequired Then Return method.DynamicInvoke(args)
            Return EndInvoke(BeginInvoke(method, args))
        End Function

    End Class
End Class
End Namespace
