Namespace CTC
''' <summary>
''' Sets, locks or unlocks a route. Each turnout command is a transaction item, and the route leaves
''' Pending only when every item has completed.
''' </summary>
Friend NotInheritable Class CmdSetRoute
    Inherits CmdTransaction
    Implements ICmdExecute

    Private _objRoute As Route
    Private _enuAction As Route.RouteActions

    Friend Sub New(ByVal objRoute As Route, ByVal enuAction As Route.RouteActions)

        _objRoute = objRoute
        _enuAction = enuAction

    End Sub

    Friend Sub Execute()

        ' A pending route refuses every action, including Unlock, until its running transaction
        ' finishes.
        If _objRoute.State = Route.RouteStates.Pending Then

            ' Already pending another command, do nothing.

            CtcService.RaiseMessageEvent(String.Format("[{0}] is pending another command. No action taken.", _objRoute.ToString()))

        ElseIf _objRoute.State = Route.RouteStates.Unlocked And _enuAction = Route.RouteActions.Unlock Then

            ' Already unlocked. Do nothing.

            CtcService.RaiseMessageEvent(String.Format("[{0}] is already unlocked. No action taken.", _objRoute.ToString()))

        ElseIf _objRoute.State = Route.RouteStates.Locked And (_enuAction = Route.RouteActions.Lock Or _enuAction = Route.RouteActions.Set) Then

            ' Already locked. Do nothing.

            CtcService.RaiseMessageEvent(String.Format("[{0}] is already locked. No action taken.", _objRoute.ToString()))

        Else

            ' Reached for Lock or Set on an Unlocked route, or for Unlock on a Locked route.
            Select Case _enuAction

                Case Route.RouteActions.Lock, Route.RouteActions.Set

                    If _objRoute.CanBeSet() Then

                        ' Set or lock the route.

                        Me.Activate()

                    Else

                        ' Do not set or lock the route.

                        CtcService.RaiseMessageEvent(String.Format("[{0}] can not be set due to a pending or locking conflict.", _objRoute.ToString()))

                    End If

                Case Route.RouteActions.Unlock

                    ' Unlock the route.

                    Me.Release()

                Case Else

                    ' Should never get here.

            End Select

        End If

    End Sub

#Region " ISetRoute implementation "

    Private Sub ICommand_Execute() Implements ICmdExecute.Execute

        Me.Execute()

    End Sub

#End Region

    Private Sub Activate()

        ' Marking the route Pending before any turnout command is issued makes a second command on
        ' this route a no-op until this transaction completes.
        _objRoute.State = Route.RouteStates.Pending
        _objRoute.NotifyObjectChange(Me)        ' Updates the state of the route to pending.

        Me._blnItemsBeingAdded = True
        For Each objElement As Route.RouteElement In _objRoute.RouteElements

            If objElement.Track.IsTurnout Then

                ' Lock or set the track, depending on route state.

                Dim cmdSetTrack As New CmdSetTrackState(objElement.Track, objElement.State)
                ' The item is added before Execute, so a completion reported through ParentNotify
                ' always finds it in the list.
                cmdSetTrack.ParentNotify = New GenericHandler(AddressOf RemoveTransItem)
                _objTransItems.Add(cmdSetTrack)
                cmdSetTrack.Execute()

            End If

        Next
        Me._blnItemsBeingAdded = False

        If _objTransItems.Count = 0 Then

            ' If no elements could be added to this transaction, 
            ' the transaction is complete and no tracks can be set 
            ' in the route.  This is true if none of the route elements are turnouts or this
            ' route contains no elements.

            TransactionCompleted()

        End If

    End Sub

    ''' <summary>
    ''' Unlocking finishes at once: no track command is issued, only the dispositions of the route's
    ''' turnouts change.
    ''' </summary>
    Private Sub Release()

        _objRoute.State = Route.RouteStates.Unlocked
        _objRoute.NotifyObjectChange(Me)

        ' Release all the elements that make up the route.  Note that all states are simply reset towards
        ' to the set state.  

        For Each objElement As Route.RouteElement In _objRoute.RouteElements

            If objElement.Track.IsTurnout Then

                objElement.Track.States.Disposition = StatesList.StateDisposition.Set
                objElement.Track.NotifyObjectChange(Me)

            End If

        Next

        CtcService.RaiseMessageEvent(String.Format("[{0}] has been unlocked.", _objRoute.ToString()))

    End Sub

    Friend Overrides Sub TransItemCompleted(ByVal objItem As Object)

        ' Every item this command adds is a CmdSetTrackState.
        Dim objCmd As CmdSetTrackState = objItem

        ' Called once per completed turnout. Set marks the turnout Set; Lock marks it Locked and
        ' reports each turnout.
        Select Case _enuAction

            Case Route.RouteActions.Set

                objCmd.Track.States.Disposition = StatesList.StateDisposition.Set
                objCmd.Track.NotifyObjectChange(Me)

            Case Route.RouteActions.Lock

                objCmd.Track.States.Disposition = StatesList.StateDisposition.Locked
                objCmd.Track.NotifyObjectChange(Me)
                CtcService.RaiseMessageEvent(String.Format("[{0}] has been locked by [{1}].", objCmd.Track.ToString(), _objRoute.ToString()))

        End Select

    End Sub

    ''' <summary>
    ''' Set leaves the route Unlocked, Lock leaves it Locked; either way it is no longer Pending.
    ''' </summary>
    Friend Overrides Sub TransactionCompleted()

        Select Case _enuAction

            Case Route.RouteActions.Set

                _objRoute.State = Route.RouteStates.Unlocked
                _objRoute.NotifyObjectChange(Me)
                CtcService.RaiseMessageEvent(String.Format("[{0}] has been set.", _objRoute.ToString()))

            Case Route.RouteActions.Lock

                _objRoute.State = Route.RouteStates.Locked
                _objRoute.NotifyObjectChange(Me)
                CtcService.RaiseMessageEvent(String.Format("[{0}] has been locked.", _objRoute.ToString()))

        End Select

    End Sub

End Class
End Namespace
