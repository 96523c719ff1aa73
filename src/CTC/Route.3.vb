' Performs route set, lock and unlock actions on the CTC. SetRouteAsync queues SetRouteOnCtc on a
' thread pool thread and passes its outcome back through a TaskCompletionSource. SetRouteOnCtc
' checks the action against _enuState and holds the route Pending while it validates turnouts and
' runs the Before script handlers, then restores the prior state. For Set and Lock it marks the
' route and its turnouts pending, throws each turnout through SetRouteElem, and ends Unlocked or
' Locked. Unlock resets turnout dispositions to Set without moving them.
Imports System.Threading
Imports RRAutoLib.Scripting

Namespace CTC
    <Serializable()> Partial Public NotInheritable Class Route
        Inherits CtcObjectBase
        Implements ISupportsScriptEvents

#Region " Set Route "

        ''' <summary>
        ''' Runs SetRouteOnCtc on a thread pool thread. This async method may be called
        ''' in any context.
        ''' </summary>
        Public Function SetRouteAsync(ByVal enuAction As RouteAction,
                                      ByVal strUsr As String) As Task(Of Boolean)

            Dim tcs As New TaskCompletionSource(Of Boolean)()
            ' The lambda is an Async Sub, so the work item ends at its first Await; errors must be
            ' caught inside it and passed to tcs, or they would escape to the thread pool instead
            ' of reaching the awaiting caller.
            ThreadPool.QueueUserWorkItem(Async Sub()
                                             Try
                                                 ' TrySetResult and TrySetException complete the task
                                                 ' exactly once, whichever path runs.
                                                 tcs.TrySetResult(Await SetRouteOnCtc(enuAction, strUsr))
                                             Catch ex As Exception
                                                 tcs.TrySetException(ex)
                                             End Try
                                         End Sub)
            ' The caller gets this task at once; it completes only after SetRouteOnCtc finishes on
            ' the pool thread.
            Return tcs.Task
        End Function

        ''' <summary>
        ''' Performs a Route set, lock or unlock action. This async method only returns when all invoked event handlers return to it.
        ''' </summary>
        Public Async Function SetRouteOnCtc(
                ByVal enuAction As RouteAction,
                ByVal strUsr As String) As Task(Of Boolean)

            ' Validate the action against the current state. If validation fails, abort the action.
            If _enuState = RouteState.Pending Then
                CtcService.PostMessage(CtcService.MessageCat.Error, $"[{ToString}] is in a pending state. Action aborted.")
                Return False
            End If

            ' With the Pending check above, the state and action rules are: Unlocked accepts Set
            ' and Lock, and refuses Unlock. Locked accepts only Unlock.
            If _enuState = RouteState.Unlocked AndAlso enuAction = RouteAction.Unlock Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString}] is already unlocked. Action aborted.")
                Return False
            End If

            If _enuState = RouteState.Locked AndAlso (enuAction = RouteAction.Set OrElse enuAction = RouteAction.Lock) Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString}] is in a locked state. Action aborted.")
                Return False
            End If

            ' Set and Lock hold the route Pending while they are validated and their scripts run, so a
            ' request made meanwhile is refused by the check at the top; the state is given back
            ' before anything changes.
            Dim enuPrior As RouteState = _enuState
            If enuAction <> RouteAction.Unlock Then _enuState = RouteState.Pending

            ' Determine if the turnout elems can be set.
            Select Case enuAction
                Case RouteAction.Set, RouteAction.Lock
                    For Each rteElem As Route.RouteElement In _objRouteElements
                        ' Only turnout elements are validated, each against the state stored in
                        ' the element. The first failure aborts the whole action, so no turnout is
                        ' moved. Unlock skips this loop.
                        If rteElem.Track.IsTurnout AndAlso
                           Not Await rteElem.Track.States.SetStateValidate(rteElem.Track.States(rteElem.State),
                                                                           rteElem.State.ToString,
                                                                           strUsr) Then
                            CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString}] contains turnouts that could not be set. Action aborted.")
                            _enuState = enuPrior
                            Return False
                        End If
                    Next
            End Select

            ' Invoke Before event.
            Dim scrEvent As ScriptEventArgs = New ScriptEventArgs(Me, $"Before{enuAction}", Nothing, strUsr)
            ' Handlers run while the route is still Pending for Set and Lock. Any handler may
            ' request cancellation through ReqCancel.
            Await ScriptEventBinder.InvokeHandlersOnCtc(scrEvent)
            ' The prior state is restored before the cancel check, so a canceled action leaves the
            ' route as it was. For Unlock, enuPrior equals the current state, so nothing changes
            ' here.
            _enuState = enuPrior
            If scrEvent.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString}] action was canceled by user script.")
                Return False
            End If

            ' Change state and notify.
            Select Case enuAction
                Case RouteAction.Set, RouteAction.Lock
                    ' The route is marked Pending again, this time through SetStateAndInvoke, and
                    ' clients are notified before any turnout moves.
                    Await SetStateAndInvoke(RouteState.Pending, strUsr)
                    NotifyObjectChanged(Me)

                    ' Every turnout is marked Pending before any is thrown, so clients see the
                    ' whole route as in progress.
                    For Each e As Route.RouteElement In RouteElements
                        If e.Track.IsTurnout Then
                            Await e.Track.States.SetDispositionAndInvoke(PkStatesList.StateDisposition.Pending, strUsr)
                            e.Track.NotifyObjectChanged(Me)
                        End If
                    Next

                    ' Set turnouts, one at a time or all at once.
                    If _blnSerializeSwitching Then
                        ' Each turnout's SetRouteElem is awaited before the next one starts, in
                        ' list order.
                        For Each e As Route.RouteElement In RouteElements
                            If e.Track.IsTurnout Then Await SetRouteElem(e, enuAction, strUsr)
                        Next
                    Else
                        ' All turnouts are started together, and their tasks are collected so the
                        ' route state changes only after every one has finished.
                        Dim tasks As New List(Of Task)
                        For Each e As Route.RouteElement In RouteElements
                            If e.Track.IsTurnout Then
                                Dim t1 As Task = SetRouteElem(e, enuAction, strUsr)
                                tasks.Add(t1)
                            End If
                        Next

                        ' An exception from any element surfaces here after all tasks have ended,
                        ' and the final state change below does not run.
                        Await Task.WhenAll(tasks)
                    End If

                    Select Case enuAction
                        Case RouteAction.Set
                            ' A set route ends Unlocked. Its turnouts keep disposition Set, so a
                            ' later Lock or Set is still accepted.
                            Await SetStateAndInvoke(RouteState.Unlocked, strUsr)
                            NotifyObjectChanged(Me)
                            CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString}] has been set.")

                        Case RouteAction.Lock
                            Await SetStateAndInvoke(RouteState.Locked, strUsr)
                            NotifyObjectChanged(Me)
                            CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString}] has been locked.")

                    End Select

                ' Unlock does no turnout validation and moves no turnout. It only returns each
                ' turnout's disposition to Set, which undoes the Locked disposition applied by
                ' SetRouteElem.
                Case RouteAction.Unlock
                    For Each e As Route.RouteElement In _objRouteElements
                        If e.Track.IsTurnout Then
                            Await e.Track.States.SetDispositionAndInvoke(PkStatesList.StateDisposition.Set, strUsr)
                            e.Track.NotifyObjectChanged(Me)
                        End If
                    Next

                    Await SetStateAndInvoke(RouteState.Unlocked, strUsr)
                    NotifyObjectChanged(Me)
                    CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString}] has been unlocked.")

            End Select

            ' True is returned only when the action ran to completion. Every refusal or
            ' cancellation above returns False.
            Return True
        End Function

#End Region

#Region " Set Route Element "

        ''' <summary>
        ''' Sets the turnout of a route element and marks its disposition. This async method only returns when all invoked event handlers return to it.
        ''' </summary>
        Private Async Function SetRouteElem(ByVal rteElem As Route.RouteElement,
                                            ByVal enuAction As RouteAction,
                                            ByVal strUsr As String) As Task

            ' The turnout is thrown to the state recorded for this element, and this completes
            ' before its disposition is marked.
            Await rteElem.Track.States.SetStatePerform(rteElem.Track.States(rteElem.State), True, strUsr)

            ' The disposition follows the action: Set gives Set and Lock gives Locked. Only Lock
            ' posts a per-turnout message.
            Select Case enuAction
                Case RouteAction.Set
                    Await rteElem.Track.States.SetDispositionAndInvoke(PkStatesList.StateDisposition.Set, strUsr)
                    rteElem.Track.NotifyObjectChanged(Me)

                Case RouteAction.Lock
                    Await rteElem.Track.States.SetDispositionAndInvoke(PkStatesList.StateDisposition.Locked, strUsr)
                    rteElem.Track.NotifyObjectChanged(Me)
                    CtcService.PostMessage(CtcService.MessageCat.Native, $"[{rteElem.Track.ToString}] has been locked by [{ToString}].")

            End Select
        End Function

#End Region

    End Class
End Namespace
