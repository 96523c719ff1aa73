' Gives a CTC button script-cancellable operations for pressing it, releasing it and setting its
' active state. Each public method first raises a "Before…" script event through ScriptEventBinder
' and waits for its handlers. If a handler sets ReqCancel, only a native message is posted and the
' action is skipped. Press and release hand off to OperateOnCtc with True or False. A state change
' updates the stored state, notifies observers and then raises StateChanged.
Imports RRAutoLib.CTC
Imports RRAutoLib.Loconet
Imports RRAutoLib.Scripting

Namespace CTC
<Serializable()>
Partial Public NotInheritable Class Button
    Inherits CtcObjectBase
    Implements ITopLayer, ISupportsScriptEvents, ISwBrdOperable

#Region "Operate Method"

#Region "OperateReleaseOnCtc"
    ' ================================================================================
    '  Function OperateReleaseOnCtc()
    ' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Activates the button by its release side.
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    Public Async Function OperateReleaseOnCtc(ByVal enuCallType As CallType) As Task(Of Boolean)
        ' Handlers run before any action, so a script can veto the release; this event carries no
        ' value argument.
        Dim objArgs As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, enuCallType)
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(objArgs)
        ' ReqCancel is read only after every handler has been awaited, so any one of them can set
        ' it.
        If objArgs.ReqCancel.Value Then
            CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", Me.ToString()))
        Else
            Await Me.OperateOnCtc(False, enuCallType)
        End If
        ' True is returned whether or not a script canceled, so the result does not signal
        ' cancellation.
        Return True
    End Function
#End Region

#Region "OperatePressOnCtc"
    ' ================================================================================
    '  Function OperatePressOnCtc()
    ' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Activates the button by its press side.
    ''' </summary>
    ''' <remarks></remarks>
    ''' 
    Public Async Function OperatePressOnCtc(ByVal enuCallType As CallType) As Task(Of Boolean)
        Dim objArgs As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, enuCallType)
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(objArgs)
        If objArgs.ReqCancel.Value Then
            CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", Me.ToString()))
        Else
            ' True selects the press side of OperateOnCtc, where the release method passes False.
            Await Me.OperateOnCtc(True, enuCallType)
        End If
        Return True
    End Function
#End Region


#End Region

#Region "SetState Method"
    ' === [ PUBLIC ] ================================================================================
    '  Function SetStateOnCtc()
    ' --------------------------------------------------------------------------------
    ''' <summary>Sets the state of the Button.</summary>
    ''' <remarks></remarks>
    Public Async Function SetStateOnCtc(ByVal enuState As ActiveStateCommon, ByVal enuCallType As CallType) As Task
        ' Requesting the current state again raises no script events and posts only an "already
        ' set" message.
        If enuState <> _enuState Then
            ' The requested state goes in as the event value, so handlers can inspect it before it
            ' takes effect.
            Dim objArgs As New ScriptEventArgs(Me, "BeforeStateChange", enuState, enuCallType)
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(objArgs)
            If objArgs.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("[{0}] state change was canceled by user script.", Me.ToString()))
            Else
                _enuState = enuState
                Me.NotifyObjectChanged(Me)
                CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("[{0}] has been set to [{1}].", Me.ToString(), _enuState.ToString()))
                ' StateChanged fires only after the field is assigned and observers are notified,
                ' so handlers see the new state.
                Await Me.ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateChanged", Nothing, enuCallType))
            End If
        Else
            CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("[{0}] already set to [{1}].", Me.ToString(), _enuState.ToString()))
        End If
    End Function
#End Region


End Class
End Namespace
