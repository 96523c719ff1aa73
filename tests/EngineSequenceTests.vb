Imports System.IO
Imports RRAutoLib.CTC

''' <summary>
''' Engines (binding LocoNet slots) and sequences (recording and playing LocoNet traffic) on the stand-in.
''' </summary>
Public Class EngineSequenceTests
    Inherits CtcTestBase

    ''' <summary>
    ''' The engine is added before Start, so each test begins with the CTC started and this engine
    ''' in the definition.
    ''' </summary>
    Private Shared Function StartWithEngine(Optional srtAddress As UShort = 3) As Engine
        Dim objEngine As New Engine With {.Address = srtAddress}
        CtcService.Engines.Add(objEngine)
        CtcService.Start()
        Return objEngine
    End Function

    <Fact>
    Public Async Function Engine_BindsToStationSlot_UnbindSendsStopIdleMove() As Task
        Dim objEngine As Engine = StartWithEngine()
        ' False asks for a bind without forcing, which succeeds here because the slot is free.
        Assert.True(Await objEngine.BindSlot(False))
        Assert.True(objEngine.IsBound)
        ' A reset station gives address 3 the first free slot.
        Assert.Equal(CByte(1), objEngine.Slot)

        ' Only the packets written after this count are compared, so the bind traffic is left out.
        Dim intCount As Integer = Written.Count
        Assert.Equal(Engine.UnbindSlotResult.Unbound, Await objEngine.UnbindSlot(True))
        Assert.False(objEngine.IsBound)
        ' The unbind is three packets in order: speed 0 on slot 1, slot 1 set to Idle with no
        ' consist and 128 steps, then a move of slot 1 to slot 0.
        Assert.Equal({Hex(New PkSetSlotSpeed(1, 0)), Hex(New PkSlotStatus(1, SlotActivity.Idle, ConsistType.NoConsist, SpeedSteps.Dcc128)),
                      Hex(New PkSlotMove(1, 0))}, Written(intCount))
    End Function

    <Fact>
    Public Async Function Engine_BindTakesItsSlot_SecondEngineOfTheAddressIsRefused() As Task
        Dim objEngine As Engine = StartWithEngine()
        Dim objSecond As New Engine With {.Address = 3}
        Assert.True(Await objEngine.BindSlot(False))
        ' Reading slot 1 back from the station shows the bind left it InUse.
        Dim objRead As New PkReqSlotData(1)
        Await CtcService.LoconetService.TxPacket(objRead)
        Assert.Equal(SlotActivity.InUse, DirectCast(objRead.RxPacket, PkLocoSlot).Activity)
        ' A second engine on the same address is refused without force because the slot is already
        ' InUse.
        Assert.False(Await objSecond.BindSlot(False))
        Assert.False(objSecond.IsBound)
    End Function

    <Fact>
    Public Sub Engine_BindWithCancelledTokenOrInvalidAddressEnds()
        ' 16384 is one more than 16383, the largest address used for PkSetLocoAdr in the
        ' LoconetTests packet cases.
        Dim objInvalid As New Engine With {.Address = 16384}
        CtcService.Engines.Add(objInvalid)
        Dim objEngine As Engine = StartWithEngine()
        ' The token is cancelled before the call.
        Dim tskCancelled As Task(Of Boolean) = objEngine.BindSlot(False, New CancellationToken(True))
        Dim tskInvalid As Task(Of Boolean) = objInvalid.BindSlot(False)
        ' Only the ending of both tasks is checked, not the values they give.
        WaitFor(Function() tskCancelled.IsCompleted AndAlso tskInvalid.IsCompleted)
        Assert.False(objEngine.IsBound OrElse objInvalid.IsBound)
    End Sub

    <Fact>
    Public Async Function Engine_SlotInUseRefusedMoveAndNoAnswer_GiveMatchingResults() As Task
        Dim objEngine As Engine = StartWithEngine()
        ' Another throttle holds the slot: only a forced bind takes it.
        Dim objNullMove As New PkSlotMove(1, 1)
        ' The address request followed by a move of slot 1 onto itself puts the slot InUse, as
        ' another throttle would.
        Await CtcService.LoconetService.TxPacket(New PkSetLocoAdr(3))
        Await CtcService.LoconetService.TxPacket(objNullMove)
        Assert.Equal(SlotActivity.InUse, DirectCast(objNullMove.RxPacket, PkLocoSlot).Activity)
        Assert.False(Await objEngine.BindSlot(False))
        Assert.False(objEngine.IsBound)
        ' True forces the bind and takes the slot that was refused above.
        Assert.True(Await objEngine.BindSlot(True))

        _objStation.RefuseMoves = True
        ' With moves refused, a forced unbind still leaves the engine unbound and reports
        ' ForcedRejected.
        Assert.Equal(Engine.UnbindSlotResult.ForcedRejected, Await objEngine.UnbindSlot(True))
        Assert.False(objEngine.IsBound)
        ' The unbind left the slot idle: binding must take it with a null move, which is refused.
        Assert.False(Await objEngine.BindSlot(True))
        Assert.False(objEngine.IsBound)

        _objStation.RefuseMoves = False
        ' Moves are allowed again for the bind only, then refused so that the unforced unbind
        ' below gives Failed.
        Assert.True(Await objEngine.BindSlot(True))
        _objStation.RefuseMoves = True
        Assert.Equal(Engine.UnbindSlotResult.Failed, Await objEngine.UnbindSlot(False))

        _objStation.RefuseMoves = False
        Assert.True(Await objEngine.BindSlot(True))
        _objStation.Answers = False
        ' With the station silent, a forced unbind reports ForcedNoResponse and still unbinds the
        ' engine.
        Assert.Equal(Engine.UnbindSlotResult.ForcedNoResponse, Await objEngine.UnbindSlot(True))
        Assert.False(objEngine.IsBound)
        ' An unanswered address request binds nothing.
        Assert.False(Await objEngine.BindSlot(True))
        Assert.False(objEngine.IsBound)
    End Function

    <Fact>
    Public Async Function Engine_StopReleasesBoundEngines_SimulationSendsNothing() As Task
        Dim objEngine As Engine = StartWithEngine()
        Assert.True(Await objEngine.BindSlot(False))
        ' Counting first leaves only the packets written by Stop, whose last one is a move of slot
        ' 1 to slot 0.
        Dim intCount As Integer = Written.Count
        CtcService.Stop()
        Assert.False(objEngine.IsBound)
        Assert.Equal(Hex(New PkSlotMove(1, 0)), Written(intCount).Last)

        ' Reset frees the slot, and the empty Written check below shows it also clears the written
        ' log.
        _objStation.Reset()
        CtcService.SimulationMode = True
        CtcService.Start()
        Assert.True(Await objEngine.BindSlot(False))
        Assert.True(objEngine.IsBound)
        Assert.Equal(Engine.UnbindSlotResult.Unbound, Await objEngine.UnbindSlot(False))
        Assert.False(objEngine.IsBound)
        ' In simulation the bind and unbind both succeed and nothing reaches the station.
        Assert.Empty(Written())
    End Function

    <Fact>
    Public Async Function Sequence_RecordsPlaysBackWithSameGaps_SubstitutesSlot() As Task
        Dim objSequence As New Sequence
        CtcService.Sequences.Add(objSequence)
        CtcService.Start()
        Dim objSvc As LoconetService = CtcService.LoconetService

        ' Record returns True when recording starts; each packet sent afterwards is recorded with
        ' its time.
        Assert.True(objSequence.Record())
        Await objSvc.TxPacket(New PkSetSlotSpeed(5, 20))
        ' The sleeps give gaps of about 500 and 1000 ms, which the playback check compares
        ' against.
        Thread.Sleep(500)
        Await objSvc.TxPacket(New PkSetSlotDirFunc(5, LocoDirection.Reverse, {OnOff.On, OnOff.Off, OnOff.Off, OnOff.Off, OnOff.Off}))
        Thread.Sleep(1000)
        Await objSvc.TxPacket(New PkSetSlotSpeed(5, 0))
        ' The send completes on the echo, just before the echo is raised to the recorder.
        Await Task.Delay(300)
        objSequence.Stop()
        ' Not recorded once stopped.
        Await objSvc.TxPacket(New PkSetSlotSpeed(5, 9))

        Dim objItems As List(Of Sequence.SeqItem) = objSequence.GetItems
        ' Exactly three items: the packet sent after Stop is not among them.
        Assert.Equal({OpCodes.OPC_LOCO_SPD, OpCodes.OPC_LOCO_DIRF, OpCodes.OPC_LOCO_SPD}, objItems.Select(Function(i) i.Packet.OpCode).ToArray)
        ' Recorded times are measured from the first item, which is at zero.
        Assert.Equal(0.0, objItems(0).Time)

        ' Each recorded packet for slot 5 is rewritten to slot 7 before playback.
        Assert.True(objSequence.SubstituteSlot(5, 7))
        Dim objPlayed As New List(Of Packet)
        ' Only echoes are collected, so their TimeStamps mark when each played packet went out on
        ' the line.
        Dim delHandler As LoconetService.RxPacketOnWorkerThreadEventHandler = Sub(p) If p.IsEchoe Then objPlayed.Add(p)
        AddHandler objSvc.RxPacketOnWorkerThread, delHandler
        Dim intCount As Integer = Written.Count
        Assert.True(objSequence.Play())
        ' Recording is refused while the sequence is playing.
        Assert.False(objSequence.Record())
        Assert.Equal(Sequence.SeqStatus.Playing, objSequence.Status)
        Do While objSequence.Status <> Sequence.SeqStatus.Idle : Await Task.Delay(20) : Loop
        ' The extra delay lets the last echo reach the handler before it is removed.
        Await Task.Delay(100)
        RemoveHandler objSvc.RxPacketOnWorkerThread, delHandler

        Assert.Equal({Hex(New PkSetSlotSpeed(7, 20)), Hex(New PkSetSlotDirFunc(7, LocoDirection.Reverse, {OnOff.On, OnOff.Off, OnOff.Off, OnOff.Off, OnOff.Off})),
                      Hex(New PkSetSlotSpeed(7, 0))}, Written(intCount))
        For i As Integer = 1 To 2
            Dim dblRecorded As Double = objItems(i).Time - objItems(i - 1).Time
            Dim dblPlayed As Double = objPlayed(i).TimeStamp - objPlayed(i - 1).TimeStamp
            ' Each played gap must be within 0.8 to 1.25 times the recorded gap; the bounds are
            ' reciprocals, so early and late playback are given the same room.
            Assert.InRange(dblPlayed / dblRecorded, 0.8, 1.25)
        Next
    End Function

    <Fact>
    Public Async Function Sequence_SetItemsStopAndSaveLoad() As Task
        Dim objSequence As New Sequence
        CtcService.Sequences.Add(objSequence)
        ' Times are shifted so the first is zero.
        Assert.True(objSequence.SetItems(New List(Of Sequence.SeqItem) From {
            New Sequence.SeqItem(7.0, New PkSetSlotSpeed(4, 0)), New Sequence.SeqItem(2.0, New PkSetSlotSpeed(4, 30))}))
        ' Sorted by time and shifted by the smallest, 2.0, the times become 0 and 5, with the
        ' speed 30 item first.
        Assert.Equal({0.0, 5.0}, objSequence.GetItems.Select(Function(i) i.Time).ToArray)
        ' AutoBindInOpr is set to check that it survives a save and load.
        CtcService.Engines.Add(New Engine With {.Address = 1234, .AutoBindInOpr = True})

        Dim objStream As New MemoryStream
        CtcService.Save(objStream, SerializationContent.Definition)
        ' Both objects are deleted so the load creates them again from the stream.
        objSequence.DeleteSelf()
        CtcService.Engines.Single.DeleteSelf()
        objStream.Position = 0
        CtcService.Load(objStream, SerializationContent.Definition)
        Dim objEngine As Engine = CtcService.Engines.Single
        Assert.Equal(CUShort(1234), objEngine.Address)
        Assert.True(objEngine.AutoBindInOpr)
        objSequence = CtcService.Sequences.Single
        ' After the load the items are still in time order: speed 30 first, then speed 0.
        Assert.Equal({Hex(New PkSetSlotSpeed(4, 30)), Hex(New PkSetSlotSpeed(4, 0))}, objSequence.GetItems.Select(Function(i) Hex(i.Packet)))

        ' Stop ends a playback between its items.
        CtcService.Start()
        Dim intCount As Integer = Written.Count
        Assert.True(objSequence.Play())
        ' One second in, only the item at time 0 has been written; Stop comes before the item at
        ' time 5.
        Await Task.Delay(1000)
        objSequence.Stop()
        Assert.Equal(Sequence.SeqStatus.Idle, objSequence.Status)
        Assert.Equal({Hex(New PkSetSlotSpeed(4, 30))}, Written(intCount))
    End Function

End Class
