' Command that stores a delegate and its arguments. When the CTC service runs it through
' ICmdExecute, it calls the delegate late-bound with DynamicInvoke.
Namespace CTC

Friend NotInheritable Class CmdInvokeDelegate
    Implements ICmdExecute

    Private _objMethod As [Delegate]
    Private _objArgs As Object()

    Friend Sub New(ByVal objMethod As [Delegate], ByVal objArgs As Object())

        _objMethod = objMethod
        _objArgs = objArgs

    End Sub

    Friend Sub Execute()

        _objMethod.DynamicInvoke(_objArgs)

    End Sub

    Private Sub ICmdExecute_Execute() Implements ICmdExecute.Execute

        Me.Execute()

    End Sub

End Class

End Namespace
