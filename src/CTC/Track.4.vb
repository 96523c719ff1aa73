#Region " Imports "

Imports RRAutoLib.Scripting

#End Region

Namespace CTC

#Region " Track object definition class "

  <Serializable>
  Partial Public NotInheritable Class Track : Inherits CtcObjectBase : Implements IPkStates, ILocation, ISupportsScriptEvents, ISwBrdOperable

#Region " ISwBrdOperable Implementation "

    Friend Async Function OperatePressOnCtc(ByVal el As LogEvent) As Task(Of Boolean) Implements ISwBrdOperable.OperatePressOnCtc
      Dim ea As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, el)
      Await Me.ScriptEventBinder.InvokeHandlersOnCtc(ea)
      ' A press changes no state. It reports True once the handlers finish.
      Return True
    End Function

    Friend Async Function OperateReleaseOnCtc(El As LogEvent) As Task(Of Boolean) Implements ISwBrdOperable.OperateReleaseOnCtc

      Dim ea As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, El)
      ' Handlers run before the default action so that a script can set ReqCancel and stop the
      ' turnout from moving.
      Await Me.ScriptEventBinder.InvokeHandlersOnCtc(ea)
      '    Perform default handling if not canceled.
      If ea.ReqCancel.Value Then
        CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", Me.ToString))
      Else
        If Me.IsTurnout Then
          Dim nextState = Me.States.NextState()
          If nextState IsNot Nothing Then
            Return Await Me.SetStateOnCtc(nextState, nextState.Name, El)
          End If
        End If
      End If
      ' Reached when canceled, not a turnout, or with no next state. Only the SetStateOnCtc result
      ' can make a release report False.
      Return True

    End Function

#End Region

    ''' <summary>
    ''' Sets the Track object to the desired state and performs device-specific actions to effect the change.
    ''' </summary>
    ''' <param name="state">State to set.</param>
    ''' <param name="userDisplay">Text describing the state for the user.</param>
    ''' <param name="El"></param>
    ''' <returns>@true if the state was set as requested, else @false.</returns>
    Friend Async Function SetStatePerform(state As StateValues, userDisplay As String, El As LogEvent) As Task(Of Boolean)
      ' Perform runs only after validation succeeds. A failed validation returns False without
      ' touching the device.
      Dim _ret As Boolean = Await Me._objStates.SetStateValidate(state, userDisplay, El)
      If _ret Then
        _ret = Await Me._objStates.SetStatePerform(state, False, El)
      Else
        _ret = False
      End If
      Return _ret
    End Function

  End Class

#End Region

End Namespace
