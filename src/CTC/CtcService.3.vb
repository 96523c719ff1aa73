Imports System.Runtime.InteropServices
Namespace CTC
<ComVisible(False)> _
Partial Public NotInheritable Class CtcService
    ''' <summary>
    ''' Lets components hand calls to the service by queuing them as commands.
    ''' </summary>
    Friend NotInheritable Class SynchronizeInvoke
        Implements ComponentModel.ISynchronizeInvoke

        ''' <summary>
        ''' True whenever IsCurrentThread reports false.
        ''' </summary>
        Friend ReadOnly Property InvokeRequired() As Boolean Implements System.ComponentModel.ISynchronizeInvoke.InvokeRequired
            Get
                Return (Not IsCurrentThread())
            End Get
        End Property

        Friend Function BeginInvoke(ByVal method As System.Delegate, _
               ByVal args() As Object) As IAsyncResult Implements System.ComponentModel.ISynchronizeInvoke.BeginInvoke
            ' Wraps the delegate and arguments in a CmdInvokeDelegate for SubmitCmd, so the call
            ' runs later, not on the caller's stack.
            SubmitCmd(New CmdInvokeDelegate(method, args))
        End Function

        Friend Function EndInvoke(ByVal result As System.IAsyncResult) As Object Implements System.ComponentModel.ISynchronizeInvoke.EndInvoke
            Return Nothing
        End Function

        Friend Function Invoke(ByVal method As System.Delegate, _
               ByVal args() As Object) As Object Implements System.ComponentModel.ISynchronizeInvoke.Invoke
            Return Nothing
        End Function

    End Class
End Class
End Namespace
