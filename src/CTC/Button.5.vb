#Region " Imports "

Imports RRAutoLib.Scripting

#End Region


Namespace CTC


    ''' <summary>
    ''' Represents a CTC Button that has a single state.
    ''' </summary>
    <Serializable>
    Partial Public NotInheritable Class Button
        Inherits CtcObjectBase
        Implements ITopLayer
        Implements ISupportsScriptEvents
        Implements ISwBrdOperable


#Region " Methods "

        ''' <summary>
        ''' Always returns True, including when a BeforeOperatePress handler cancels, so the result
        ''' does not show whether the button was pressed.
        ''' </summary>
        Public Async Function OperatePressOnCtc(Optional blnSkipBindIfPossible As Boolean = False) As Task(Of Boolean)

            ' Raise "BeforeOperate" event on the parent object to the Button.
            Dim objScriptEvent As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, blnSkipBindIfPossible)
            ' All handlers must finish before ReqCancel is read, so any of them can still veto the
            ' press.
            Await MyBase.ScriptEventBinder.InvokeHandlersOnCtc(objScriptEvent)

            ' Abort operation if requested from the event handler.
            If objScriptEvent.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"Native operation for [{MyBase.ToString}] was canceled by user script.")
            Else
                ' Set the button state.
                Await MyBase.OperateOnCtc(True, blnSkipBindIfPossible)
            End If

            Return True

        End Function

        ''' <summary>
        ''' Mirrors OperatePressOnCtc with False as the state. It also returns True whether or not a
        ''' script cancels.
        ''' </summary>
        Public Async Function OperateReleaseOnCtc(Optional blnSkipBindIfPossible As Boolean = False) As Task(Of Boolean)

            ' Raise "BeforeOperate" event on the parent object to the Button.
            Dim objScriptEvent As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, blnSkipBindIfPossible)
            Await MyBase.ScriptEventBinder.InvokeHandlersOnCtc(objScriptEvent)

            ' Abort operation if requested from the event handler.
            If objScriptEvent.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"Native operation for [{MyBase.ToString}] was canceled by user script.")
            Else
                ' Set the button state.
                Await MyBase.OperateOnCtc(False, blnSkipBindIfPossible)
            End If

            Return True

        End Function

        Public Async Function SetStateOnCtc(enuState As ButtonState, Optional blnSkipBindIfPossible As Boolean = False) As Task

            Select Case True
                ' Setting the current state again raises no script events and sends no change
                ' notice. Only a message is posted.
                Case _enuState = enuState
                    CtcService.PostMessage(CtcService.MessageCat.Native, $"[{MyBase.ToString}] already set to [{_enuState.ToString}].")
                Case Else

                    ' Raise the CtcUserEventBefore event here, before the state change occurs.
                    Dim objChangeEvent As New ScriptEventArgs(Me, "BeforeStateChange", enuState, blnSkipBindIfPossible)
                    ' The requested state is passed in the event args, so handlers can decide on
                    ' the target before anything changes.
                    Await MyBase.ScriptEventBinder.InvokeHandlersOnCtc(objChangeEvent)

                    ' Test for change canceled.
                    If objChangeEvent.ReqCancel.Value Then
                        CtcService.PostMessage(CtcService.MessageCat.Native, $"[{MyBase.ToString}] state change was canceled by user script.")

                    Else
                        ' Change state and propagate the change notice on the raise thread.
                        _enuState = enuState
                        ' The field is set before observers and StateChanged handlers run, so they
                        ' read the new state. At that point the change can no longer be canceled.
                        MyBase.NotifyObjectChanged(Me)

                        CtcService.PostMessage(CtcService.MessageCat.Native, $"[{MyBase.ToString}] has been set to [{_enuState.ToString}].")

                        ' Raise the CtcStateChanged event.
                        Await MyBase.ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateChanged", Nothing, blnSkipBindIfPossible))
                    End If
            End Select

        End Function


#End Region


    End Class

End Namespace
