' Runs a button's press, release and state-change operations through user script events, so a
' script can cancel each one before it takes effect. Each path builds a ScriptEventArgs, awaits
' the handlers, and then checks ReqCancel. On cancellation it only posts a native message;
' otherwise it performs the operation.
Option Explicit On
Option Strict On
Imports System.Xml.XPath
Imports RRAutoLib.Scripting

Namespace CTC
<Serializable>
Partial Public NotInheritable Class Button
    Inherits CtcObjectBase
    Implements ITopLayer
    Implements Scripting.ISupportsScriptEvents
    Implements ISwBrdOperable

#Region " Methods and Subroutines "

    Private Async Function OperatePressOnCtc(objOriginator As Object) As Task(Of Boolean)
        Dim objArgs As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, objOriginator)
        Await ScriptEventBinder.InvokeHandlersOnCtc(objArgs)
        ' The function returns True on either branch, so a cancellation shows up only in the
        ' posted message.
        If objArgs.ReqCancel.Value Then
            CtcService.PostMessage(CtcService.MessageCat.Native, $"Native operation for [{Me.ToString()}] was canceled by user script.")
        Else
            Await OperateOnCtc(True, objOriginator)
        End If
        Return True
    End Function

    Private Async Function OperateReleaseOnCtc(objOriginator As Object) As Task(Of Boolean)
        Dim objArgs As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, objOriginator)
        Await ScriptEventBinder.InvokeHandlersOnCtc(objArgs)
        If objArgs.ReqCancel.Value Then
            CtcService.PostMessage(CtcService.MessageCat.Native, $"Native operation for [{Me.ToString()}] was canceled by user script.")
        Else
            Await OperateOnCtc(False, objOriginator)
        End If
        Return True
    End Function

    Private Async Function SetStateOnCtc(enuState As State, objOriginator As Object) As Task
        ' Asking for the current state again raises no script events and leaves the object
        ' unchanged.
        If enuState = _enuState Then
            CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] already set to [{_enuState.ToString()}].")
        Else
            ' The proposed state travels in the event args, so handlers can inspect it before
            ' deciding whether to cancel.
            Dim objArgs As New ScriptEventArgs(Me, "BeforeStateChange", enuState, objOriginator)
            Await ScriptEventBinder.InvokeHandlersOnCtc(objArgs)
            If objArgs.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] state change was canceled by user script.")
            Else
                _enuState = enuState
                NotifyObjectChanged(Me)
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] has been set to [{_enuState.ToString()}].")
                ' StateChanged fires only after the field is stored and change notification has
                ' run, so its handlers see the new state.
                Await ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateChanged", Nothing, objOriginator))
            End If
        End If
    End Function

#End Region ' Methods and Subroutines

End Class ' Button
End Namespace
