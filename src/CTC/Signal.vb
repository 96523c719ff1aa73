#Region " Imports "
Imports RRAutoLib.Scripting
#End Region

Namespace CTC

#Region " Signal "
    ''' <summary>
    ''' Signals are CTC objects that are used for controlling train movements.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public NotInheritable Class Signal
        Inherits CtcObjectBase
        Implements IPkStates
        Implements ITopLayer
        Implements Scripting.ISupportsScriptEvents
        Implements ISwBrdOperable


        ''' <summary>
        ''' Runs the BeforeOperatePress script handlers.
        ''' </summary>
        ''' <returns>Always True.</returns>
        ''' <remarks></remarks>
        Public Shadows Async Function OperatePressOnCtc(sender As BasicBlock) As Task(Of Boolean) Implements ISwBrdOperable.OperatePressOnCtc
            Dim evtA As New Scripting.ScriptEventArgs(Me, "BeforeOperatePress", Nothing, sender)
            ' Press only runs the handlers. A cancel request set here is never read, and the
            ' result is always True.
            Await ScriptEventBinder.InvokeHandlersOnCtc(evtA)
            Return True
        End Function


        ''' <summary>
        ''' Runs the BeforeOperateRelease script handlers, then sets the next aspect unless a handler canceled the operation.
        ''' </summary>
        ''' <returns>The result of setting the next aspect, or True if there is none or the operation was canceled.</returns>
        ''' <remarks></remarks>
        Public Shadows Async Function OperateReleaseOnCtc(sender As BasicBlock) As Task(Of Boolean) Implements ISwBrdOperable.OperateReleaseOnCtc
            Dim evtA As New Scripting.ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, sender)
            Await ScriptEventBinder.InvokeHandlersOnCtc(evtA)
            ' Cancellation is read only after all handlers have finished. A canceled release still
            ' returns True, so callers cannot tell it from a completed one. The posted message is
            ' the only trace of the cancel.
            If evtA.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"Native operation for [{ToString()}] was canceled by user script.")
                Return True
            End If
            ' If there is no next aspect, nothing is set and True is returned.
            Dim s As StateSymbol = States.Next
            If s IsNot Nothing Then
                ' The symbol's own name is passed as the state name, so validation receives a
                ' matching symbol and name.
                Return Await SetAspectOnCtc(s, s.Name, sender) ' set next state
            End If
            Return True
        End Function


        ''' <summary>
        ''' Validates the given aspect and, if valid, performs it.
        ''' </summary>
        ''' <returns>The result of performing the aspect, or False if it is not valid.</returns>
        ''' <remarks></remarks>
        Public Async Function SetAspectOnCtc(state As StateSymbol, stateName As String, sender As BasicBlock) As Task(Of Boolean)
            ' Perform runs only after validation succeeds. A rejected aspect returns False and
            ' SetStatePerform is never called.
            If Await _objStates.SetStateValidate(state, stateName, sender) Then
                Return Await _objStates.SetStatePerform(state, False, sender)
            End If
            Return False
        End Function

    End Class




#End Region

#Region " Accessory "

    ''' <summary>
    ''' Accessories are CTC objects like indicators, valves, controllers, etc., that have states of aspects.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public NotInheritable Class Accessory
        Inherits CtcObjectBase
        Implements IPkStates
        Implements Scripting.ISupportsScriptEvents


        ''' <summary>
        ''' Validates the given state and, if valid, performs it.
        ''' </summary>
        ''' <returns>The result of performing the state, or False if it is not valid.</returns>
        ''' <remarks></remarks>
        Public Async Function SetStateOnCtc(state As StateSymbol, stateName As String, sender As BasicBlock) As Task(Of Boolean)
            ' This uses the same validate-then-perform order as Signal.SetAspectOnCtc. An invalid
            ' state returns False without performing.
            If Await _objStates.SetStateValidate(state, stateName, sender) Then
                Return Await _objStates.SetStatePerform(state, False, sender)
            End If
            Return False
        End Function

    End Class
#End Region

#Region " Label "
    ''' <summary>
    ''' Labels are similar to Signals, most often being used on other packages. The usage of this class in RocRail is very similar to Signals.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public NotInheritable Class Label
        Inherits CtcObjectBase
        Implements ITopLayer
        Implements Scripting.ISupportsScriptEvents
        Implements ISwBrdOperable


        ''' <summary>
        ''' Runs the BeforeOperatePress script handlers.
        ''' </summary>
        ''' <returns>
        ''' Always True.
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Shadows Async Function OperatePressOnCtc(sender As BasicBlock) As Task(Of Boolean) Implements ISwBrdOperable.OperatePressOnCtc
            Dim evtA As New Scripting.ScriptEventArgs(Me, "BeforeOperatePress", Nothing, sender)
            ' As with Signal press, a cancel request from these handlers is never read.
            Await ScriptEventBinder.InvokeHandlersOnCtc(evtA)
            Return True
        End Function


        ''' <summary>
        ''' Runs the BeforeOperateRelease script handlers.
        ''' </summary>
        ''' <returns>
        ''' Always True.
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Public Shadows Async Function OperateReleaseOnCtc(sender As BasicBlock) As Task(Of Boolean) Implements ISwBrdOperable.OperateReleaseOnCtc
            Dim evtA As New Scripting.ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, sender)
            ' Unlike Signal release, nothing happens after the handlers. There is no aspect step,
            ' and ReqCancel is never checked.
            Await ScriptEventBinder.InvokeHandlersOnCtc(evtA)
            Return True
        End Function
    End Class
#End Region


End Namespace
