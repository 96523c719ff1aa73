Imports RRAutoLib.CTC

''' <summary>
''' Turnouts (Track with its PkStatesList) and routes, on the stand-in at COM3.
''' </summary>
<Collection("COM3")>
Public Class TrackRouteTests
    Inherits CtcTestBase

    ''' <summary>
    ''' Adds each element in the order given and registers the route with the service.
    ''' </summary>
    Private Shared Function AddRoute(ParamArray objaElements() As Route.RouteElement) As Route
        Dim objRoute As New Route
        For Each objElement In objaElements
            objRoute.RouteElements.Add(objElement)
        Next
        CtcService.Routes.Add(objRoute)
        Return objRoute
    End Function

    <Fact>
    Public Async Function PressAndRelease_StepTurnoutToNextStateAndSendItsPackets() As Task
        Dim objTrack As Track = AddTurnout(5)
        CtcService.Start()
        ' The count is taken after Start's broadcast, so Written(intSent) shows only what this
        ' test's calls send.
        Dim intSent As Integer = Written.Count

        ' Press returns True but sends nothing. Stepping and sending happen on Release.
        Assert.True(Await objTrack.Press())
        Assert.Equal(intSent, Written.Count)
        Assert.True(Await objTrack.Release())
        Assert.Equal("Diverging", objTrack.State.Name)
        Assert.Equal(PkStatesList.StateDisposition.Set, objTrack.States.Disposition)
        ' Diverging's two packets, coil on and then coil off, go out in that order.
        Assert.Equal(objTrack.States("Diverging").Select(AddressOf Hex), Written(intSent))

        ' After the last state comes the first.
        Assert.True(Await objTrack.Release())
        ' From Diverging, the last state, Release wraps around to Straight.
        Assert.Equal("Straight", objTrack.State.Name)
    End Function

    <Fact>
    Public Async Function SetStateByName_SendsItsPackets_UnknownNameSendsNothing() As Task
        Dim objTrack As Track = AddTurnout(7)
        CtcService.Start()
        Dim intSent As Integer = Written.Count

        Assert.True(Await objTrack.SetState("Diverging"))
        ' Both of Diverging's packets are sent, in order.
        Assert.Equal(objTrack.States("Diverging").Select(AddressOf Hex), Written(intSent))

        intSent = Written.Count
        ' An unknown state name returns False, writes nothing and keeps Diverging.
        Assert.False(Await objTrack.SetState("Reverse"))
        Assert.Empty(Written(intSent))
        Assert.Equal("Diverging", objTrack.State.Name)
        Assert.Contains($"[{objTrack}] has no state [Reverse]. Action aborted.", Messages())
    End Function

    <Fact>
    Public Sub CancelledToken_TurnoutAndRouteReturnFalse_StaySetAndThenSetNormally()
        Dim objTrack As Track = AddTurnout(5)
        Dim objRoute As Route = AddRoute(New Route.RouteElement(objTrack, Track.TrackState.Diverging))
        CtcService.Start()

        ' Cancelled while its packet waits behind an unanswered request.
        _objStation.Answers = False
        ' With answers off, this request never gets its reply, so the turnout's packet waits in
        ' the queue behind it.
        Dim tskHold As Task(Of Boolean) = CtcService.LoconetService.TxPacket(New PkSetLocoAdr(3))
        Dim tskSet As Task(Of Boolean)
        Using objCts As New CancellationTokenSource
            tskSet = objTrack.SetState("Diverging", objCts.Token)
            ' The disposition turns Pending while the packet waits. Canceling then makes the set
            ' return False.
            WaitFor(Function() objTrack.States.Disposition = PkStatesList.StateDisposition.Pending)
            objCts.Cancel()
        End Using
        ' A token that is already canceled, so the set and lock in the next line return False at
        ' once.
        Dim objCancelled As New CancellationToken(True)
        Dim tskaCalls() As Task(Of Boolean) = {tskSet, tskHold, objTrack.SetState("Diverging", objCancelled), objRoute.Lock(objCancelled)}
        Assert.True(Task.WaitAll(tskaCalls, 3000))
        Assert.Equal({False, False, False}, {tskSet.Result, tskaCalls(2).Result, tskaCalls(3).Result})
        ' Nothing changed: the turnout is still Straight and Set, and the route is still Unlocked.
        Assert.Equal({"Straight", "Set", "Unlocked"}, {objTrack.State.Name, objTrack.States.Disposition.ToString, objRoute.State.ToString})
        _objStation.Answers = True
        ' With answers back on, the same calls succeed.
        Assert.True(objTrack.SetState("Diverging").Result)
        Assert.True(objRoute.Lock().Result)
    End Sub

    <Fact>
    Public Sub SetState_OnPlainTrackGivesNothing()
        Dim objPlain As New Track(Track.TrackType.TrackStraight, 3)
        CtcService.Tracks.Add(objPlain)
        CtcService.Start()
        ' A plain track has no states, so SetState returns Nothing instead of a task, for a name
        ' or for a TrackState.
        Assert.Null(objPlain.SetState("Straight"))
        Assert.Null(objPlain.SetState(Track.TrackState.Straight))
    End Sub

    <Fact>
    Public Async Function Route_LocksItsTurnouts_RefusesConflictsAndUnlockOfUnlocked() As Task
        Dim objFirst As Track = AddTurnout(5), objSecond As Track = AddTurnout(6)
        Dim objPlain As New Track(Track.TrackType.TrackStraight, 3)
        CtcService.Tracks.Add(objPlain)
        Dim objRoute As Route = AddRoute(New Route.RouteElement(objFirst, Track.TrackState.Diverging),
                                         New Route.RouteElement(objSecond, Track.TrackState.Diverging),
                                         New Route.RouteElement(objPlain, Track.TrackState.NoState))
        Dim objByTurnout As Route = AddRoute(New Route.RouteElement(objSecond, Track.TrackState.Straight))
        Dim objByTrack As Route = AddRoute(New Route.RouteElement(objPlain, Track.TrackState.NoState))
        CtcService.Start()
        Dim intSent As Integer = Written.Count

        Assert.True(Await objRoute.Lock())
        Assert.Equal(Route.RouteState.Locked, objRoute.State)
        For Each objTrack In {objFirst, objSecond}
            Assert.Equal("Diverging", objTrack.State.Name)
            Assert.Equal(PkStatesList.StateDisposition.Locked, objTrack.States.Disposition)
        Next
        ' All four Diverging packets are written. Both lists are sorted before comparing, so the
        ' order in which the two turnouts were set does not matter.
        Assert.Equal(objFirst.States("Diverging").Concat(objSecond.States("Diverging")).Select(AddressOf Hex).OrderBy(Function(s) s), Written(intSent).OrderBy(Function(s) s))

        ' A route sharing a locked turnout or a plain track of the locked route, or a direct set of a locked turnout
        Assert.False(Await objByTurnout.Lock())
        ' A route needing a turnout that another route has locked fails with the "could not be
        ' set" message.
        Assert.Contains($"[{objByTurnout}] contains turnouts that could not be set. Action aborted.", Messages())
        ' A route that only shares the plain track fails with the conflict message instead.
        Assert.False(Await objByTrack.Set())
        Assert.Contains($"[{objByTrack}] contains tracks in conflict with other routes. Action aborted.", Messages())
        ' A direct set of a locked turnout returns False, and the turnout stays Diverging.
        Assert.False(Await objSecond.SetState("Straight"))
        Assert.Equal("Diverging", objSecond.State.Name)

        Assert.True(Await objRoute.Unlock())
        Assert.Equal(Route.RouteState.Unlocked, objRoute.State)
        ' Unlock moves the turnouts from Locked back to Set.
        Assert.Equal(PkStatesList.StateDisposition.Set, objSecond.States.Disposition)
        ' A second Unlock on an unlocked route is refused.
        Assert.False(Await objRoute.Unlock())
        Assert.Contains($"[{objRoute}] is already unlocked. Action aborted.", Messages())

        ' Once unlocked, the other route sets the shared turnout and leaves it Set.
        Assert.True(Await objByTurnout.Set())
        Assert.Equal("Straight", objSecond.State.Name)
        ' Set, unlike Lock, leaves the turnout Set and the route Unlocked.
        Assert.Equal(PkStatesList.StateDisposition.Set, objSecond.States.Disposition)
        Assert.Equal(Route.RouteState.Unlocked, objByTurnout.State)
    End Function

    <Fact>
    Public Async Function Route_RefusesActionWhilePending() As Task
        Dim objRoute As Route = AddRoute(New Route.RouteElement(AddTurnout(5), Track.TrackState.Diverging))
        CtcService.Start()

        ' Both calls run on the CTC thread: the first waits for its packets' echoes, so the second finds it pending.
        Dim objResults As New TaskCompletionSource(Of Boolean())
        ' Both Lock calls start on the CTC thread before either is awaited. The first is still
        ' waiting for its packets' echoes, so the second finds the route pending.
        CtcService.Execute(Async Sub()
                               Dim tskFirst As Task(Of Boolean) = objRoute.Lock()
                               Dim tskSecond As Task(Of Boolean) = objRoute.Lock()
                               objResults.SetResult({Await tskFirst, Await tskSecond})
                           End Sub)
        ' The first Lock succeeds and the second is refused.
        Assert.Equal({True, False}, Await objResults.Task)
        Assert.Contains($"[{objRoute}] is in a pending state. Action aborted.", Messages())
        Assert.Equal(Route.RouteState.Locked, objRoute.State)
    End Function

    <Fact>
    Public Async Function SaveAndLoad_KeepRouteLengthAndRestoreLockedRoute() As Task
        Dim objTrack As Track = AddTurnout(5)
        Dim objRoute As Route = AddRoute(New Route.RouteElement(objTrack, Track.TrackState.Diverging))
        ' The route's Length is set before the definition is saved, so the load below can check
        ' that it came back.
        objRoute.Length = 40000
        Dim objDefinition As New IO.MemoryStream
        ' The definition is saved while the route is still unlocked.
        CtcService.Save(objDefinition, SerializationContent.Definition)
        CtcService.Start()
        Assert.True(Await objRoute.Lock())
        CtcService.Stop()
        Dim objState As New IO.MemoryStream
        ' The state is saved after Stop, with the route locked.
        CtcService.Save(objState, SerializationContent.State)

        objRoute.DeleteSelf()
        ' Both objects are deleted so that the load has to recreate them.
        objTrack.DeleteSelf()
        objDefinition.Position = 0
        CtcService.Load(objDefinition, SerializationContent.Definition)
        Dim objLoaded As Route = CtcService.Routes(objRoute.ID)
        Assert.Equal(40000, CInt(objLoaded.Length))
        ' A definition-only load gives an unlocked route.
        Assert.Equal(Route.RouteState.Unlocked, objLoaded.State)
        objState.Position = 0
        CtcService.Load(objState, SerializationContent.State)
        Assert.Equal(Route.RouteState.Locked, objLoaded.State)
        ' Loading the state restores the lock on the route and puts its turnout's disposition back
        ' to Locked.
        Assert.Equal(PkStatesList.StateDisposition.Locked, objLoaded.RouteElements(0).Track.States.Disposition)
    End Function

End Class
