Imports System.IO
Imports RRAutoLib.CTC

''' <summary>
''' CtcService: start/stop, the CTC thread, guards, default names, save and load.
''' </summary>
<Collection("COM3")>
Public Class CtcServiceTests
    Inherits CtcTestBase

    <Fact>
    Public Sub StartOnStandIn_BroadcastsStatesQueriesSensorsAndStops()
        ' Only the turnout at address 5 has states; the TurnoutLeft track at 3 is added to show
        ' that a track without states adds nothing to the broadcast.
        AddTurnout(5)
        CtcService.Tracks.Add(New Track(Track.TrackType.TurnoutLeft, 3))   ' no states yet: nothing to broadcast
        CtcService.Start()
        Assert.True(CtcService.IsStarted)
        Assert.True(CtcService.LoconetService.IsStarted)

        ' The first packet expected is the broadcast of turnout 5's current state, Straight, with
        ' the key On.
        Dim objExpected As New List(Of String) From {Hex(New PkSetSwitch(5, SwitchState.Straight, OnOff.On))}
        ' The rest of the expected traffic is eight Off switch packets: addresses 1017 to 1020 for
        ' Straight, then the same four for Thrown, in that order.
        For Each enuState In {SwitchState.Straight, SwitchState.Thrown}
            For srtAddress As UShort = 1017 To 1020
                objExpected.Add(Hex(New PkSetSwitch(srtAddress, enuState, OnOff.Off)))
            Next
        Next
        ' The comparison is with the whole written list, so any extra packet, or the same packets
        ' in another order, fails the test.
        Assert.Equal(objExpected, Written())
        Assert.Contains("Broadcast states completed.", Messages())
        Assert.Contains("Query sensors completed.", Messages())

        CtcService.Stop()
        Assert.False(CtcService.IsStarted)
        Assert.False(CtcService.LoconetService.IsStarted)
    End Sub

    <Fact>
    Public Sub SimulationMode_StartsWithoutLoconetAndRecordsStates()
        Dim objTrack As Track = AddTurnout(5)
        ' The port number is never used here, because in simulation LoconetService stays stopped
        ' and Start does not open it.
        CtcService.LoconetService.ComPort = 9
        CtcService.SimulationMode = True
        CtcService.Start()
        Assert.False(CtcService.LoconetService.IsStarted)
        ' SetState returns a Task(Of Boolean); Result blocks the test thread until the CTC thread
        ' has finished the change.
        Assert.True(objTrack.SetState("Diverging").Result)
        Assert.Equal("Diverging", objTrack.State.Name)
        CtcService.Stop()
        CtcService.SimulationMode = False
        ' Simulation records the new state but writes no packet to the station.
        Assert.Empty(Written())
    End Sub

    <Fact>
    Public Sub CallFromOtherThread_RunsOnCtcThreadAndAwaitContinuesThere()
        Dim objTrack As Track = AddTurnout(5)
        CtcService.Start()
        ' The test runs off the CTC thread, so the SetState below has to be handed over to the CTC
        ' thread and awaited.
        Assert.False(CtcService.IsCurrentThread)
        Assert.True(objTrack.SetState(Track.TrackState.Diverging).Result)
        Assert.Contains(Hex(New PkSetSwitch(5, SwitchState.Thrown, OnOff.On)), Written())

        ' Work that throws is posted as a message and the thread goes on.
        CtcService.Execute(Sub() Throw New InvalidOperationException("boom"))
        ' The async lambda gives no Task back to Execute, so this completion source is how the
        ' test learns both thread checks.
        Dim objTcs As New TaskCompletionSource(Of Boolean())
        CtcService.Execute(Async Sub()
                               Dim blnBefore As Boolean = CtcService.IsCurrentThread
                               ' After this Await the continuation must come back on the CTC
                               ' thread for the second flag to be True.
                               Await Task.Delay(20)
                               objTcs.SetResult({blnBefore, CtcService.IsCurrentThread})
                           End Sub)
        ' Result blocks until the lambda sets its flags; {True, True} means both checks before and
        ' after the Await ran on the CTC thread.
        Assert.Equal({True, True}, objTcs.Task.Result)
        Assert.Contains("boom", Messages())

        ' A received packet is raised on the CTC thread.
        Dim objRx As New TaskCompletionSource(Of Boolean)
        ' The handler ignores every packet but PkInput and records whether it was raised on the
        ' CTC thread; TrySetResult keeps a second matching packet from throwing.
        Dim delRx As CtcService.RxPacketOnCtcThreadEventHandler = Sub(p) If TypeOf p Is PkInput Then objRx.TrySetResult(CtcService.IsCurrentThread)
        AddHandler CtcService.RxPacketOnCtcThread, delRx
        _objStation.Inject(&HB2, &H5, &H50, &H18)
        ' The two-second limit makes a missing event fail the test instead of hanging it.
        Assert.True(objRx.Task.Wait(2000))
        RemoveHandler CtcService.RxPacketOnCtcThread, delRx
        Assert.True(objRx.Task.Result)
    End Sub

    <Fact>
    Public Sub CallFromOtherThread_EndsWithTheErrorWhenItsWorkThrows()
        ' In simulation the three calls below reach the handlers without any LocoNet traffic.
        CtcService.SimulationMode = True
        Dim objTrack As Track = AddTurnout(5)
        Dim objButton As New Button With {.Behavior = Button.ButtonBehavior.PushState}
        CtcService.Buttons.Add(objButton)
        Dim objRoute As New Route
        objRoute.RouteElements.Add(New Route.RouteElement(objTrack, Track.TrackState.Diverging))
        CtcService.Routes.Add(objRoute)
        CtcService.Start()

        ' The host's change handler throws: each call ends with its error instead of never ending.
        For Each objObject As CtcObjectBase In {objTrack, objButton, objRoute}
            ' Every ObjectChanged handler on the three objects throws, so each state change below
            ' fails inside the CTC thread's work.
            AddHandler objObject.ObjectChanged, Sub(s, o) Throw New InvalidOperationException("host handler failed")
        Next
        For Each delCall As Func(Of Task) In {Function() objButton.Press(), Function() objRoute.Set(), Function() objTrack.SetState("Diverging")}
            ' The handler's exception comes back wrapped in an AggregateException from Wait; if
            ' the task never ended, Wait would return False after five seconds and nothing would
            ' be thrown.
            Dim objError = Assert.Throws(Of AggregateException)(Function() delCall().Wait(5000))
            Assert.Equal("host handler failed", objError.InnerException.Message)
        Next
    End Sub

    <Fact>
    Public Sub Guards_StoppedRefusesOperationsStartedRefusesDefinitionChanges()
        Dim objTrack As Track = AddTurnout(5)
        ' While stopped, both operations and Stop itself are refused.
        Assert.Throws(Of CtcIsStoppedException)(Sub() objTrack.Press())
        Assert.Throws(Of CtcIsStoppedException)(Sub() CtcService.Stop())

        CtcService.Start()
        Assert.Throws(Of CtcIsStartedException)(Sub() CtcService.Tracks.Add(New Track))
        Assert.Throws(Of CtcIsStartedException)(Sub() objTrack.Name = "T")
        Assert.Throws(Of CtcIsStartedException)(Sub() objTrack.DeleteSelf())
        ' The guard fires before the empty stream is read, since the error is
        ' CtcIsStartedException and not a read failure.
        Assert.Throws(Of CtcIsStartedException)(Sub() CtcService.Load(New MemoryStream, SerializationContent.Definition))
        Dim objEx = Assert.Throws(Of CtcIsStartedException)(Sub() CtcService.Start())
        Assert.Equal("Can not call [CtcService.Start] if CtcService is started.", objEx.Message)
    End Sub

    <Fact>
    Public Sub AddAndDelete_GiveDefaultNamesAndRemoveAssociations()
        Dim objFirst As Track = AddTurnout(5)
        Dim objSecond As Track = AddTurnout(5)
        ' Substring(5) drops the five letters of "Track", so a default name of "Track7" gives 7
        ' and the second turnout is expected to be "Track8".
        Dim intFirst As Integer = CInt(objFirst.DefaultName.Substring(5))
        Assert.Equal("Track" & intFirst, objFirst.Name)
        Assert.Equal("Track" & (intFirst + 1), objSecond.Name)

        Dim objRoute As New Route
        CtcService.Routes.Add(objRoute)
        Assert.StartsWith("Route", objRoute.Name)
        objRoute.RouteElements.Add(New Route.RouteElement(objFirst, Track.TrackState.Diverging))
        Dim objBlock As New Block
        CtcService.Blocks.Add(objBlock)
        ' Both tracks share one block, so deleting the block has to clear the association on each
        ' of them.
        objFirst.Block = objBlock
        objSecond.Block = objBlock

        ' Deleting the track also removes the route element that pointed at it.
        objFirst.DeleteSelf()
        Assert.Equal(0, objRoute.RouteElements.Count)
        Assert.False(CtcService.Tracks.Contains(objFirst))
        objBlock.DeleteSelf()
        Assert.Null(objSecond.Block)
    End Sub

    <Fact>
    Public Sub SaveAndLoad_DefinitionGivesSameObjectsAndStateRestoresTurnout()
        Dim objTrack As Track = AddTurnout(5)
        objTrack.Name = "East"
        Dim objRoute As New Route
        CtcService.Routes.Add(objRoute)
        objRoute.RouteElements.Add(New Route.RouteElement(objTrack, Track.TrackState.Diverging))
        Dim objDefinition As New MemoryStream
        ' The definition is saved before Start, while the turnout is still in its starting state.
        CtcService.Save(objDefinition, SerializationContent.Definition)

        CtcService.SimulationMode = True
        CtcService.Start()
        objTrack.SetState("Diverging").Wait()
        CtcService.Stop()
        Dim objState As New MemoryStream
        ' The state is saved after Stop and holds the Diverging set above.
        CtcService.Save(objState, SerializationContent.State)
        CtcService.SimulationMode = False

        ' The originals are deleted so the load has to build new objects under the same IDs.
        objTrack.DeleteSelf()
        objRoute.DeleteSelf()
        objDefinition.Position = 0
        CtcService.Load(objDefinition, SerializationContent.Definition)
        Dim objLoaded As Track = CtcService.Tracks(objTrack.ID)
        Assert.NotSame(objTrack, objLoaded)
        Assert.Equal("East", objLoaded.Name)
        Assert.Equal({"Straight", "Diverging"}, {objLoaded.States(Track.TrackState.Straight).Name, objLoaded.States(Track.TrackState.Diverging).Name})
        ' A definition load gives Straight and not the Diverging state the old object had when it
        ' was deleted.
        Assert.Equal("Straight", objLoaded.State.Name)
        ' The route element is resolved by ID to the newly loaded track, not to the deleted one.
        Assert.Same(objLoaded, CtcService.Routes(objRoute.ID).RouteElements(0).Track)

        objState.Position = 0
        ' A state load updates the objects already there: the same track instance stays in Tracks
        ' and only its state changes.
        CtcService.Load(objState, SerializationContent.State)
        Assert.Same(objLoaded, CtcService.Tracks(objTrack.ID))
        Assert.Equal("Diverging", objLoaded.State.Name)
    End Sub

End Class
