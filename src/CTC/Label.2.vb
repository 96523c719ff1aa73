Imports RRAutoLib.Scripting

Namespace CTC
''' <summary>
''' Defines a simple label object. Labels are optionally attached to layers (a 
''' switchboard is an example of a layer).
''' </summary>
<Serializable()> _
Partial Public NotInheritable Class Label
    Inherits CtcObjectBase
    Implements _
        CTC.ITopLayer, _
        Scripting.ISupportsScriptEvents, _
        CTC.ISwBrdOperable

    ''' <summary>
    ''' Dispatches the attempt to activate the label to attached scripts.
    ''' </summary>
    Friend Overrides Async Function OperatePressOnCtc(thrdSource As Threading.Thread) As Task(Of Boolean)
        ' Labels hold no state, so pressing only notifies attached scripts.
        Dim ea As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, thrdSource)
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(ea)
        ' Always True. ReqCancel is not read, since there is nothing to cancel.
        Return True
    End Function

    ''' <summary>
    ''' Dispatches the attempt to deactivate the label to attached scripts.
    ''' </summary>
    Friend Overrides Async Function OperateReleaseOnCtc(thrdSource As Threading.Thread) As Task(Of Boolean)
        Dim ea As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, thrdSource)
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(ea)
        ' Always True, as with press. Scripts get no chance to report failure.
        Return True
    End Function

End Class
End Namespace
