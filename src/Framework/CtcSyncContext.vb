' SyncContext variant whose sync thread is the CTC service thread. OnSyncThread asks CtcService,
' BeginInvoke queues the delegate as a CmdInvokeDelegate command, and Invoke always throws, so
' only asynchronous marshaling is available.
Imports RRAutoLib.CTC

Namespace Framework
Friend NotInheritable Class CtcSyncContext
    Inherits SyncContext

    Public Sub New()

    End Sub

    Public Overrides ReadOnly Property OnSyncThread() As Boolean
        Get

            Return CtcService.IsCurrentThread()

        End Get
    End Property

    Public Overrides Sub Invoke(ByVal delMethod As System.Delegate, ByVal objArgs As Object())

        Throw New ApplicationException("CtcSyncContext.Invoke() has not been implemented and should not be used.")

    End Sub


    Public Overrides Sub BeginInvoke(ByVal delMethod As System.Delegate, ByVal objArgs As Object())

        CtcService.SubmitCmd(New CmdInvokeDelegate(delMethod, objArgs))

    End Sub


End Class
End Namespace
