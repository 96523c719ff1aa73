Imports RRAutoLib.Scripting

Namespace CTC
''' <summary>
''' Models the behavior of a locally or remotely controlled Signal device.
''' </summary>
<Serializable()>
Partial Public NotInheritable Class Signal
    Inherits CtcObjectBase
    Implements _
        CTC.IPkStates, _
        CTC.ITopLayer, _
        Scripting.ISupportsScriptEvents, _
        CTC.ISwBrdOperable

    ''' <summary>
    ''' Calls the default operating method of the underlying hardware. This method must
    ''' be utilized to manually operate the device in most cases.
    ''' </summary>
    Friend Overrides Async Function OperatePressOnCtc(thrdSource As Threading.Thread) As Task(Of Boolean)
        ' dispatch the message to attached scripts...
        Dim be As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, thrdSource)
        ' A press never changes the aspect. Scripts are notified, ReqCancel is not read, and the
        ' result is True whatever the scripts do.
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(be)
        ' we are assuming success...
        Return True
    End Function

    ''' <summary>
    ''' Invokes the next configured aspect Of the Signal.
    ''' </summary>
    Friend Overrides Async Function OperateReleaseOnCtc(thrdSource As Threading.Thread) As Task(Of Boolean)
        ' tell our controller to obtain the next configured state, dispatching message...
        Dim be As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, thrdSource)
        ' Scripts run before the next aspect is looked up, so a script can set ReqCancel and stop
        ' the advance.
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(be)
        ' do not proceed if the script cancels this flag...
        If be.ReqCancel.Value Then
            CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", Me.ToString))
            ' A canceled release counts as handled, not failed, so the caller gets True with the
            ' aspect unchanged.
            Return True
        End If
        ' get the next state...
        Dim objState As SignalAspect = Me.States.NextState
        ' With no next aspect there is nothing to set, and this still reports success.
        If objState Is Nothing Then Return True
        ' attempt to change it...
        Return Await Me.SetAspectOnCtc(objState, objState.Name, thrdSource)
    End Function

    ''' <summary>
    ''' Command the CTC service to set the current aspect of the Signal to the aspect specified 
    ''' by the ctcValue parameter.
    ''' </summary>
    ''' <param name="ctcValue">The desired aspect to assign to this Signal.</param>
    ''' <remarks>This is how we interface with local model trains to respond to an operating
    ''' Signal's status change.</remarks>
    Friend Async Function SetAspectOnCtc(ctcValue As SignalAspect, aspectName As String, thrdSource As Threading.Thread) As Task(Of Boolean)
        ' instruct our state controller to set it state directly...
        If Await _objStates.SetStateValidate(ctcValue, aspectName, thrdSource) Then
            ' The aspect is applied only after validation passes, and the result of applying it is
            ' returned.
            Return Await _objStates.SetStatePerform(ctcValue, False, thrdSource)
        End If
        ' Validation rejected the aspect, so it stays as it was.
        Return False
    End Function

End Class

End Namespace
