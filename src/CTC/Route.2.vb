Imports RRAutoLib.Scripting

Namespace CTC

#Region "Track"

    <Serializable()> Partial Public NotInheritable Class Track
        Inherits CtcObjectBase
        Implements IPkStates
        Implements ILocation
        Implements ISupportsScriptEvents
        Implements ISwBrdOperable

#Region "Operate Press"

        ''' <summary>
        ''' Raises the BeforeOperatePress script event for this track.
        ''' </summary>
        ''' <param name="objLocker">The object that invoked the operation</param>
        ''' <returns></returns>
        Public Async Function OperatePressOnCtc(ByVal objLocker As Object) As Task(Of Boolean)
            Dim args As ScriptEventArgs

            args = New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, objLocker)
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(args)

            ' Press always returns True, whatever the handlers did.
            Return True
        End Function

        ''' <summary>
        ''' Runs the press operation for this track.
        ''' </summary>
        ''' <param name="objLocker">The object that invoked the operation</param>
        ''' <returns></returns>
        <ScriptExposed(Description:="Runs the Press operation on the specified state. Returns false if it failed.")>
        Public Function OperatePress(Optional ByVal objLocker As Object = Nothing) As Task(Of Boolean)
            Dim tcs As TaskCompletionSource(Of Boolean)

            tcs = New TaskCompletionSource(Of Boolean)

            ' The work runs on the CTC dispatcher. The returned task completes with the result of
            ' OperatePressOnCtc, so callers on any thread can await it.
            CtcService.Dispatcher.InvokeAsync(Async Sub()
                                                  Try
                                                      tcs.TrySetResult(Await Me.OperatePressOnCtc(objLocker))
                                                  Catch ex As Exception
                                                      tcs.TrySetException(ex)
                                                  End Try
                                              End Sub)

            Return tcs.Task
        End Function

#End Region

#Region "Operate Release"

        ''' <summary>
        ''' Raises the BeforeOperateRelease script event and, for a turnout, sets its next state.
        ''' </summary>
        ''' <param name="objLocker">The object that invoked the operation</param>
        ''' <returns></returns>
        Public Async Function OperateReleaseOnCtc(ByVal objLocker As Object) As Task(Of Boolean)
            Dim args As ScriptEventArgs,
                objNextState As PkState

            args = New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, objLocker)
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(args)

            ' Cancellation still counts as success for the caller. The turnout is left as it was.
            If args.ReqCancel.Value = True Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"Native operation for [{Me.ToString}] was canceled by user script.")
                Return True
            End If

            If Me.IsTurnout = True Then
                ' Only turnouts advance on release. A turnout with no next state is left alone and
                ' the call still returns True.
                objNextState = Me.States.NextState
                If objNextState IsNot Nothing Then
                    ' The state's name is passed as strBtn, as SetStateOnCtc requires.
                    Return Await Me.SetStateOnCtc(objNextState, objNextState.Name, objLocker)
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Required for locking, release, and rev supp simulation (that is, any time you need something to be done upon release of button 2)
        ''' </summary>
        ''' <param name="objLocker">The object that invoked the operation</param>
        ''' <returns></returns>
        <ScriptExposed(Description:="Runs a ""release"" operation on this track.")>
        Public Function OperateRelease(Optional ByVal objLocker As Object = Nothing) As Task(Of Boolean)
            Dim tcs As TaskCompletionSource(Of Boolean)

            tcs = New TaskCompletionSource(Of Boolean)

            CtcService.Dispatcher.InvokeAsync(Async Sub()
                                                  Try
                                                      tcs.TrySetResult(Await Me.OperateReleaseOnCtc(objLocker))
                                                  Catch ex As Exception
                                                      tcs.TrySetException(ex)
                                                  End Try
                                              End Sub)

            Return tcs.Task
        End Function

#End Region

#Region "Set State"

        ''' <summary>
        ''' Validates the state and, if it can be set, performs it.
        ''' Name of state should be used for strBtn, not the track number!
        ''' </summary>
        ''' <param name="objState">The state to set.</param>
        ''' <param name="strBtn">The name of the state to set. Typically the name of the track is used--but this is not always the case.</param>
        ''' <param name="objLocker">Having a separate parameter for locker allows you to add a 'Me' as an argument.</param>
        ''' <returns></returns>
        Public Async Function SetStateOnCtc(ByVal objState As PkState, ByVal strBtn As String, ByVal objLocker As Object) As Task(Of Boolean)

            ' Perform runs only after validation passes. Here its second argument is False, while
            ' SetRouteElem passes True.
            If Await Me._objStates.SetStateValidate(objState, strBtn, objLocker) = True Then
                If Await Me._objStates.SetStatePerform(objState, False, objLocker) = True Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        End Function

        ''' <summary>
        ''' Sets the state of this track.
        ''' </summary>
        ''' <param name="objState">The state to set.</param>
        ''' <param name="strBtn">The name of the state to set.</param>
        ''' <param name="objLocker">The object that invoked the operation</param>
        ''' <returns></returns>
        Public Function SetState(ByVal objState As PkState, ByVal strBtn As String, Optional ByVal objLocker As Object = Nothing) As Task(Of Boolean)
            Dim tcs As TaskCompletionSource(Of Boolean)

            tcs = New TaskCompletionSource(Of Boolean)

            CtcService.Dispatcher.InvokeAsync(Async Sub()
                                                  Try
                                                      tcs.TrySetResult(Await Me.SetStateOnCtc(objState, strBtn, objLocker))
                                                  Catch ex As Exception
                                                      tcs.TrySetException(ex)
                                                  End Try
                                              End Sub)

            Return tcs.Task
        End Function

#End Region

    End Class

#End Region

#Region "Route"

    <Serializable()> Partial Public NotInheritable Class Route
        Inherits CtcObjectBase
        Implements ISupportsScriptEvents

#Region "Set Route"

        Public Async Function SetRouteOnCtc(ByVal enuAction As RouteAction, ByVal objLocker As Object) As Task(Of Boolean)
            Dim objElement As RouteElement,
                args As ScriptEventArgs

            ' Pending is set before any turnout moves, and the route awaits while switching, so a
            ' second request can arrive on the dispatcher meanwhile. This check turns every action
            ' away until the route leaves Pending.
            If Me._enuState = RouteState.Pending Then
                CtcService.PostMessage(CtcService.MessageCat.Error, $"[{Me.ToString}] is in a pending state. Action aborted.")
                Return False
            End If

            ' Allowed transitions: Unlock from Locked; Set or Lock from Unlocked. Unlock on an
            ' unlocked route, and Set or Lock on a locked one, are refused.
            If Me._enuState = RouteState.Unlocked AndAlso enuAction = RouteAction.Unlock Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString}] is already unlocked. Action aborted.")
                Return False
            End If

            If Me._enuState = RouteState.Locked Then
                If enuAction = RouteAction.Set OrElse
                    enuAction = RouteAction.Lock Then
                    CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString}] is in a locked state. Action aborted.")
                    Return False
                End If
            End If

            ' Set and Lock hold the route Pending while they are validated and their scripts run, so
            ' a request made meanwhile is refused above; the state is given back before anything
            ' changes.
            Dim enuPrior As RouteState = Me._enuState
            If enuAction <> RouteAction.Unlock Then Me._enuState = RouteState.Pending

            Select Case enuAction

                Case RouteAction.Set, RouteAction.Lock

                    ' Every turnout is validated before the script event and before anything
                    ' moves. One failure aborts the whole route with no turnout switched and no
                    ' state changed.
                    For Each objElement In Me._objRouteElements

                        If objElement.Track.IsTurnout Then
                            ' The element's state value indexes the track's state list as a byte.
                            ' CByte throws an OverflowException for values outside 0 to 255.
                            If Await objElement.Track.States.SetStateValidate(objElement.Track.States(CByte(objElement.State)),
                                                                           objElement.State.ToString, objLocker) = False Then
                                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString}] contains turnouts that could not be set. Action aborted.")
                                Me._enuState = enuPrior
                                Return False
                            End If

                        End If

                    Next

            End Select

            ' The event name follows the action, e.g. RouteAction.Lock raises "BeforeLock".
            args = New ScriptEventArgs(Me, "Before" & enuAction.ToString, Nothing, objLocker)
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(args)
            Me._enuState = enuPrior

            ' A canceled route action returns False, while a canceled release returns True.
            ' Nothing has been changed yet at this point.
            If args.ReqCancel.Value = True Then
                CtcService.PostMessage(CtcService.MessageCat.Native,
                    $"[{Me.ToString}] action was canceled by user script.")
                Return False
            End If

            Select Case enuAction

                Case RouteAction.Set, RouteAction.Lock
                    ' Marking the route Pending before the turnouts move is what makes the check at
                    ' the top reject overlapping requests while they move.
                    Await Me.SetStateAndInvoke(Route.RouteState.Pending, objLocker)
                    Me.NotifyObjectChanged(Me)

                    ' All turnouts are shown as pending before the first one is performed.
                    For Each objElement In Me.RouteElements
                        If objElement.Track.IsTurnout Then
                            Await objElement.Track.States.SetDispositionAndInvoke(
                                PkStatesList.StateDisposition.Pending, objLocker)
                            objElement.Track.NotifyObjectChanged(Me)
                        End If
                    Next


                    ' When serialized, turnouts are performed one at a time in list order, each
                    ' awaited before the next. Otherwise all are started together and awaited as a
                    ' group.
                    If Me._blnSerializeSwitching = True Then
                        For Each objElement In Me.RouteElements
                            If objElement.Track.IsTurnout = True Then Await Me.SetRouteElem(objElement, enuAction, objLocker)
                        Next
                    Else
                        ' This builds and fires off the tasks in a list so that they can be awaited.
                        Dim tasks As List(Of Task),
                            operation As Task

                        tasks = New List(Of Task)

                        For Each objElement In Me.RouteElements
                            If objElement.Track.IsTurnout = True Then
                                operation = Me.SetRouteElem(objElement, enuAction, objLocker)
                                tasks.Add(operation)
                            End If
                        Next

                        ' With no turnouts in the route, the list is empty and WhenAll completes
                        ' at once, so the route goes straight to its final state.
                        Await Task.WhenAll(tasks)
                    End If

                    Select Case enuAction

                        Case RouteAction.Set
                            ' A set route ends Unlocked, so it can later be set again or locked.
                            Await Me.SetStateAndInvoke(Route.RouteState.Unlocked, objLocker)
                            Me.NotifyObjectChanged(Me)
                            CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString}] has been set.")

                        Case RouteAction.Lock
                            Await Me.SetStateAndInvoke(Route.RouteState.Locked, objLocker)
                            Me.NotifyObjectChanged(Me)
                            CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString}] has been locked.")

                    End Select

                ' Unlock moves no turnouts and runs no validation. It only returns each turnout's
                ' disposition to Set.
                Case RouteAction.Unlock

                    For Each objElement In Me._objRouteElements

                        If objElement.Track.IsTurnout Then
                            Await objElement.Track.States.SetDispositionAndInvoke(
                                PkStatesList.StateDisposition.Set, objLocker)
                            objElement.Track.NotifyObjectChanged(Me)
                        End If
                    Next

                    Await Me.SetStateAndInvoke(Route.RouteState.Unlocked, objLocker)

                    Me.NotifyObjectChanged(Me)

                    CtcService.PostMessage(CtcService.MessageCat.Native,
                        $"[{Me.ToString}] has been unlocked.")

            End Select

            Return True

        End Function

        ''' <summary>
        ''' Sets the route. You can architect your code so that the route is set or unlocked then locked via the operateRelease function.
        ''' A common way to handle this is to put set routes in the operatepress macro and unlock in the operate release macro.
        ''' </summary>
        ''' <param name="enuAction">Unlock, Set, or Lock</param>
        ''' <param name="objLocker">The object that invoked the operation</param>
        ''' <returns></returns>
        <ScriptExposed(Description:="Sets, locks, or unlocks the Route")>
        Public Function SetRoute(ByVal enuAction As RouteAction, Optional ByVal objLocker As Object = Nothing) As Task(Of Boolean)
            Dim tcs As TaskCompletionSource(Of Boolean)

            tcs = New TaskCompletionSource(Of Boolean)

            CtcService.Dispatcher.InvokeAsync(Async Sub()
                                                  Try
                                                      tcs.TrySetResult(Await Me.SetRouteOnCtc(enuAction, objLocker))
                                                  Catch ex As Exception
                                                      tcs.TrySetException(ex)
                                                  End Try
                                              End Sub)

            Return tcs.Task
        End Function

        Private Async Function SetRouteElem(ByVal objElement As RouteElement, ByVal enuAction As RouteAction, ByVal objLocker As Object) As Task

            ' No validation here; this relies on the whole route having been validated in
            ' SetRouteOnCtc before any element is performed.
            Await objElement.Track.States.SetStatePerform(
              objElement.Track.States(CByte(objElement.State)), True, objLocker)

            Select Case enuAction
                Case RouteAction.Set
                    Await objElement.Track.States.SetDispositionAndInvoke(
                        PkStatesList.StateDisposition.Set, objLocker)
                    objElement.Track.NotifyObjectChanged(Me)
                Case RouteAction.Lock
                    Await objElement.Track.States.SetDispositionAndInvoke(
                            PkStatesList.StateDisposition.Locked, objLocker)
                    objElement.Track.NotifyObjectChanged(Me)
                    CtcService.PostMessage(CtcService.MessageCat.Native,
                        $"[{objElement.Track.ToString}] has been locked by [{Me.ToString}].")
            End Select

        End Function

#End Region

    End Class

#End Region

End Namespace
