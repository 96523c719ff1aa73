Imports RRAutoLib.Scripting

Namespace CTC
''' <summary>
''' Models a simple sensor in a CTC system.
''' </summary>
<Serializable()> _
Partial Public NotInheritable Class Sensor
    Inherits CtcObjectBase
    Implements Scripting.ISupportsScriptEvents

    ''' <summary>
    ''' Sets the design and current state of the <see cref="Sensor"/>.
    ''' </summary>
    Friend Overloads Async Function SetStateOnCtc(ctcValue As enuState, arg As ScriptArguments, thrdSource As Threading.Thread) As Task
        ' if we already have this state, only report it...
        If ctcValue = _enuState Then
            ' An unchanged state posts only this message: no change notification and no
            ' StateChanged scripts or event. StateReported scripts and event below still run in
            ' both cases, so every call is reported.
            CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("[{0}] already set to [{1}].", Me.ToString, _enuState.ToString))
        Else
            ' update the state...
            _enuState = ctcValue
            ' report that our object definition has been modified...
            Me.NotifyObjectChanged(Me)
            ' report our state change to the CTC service...
            CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("[{0}] has been set to [{1}].", Me.ToString, _enuState.ToString))
            ' invoke scripts attached to the state changed event...
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateChanged", arg, thrdSource))
            ' then raise the state changed event...
            Me.RaiseStateChangedEvent(arg)
        End If
        ' invoke scripts attached to the state reported event...
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateReported", arg, thrdSource))
        ' and finally the state reported event...
        Me.RaiseStateReportedEvent(arg)
    End Function

End Class
End Namespace
