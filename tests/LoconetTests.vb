Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>The LocoNet layer: packets, and LoconetService on the stand-in's COM3.</summary>
<Collection("COM3")>
Public Class LoconetTests
    Inherits CtcTestBase

    ''' <summary>
    ''' The handler adds to this list on the service's worker thread, so both it and the tests lock
    ''' it.
    ''' </summary>
    Private ReadOnly _lstReceived As New List(Of Packet)
    ''' <summary>
    ''' Kept in a field so Dispose can stop it after the test.
    ''' </summary>
    Private _objService As LoconetService

    ''' <summary>A LoconetService on COM3 that adds what it receives to _lstReceived; stopped after the test.</summary>
    Private Function StartService() As LoconetService
        ' The handler is attached before Start, so no packet received after Start is missed.
        _objService = New LoconetService With {.ComPort = 3}
        AddHandler _objService.RxPacketOnWorkerThread, Sub(objPacket)
                                                           SyncLock _lstReceived
                                                               _lstReceived.Add(objPacket)
                                                           End SyncLock
                                                       End Sub
        _objService.Start()
        Return _objService
    End Function

    Public Overrides Sub Dispose()
        ' If the service was never made, ?. gives Nothing, which If treats as False.
        If _objService?.IsStarted Then _objService.Stop()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Lets a call list function states inline instead of building an array first.
    ''' </summary>
    Private Shared Function Funcs(ParamArray enuaFuncs() As OnOff) As OnOff()
        Return enuaFuncs
    End Function

    ' Each decoded type built from fields, and the ParmsDesc its fields then give.
    Private Shared Function PacketCases() As List(Of Tuple(Of Packet, String))
        Dim objSwIn As New PkSwitchInput With {.Address = 1234, .Type = SwitchInputType.Input, .State = OnOff.On}
        Dim objInput As New PkInput With {.Address = 4095, .State = OnOff.On}
        Dim objMulti As New PkMultiSense With {.Type = MultiSenseType.TransponderDetect, .DeviceAddress = 4000, .TrDCCAddress = 3}
        Dim objLocoIO As New PkLocoIO With {.Address = &H51, .Command = PkLocoIO.CommandType.CvRead, .Register = 200, .SubAddress = 1}
        Dim objPeer As New PkPeerXfer With {.SourceID = 1}
        ' 255 does not fit in one data byte below &H80, so the case checks that a full byte value
        ' comes back whole in the eighth data position.
        objPeer(7) = 255
        Dim objImm As New PkImmediate With {.ByteCount = 3, .RepeatCount = 2}
        ' Data byte 1 is left at 0, which shows as 0 between 255 and 128 in the description.
        objImm(0) = 255 : objImm(2) = 128
        Dim objSlot As New PkLocoSlot With {.Slot = 5, .Address = 1234, .Speed = 10, .Direction = LocoDirection.Reverse, .Activity = SlotActivity.InUse}
        Dim objOps As New PkComStatOps
        Dim enuaOps() As SwitchState = objOps.CommandStationOps
        ' Only operations 0 and 35 are set Straight; the check below requires that no other of the
        ' 64 reads as Straight.
        enuaOps(0) = SwitchState.Straight : enuaOps(35) = SwitchState.Straight
        ' The changed array is written back through CommandStationOps so the packet's bytes are
        ' set from it.
        objOps.CommandStationOps = enuaOps
        Return New List(Of Tuple(Of Packet, String)) From {
            Tuple.Create(Of Packet, String)(New PkBusy, "None"),
            Tuple.Create(Of Packet, String)(New PkSetPowerOff, "None"),
            Tuple.Create(Of Packet, String)(New PkSetPowerOn, "None"),
            Tuple.Create(Of Packet, String)(New PkSetEmergStop, "None"),
            Tuple.Create(Of Packet, String)(New PkSetSlotSpeed(5, 100), "Slot=5 Spd=100"),
            Tuple.Create(Of Packet, String)(New PkSetSlotDirFunc(5, LocoDirection.Reverse, Funcs(OnOff.On, OnOff.Off, OnOff.On, OnOff.Off, OnOff.Off)),
                                            "Slot=5 Dir=Reverse Func(0-4)={On,Off,On,Off,Off}"),
            Tuple.Create(Of Packet, String)(New PkSetSlotFunc5to8(6, Funcs(OnOff.Off, OnOff.On, OnOff.Off, OnOff.On)), "Slot=6 Func(5-8)={Off,On,Off,On}"),
            Tuple.Create(Of Packet, String)(New PkSetSlotFunc9to12(7, Funcs(OnOff.On, OnOff.On, OnOff.Off, OnOff.Off)), "Slot=7 Func(9-12)={On,On,Off,Off}"),
            Tuple.Create(Of Packet, String)(New PkSetSwitch(2048, SwitchState.Thrown, OnOff.On), "Switch=2048 Dir=Thrown Key=On"),
            Tuple.Create(Of Packet, String)(objSwIn, "Adr=1234 Type=Input State=On"),
            Tuple.Create(Of Packet, String)(objInput, "Adr=4095 State=On"),
            Tuple.Create(Of Packet, String)(New PkLongAck With {.Type = LongAckType.SwitchState, .ProgOpsState = SwitchState.Straight}, "Type=SwitchState Ack=32"),
            Tuple.Create(Of Packet, String)(New PkSlotStatus(7, SlotActivity.InUse, ConsistType.ConsistTop, SpeedSteps.Dcc128),
                                            "Slot=7 Activity=InUse Consist=ConsistTop Steps=Dcc128"),
            Tuple.Create(Of Packet, String)(New PkSlotUnlink(3, 4), "Slot=3 From=4"),
            Tuple.Create(Of Packet, String)(New PkSlotLink(3, 4), "Slave=3 Master=4"),
            Tuple.Create(Of Packet, String)(New PkSlotMove(3, 0), "Src=3 Dest=0"),
            Tuple.Create(Of Packet, String)(New PkReqSlotData(9), "Slot=9"),
            Tuple.Create(Of Packet, String)(New PkGetSwitchState(1), "Num=1"),
            Tuple.Create(Of Packet, String)(New PkSetLocoAdrExp(9999), "Adr=9999"),
            Tuple.Create(Of Packet, String)(New PkSetLocoAdr(16383), "Adr=16383"),
            Tuple.Create(Of Packet, String)(objMulti, "Type=TransponderDetect Adr=4000"),
            Tuple.Create(Of Packet, String)(New PkSlotCommand, Nothing),
            Tuple.Create(Of Packet, String)(New PkLocoCommand, Nothing),
            Tuple.Create(Of Packet, String)(New PkSecurityElem With {.Address = 16383}, "Adr=16383"),
            Tuple.Create(Of Packet, String)(New PkLissy With {.DevAddr = 4095}, "Adr=4095"),
            Tuple.Create(Of Packet, String)(New PkFind With {.IsRequest = True}, "Request=True"),
            Tuple.Create(Of Packet, String)(objLocoIO, "Src=80 Dst=1/81 Data={2,200,0,0,1,0,0,0}"),
            Tuple.Create(Of Packet, String)(objPeer, "Src=1 Dst=0/0 Data={0,0,0,0,0,0,0,255}"),
            Tuple.Create(Of Packet, String)(New PkRdWrSlotDataExp, Nothing),
            Tuple.Create(Of Packet, String)(New PkRdWrSlotData, "Slot=0"),
            Tuple.Create(Of Packet, String)(objSlot, "Slot=5 Adr=1234 Spd=10 Dir=Reverse Activity=InUse"),
            Tuple.Create(Of Packet, String)(New PkFastClock, "Slot=123"),
            Tuple.Create(Of Packet, String)(New PkDccProgram(True, Nothing, 1024, 255), "Write=True Mode=DirectByte OpAdr=0 CV=1024 Val=255 Reply=0"),
            Tuple.Create(Of Packet, String)(objOps, "Slot=127"),
            Tuple.Create(Of Packet, String)(objImm, "Count=3 Repeat=2 Data={255,0,128,0,0}"),
            Tuple.Create(Of Packet, String)(New PkSpecialOem, Nothing)}
    End Function

    <Fact>
    Public Sub EachDecodedTypeKeepsItsFieldsThroughChecksumCloneSerializationAndDecoding()
        Dim lstCases As List(Of Tuple(Of Packet, String)) = PacketCases()
        ' SetParityByte is not public, so reflection calls it to set the checksum on packets built
        ' from fields.
        Dim objSetParity As MethodInfo = GetType(Packet).GetMethod("SetParityByte", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' The formatter uses no surrogate selector and a context for all streaming states.
        Dim objFormatter As New BinaryFormatter(Nothing, New StreamingContext(StreamingContextStates.All))
        For Each objCase In lstCases
            Dim objPacket As Packet = objCase.Item1
            objSetParity.Invoke(objPacket, Nothing)
            ' A case with no description expects ParmsDesc to equal the packet's own byte dump.
            Dim strDesc As String = If(objCase.Item2, objPacket.BytesToString)
            ' The XOR of every byte, checksum included, must be &HFF, which is the LocoNet
            ' checksum rule.
            Assert.Equal(&HFF, objPacket.Bytes.Aggregate(0, Function(intXor, bytByte) intXor Xor bytByte))
            ' Every byte after the opcode must have its high bit clear, as LocoNet data bytes do.
            Assert.True(objPacket.Bytes.Skip(1).All(Function(bytByte) bytByte < &H80), objPacket.GetType.Name)
            Assert.Equal(strDesc, objPacket.ParmsDesc)
            Dim objClone As Packet = CType(objPacket.Clone, Packet)
            Assert.IsType(objPacket.GetType, objClone)
            ' A clone keeps both the parameter description and the type description.
            Assert.Equal({strDesc, objPacket.Description}, {objClone.ParmsDesc, objClone.Description})
            Using objStream As New MemoryStream
                objFormatter.Serialize(objStream, objPacket)
                objStream.Position = 0
                ' The bytes survive a serialize and deserialize round trip unchanged.
                Assert.Equal(objPacket.Bytes, DirectCast(objFormatter.Deserialize(objStream), Packet).Bytes)
            End Using
        Next
        ' Fields packed into shared bytes read back beside each other.
        Dim lstPackets As List(Of Packet) = lstCases.Select(Function(objCase) objCase.Item1).ToList
        Dim objSwIn As PkSwitchInput = lstPackets.OfType(Of PkSwitchInput).Single
        ' These fields are read from the same packed bytes as Address 1234, so they show how one
        ' value is split among the other views.
        Assert.Equal({309, 3, CInt(DS54InputType.Aux)}, {CInt(objSwIn.DS54Address), CInt(objSwIn.DS54InputPair), CInt(objSwIn.DS54InputType)})
        Dim objInput As PkInput = lstPackets.OfType(Of PkInput).Single
        Assert.Equal({256, 16, 512, 4, CInt(DS54InputType.Switch)}, {CInt(objInput.BDL16Address), CInt(objInput.BDL16Port), CInt(objInput.DS54Address),
                                                               CInt(objInput.DS54InputPair), CInt(objInput.DS54InputType)})
        Dim objMulti As PkMultiSense = lstPackets.OfType(Of PkMultiSense).Single
        Assert.Equal({3, 251, 1}, {CInt(objMulti.TrDCCAddress), CInt(objMulti.TrDevAddress), CInt(objMulti.TrBlock)})
        Dim enuaOps() As SwitchState = lstPackets.OfType(Of PkComStatOps).Single.CommandStationOps
        Assert.Equal({0, 35}, Enumerable.Range(0, 64).Where(Function(intOp) enuaOps(intOp) = SwitchState.Straight).ToArray)

        ' Injected, each decodes into its own type with the same fields.
        StartService()
        For Each objCase In lstCases
            _objStation.Inject(objCase.Item1.Bytes)
        Next
        ' Greater-or-equal allows for packets beyond the injected ones without waiting forever for
        ' an exact count.
        WaitFor(Function() _lstReceived.Count >= lstCases.Count)
        For intIdx As Integer = 0 To lstCases.Count - 1
            ' Packets are compared by index, so they must be decoded in the order they were
            ' injected.
            Assert.IsType(lstCases(intIdx).Item1.GetType, _lstReceived(intIdx))
            Assert.Equal(lstCases(intIdx).Item1.ParmsDesc, _lstReceived(intIdx).ParmsDesc)
            ' Packets injected by the station were not sent by this service, so none is marked as
            ' an echo.
            Assert.False(_lstReceived(intIdx).IsEchoe)
        Next
    End Sub

    <Fact>
    Public Sub UnknownOpcodeAndCutOffPacketDecodeAsPkUnknown()
        StartService()
        _objStation.Inject(&H84, &H7B)          ' no such opcode
        _objStation.Inject(&HB2, &H1)           ' an input report cut off by the next opcode
        _objStation.Inject(&H83, &H7C)
        WaitFor(Function() _lstReceived.Count >= 3)
        ' A byte sequence with an opcode the decoder does not know becomes PkUnknown and keeps its
        ' bytes.
        Dim objUnknown As PkUnknown = Assert.IsType(Of PkUnknown)(_lstReceived(0))
        Assert.Equal("Unknown packet type", objUnknown.Description)
        Assert.Equal("84 7B", objUnknown.BytesToString)
        Dim objCorrupt As PkUnknown = Assert.IsType(Of PkUnknown)(_lstReceived(1))
        Assert.Equal("Corrupt packet", objCorrupt.Description)
        ' For a corrupt packet ParmsDesc is the raw byte dump.
        Assert.Equal("B2 01", objCorrupt.ParmsDesc)
        ' A clone of the corrupt packet stays PkUnknown with the same description and bytes.
        Dim objClone As PkUnknown = Assert.IsType(Of PkUnknown)(objCorrupt.Clone)
        Assert.Equal({"Corrupt packet", "B2 01"}, {objClone.Description, objClone.BytesToString})
        ' The opcode that cut off the previous packet is still decoded on its own.
        Assert.IsType(Of PkSetPowerOn)(_lstReceived(2))
    End Sub

    <Fact>
    Public Async Function SentPacketCompletesOnItsEchoAndARequestGetsItsReply() As Task
        Dim objService As LoconetService = StartService()
        Dim objSwitch As New PkSetSwitch(12, SwitchState.Straight, OnOff.On)
        ' TxPacket ends True once the station's echo of the packet comes back.
        Assert.True(Await objService.TxPacket(objSwitch))
        Assert.True(objSwitch.IsEchoe)
        ' A switch command gets no reply, so RxPacket stays Nothing.
        Assert.Null(objSwitch.RxPacket)
        WaitFor(Function() _lstReceived.Count = 1)
        ' The echo is raised to the handler as the same object that was sent.
        Assert.Same(objSwitch, _lstReceived(0))

        Dim objRequest As New PkSetLocoAdr(1234) With {.Tag = "mine"}
        ' The address request completes with the slot data the station sends back, held in
        ' RxPacket.
        Assert.True(Await objService.TxPacket(objRequest))
        Dim objSlot As PkLocoSlot = Assert.IsType(Of PkLocoSlot)(objRequest.RxPacket)
        Assert.Equal(1234, CInt(objSlot.Address))
        Assert.Equal(SlotActivity.Common, objSlot.Activity)
        ' The request's Tag is carried over to its reply.
        Assert.Equal("mine", objSlot.Tag)
        WaitFor(Function() _lstReceived.Contains(objSlot))

        ' The command station refuses the move: the long acknowledge is the reply.
        _objStation.RefuseMoves = True
        Dim objMove As New PkSlotMove(objSlot.Slot, 0)
        Await objService.TxPacket(objMove)
        ' With the move refused, the reply is a long acknowledge of type MoveSlots instead of slot
        ' data.
        Assert.Equal(LongAckType.MoveSlots, Assert.IsType(Of PkLongAck)(objMove.RxPacket).Type)
    End Function

    <Fact>
    Public Async Function PriorityPacketsGoFirstAndPrioritySpeedCoalescesPerSlot() As Task
        Dim objService As LoconetService = StartService()
        ' An unanswered request holds the TX thread while the others queue.
        _objStation.Answers = False
        Dim tskRequest As Task(Of Boolean) = objService.TxPacket(New PkSetLocoAdr(3))
        ' Waiting until the request is written ensures the packets below are queued behind it and
        ' not sent first.
        WaitFor(Function() Written.Count = 1)
        Dim tskNormal As Task(Of Boolean) = objService.TxPacket(New PkSetSwitch(5, SwitchState.Thrown, OnOff.On))
        Dim tskPriority As Task(Of Boolean) = objService.TxPriorityPacket(New PkSetPowerOn)
        objService.TxPrioritySpeed(9, 10)
        ' Two priority speeds for slot 9 are merged, so only the last one, 20, is sent.
        objService.TxPrioritySpeed(9, 20)
        objService.TxPrioritySpeed(8, 30)
        ' Even the unanswered request ends True here.
        Assert.Equal({True, True, True}, Await Task.WhenAll(tskRequest, tskNormal, tskPriority))
        WaitFor(Function() Written.Count = 5)
        ' Each written entry is cut to its opcode, or for A0 to opcode, slot and speed: the
        ' request first, then the priority power-on, slot 9 at &H14 = 20, slot 8 at &H1E = 30, and
        ' the normal switch last.
        Assert.Equal({"BF", "83", "A0-09-14", "A0-08-1E", "B0"}, Written.Select(Function(s) s.Substring(0, If(s.StartsWith("A0"), 8, 2))))
    End Function

    <Fact>
    Public Async Function StartFailsOnAPortWithoutStationAndStopEndsSending() As Task
        Dim objService As New LoconetService With {.ComPort = 4}
        ' Start throws when no station answers on the port, and the message names the port.
        Assert.Contains("COM4", Assert.Throws(Of ApplicationException)(Sub() objService.Start()).Message)
        Assert.False(objService.IsStarted)

        objService = StartService()
        Assert.True(objService.IsStarted)
        objService.Stop()
        Assert.False(objService.IsStarted)
        ' A send on a stopped service ends False and writes nothing.
        Assert.False(Await objService.TxPacket(New PkSetPowerOn))
        Assert.Empty(Written)

        ' Stopped while a request waits for its reply and a packet waits behind it: both end as not sent.
        objService = StartService()
        _objStation.Answers = False
        Dim tskaSends() As Task(Of Boolean) = {objService.TxPacket(New PkSetLocoAdr(3)), objService.TxPacket(New PkSetPowerOn)}
        WaitFor(Function() Written.Count = 1)
        objService.Stop()
        ' Stop ends both tasks within three seconds, the waiting request and the packet behind it.
        Assert.True(Task.WaitAll(tskaSends, 3000))
        Assert.Equal({False, False}, tskaSends.Select(Function(t) t.Result))
    End Function

    <Fact>
    Public Async Function ProgramAddressSendsItsThreeWrites() As Task
        Dim objService As LoconetService = StartService()
        ' ProgramAddress programs the decoder that answers at address 3 with the new address 1234.
        Await PkDccProgram.ProgramAddress(objService, New PkSetLocoAdr(3), 1234)
        ' Each raw write is copied into an empty PkDccProgram so that ParmsDesc can describe it.
        Dim lstTasks As List(Of PkDccProgram) = _objStation.Written.Select(Function(bytaPk)
                                                                                Dim objTask As New PkDccProgram
                                                                                bytaPk.CopyTo(objTask.Bytes, 0)
                                                                                Return objTask
                                                                            End Function).ToList
        ' The three writes come in order on CVs 17, 18 and 29, all in ops mode without feedback,
        ' sent to address 3.
        Assert.Equal({"Write=True Mode=OpsByteNoFeedback OpAdr=3 CV=17 Val=196 Reply=0",
                      "Write=True Mode=OpsByteNoFeedback OpAdr=3 CV=18 Val=210 Reply=0",
                      "Write=True Mode=OpsByteNoFeedback OpAdr=3 CV=29 Val=38 Reply=0"}, lstTasks.Select(Function(objTask) objTask.ParmsDesc).ToArray)
    End Function

    <Fact>
    Public Async Function GetProgramEntryReturnsTheBoardsReply() As Task
        Dim objService As LoconetService = StartService()
        Dim objReply As PkLocoIO = Await PkLocoIO.GetProgramEntry(objService, &H51, 1, 2)
        Assert.Equal(&H51, CInt(objReply.SourceID))
        ' The reply comes from board &H51; the test checks its register field and data positions 5
        ' to 7.
        Assert.Equal({6, 6, 7, 8}, {CInt(objReply.Register), CInt(objReply(5)), CInt(objReply(6)), CInt(objReply(7))})
        ' No board at another address: no reply.
        Assert.Null(Await PkLocoIO.GetProgramEntry(objService, &H52, 1, 0))
    End Function

    <Fact>
    Public Async Function GetInputsReturnsTheBoardsInputStates() As Task
        Dim objService As LoconetService = StartService()
        _objStation.Inputs = &H8001
        Dim objReply As PkLocoIO = Await PkLocoIO.GetInputs(objService, &H51)
        ' With Inputs &H8001 the reply carries the low byte, 1, at data position 5 and the high
        ' byte, &H80, at position 6.
        Assert.Equal({&H51, 4, 1, &H80}, {CInt(objReply.SourceID), CInt(objReply.Command), CInt(objReply(5)), CInt(objReply(6))})
        _objStation.Inputs = &H12
        objReply = Await PkLocoIO.GetInputs(objService, &H51)
        ' &H12 has a high byte of 0, so position 6 reads 0.
        Assert.Equal({&H12, 0}, {CInt(objReply(5)), CInt(objReply(6))})
    End Function

    <Fact>
    Public Async Function SpecialOemMessageKeepsTheLengthItCameWith() As Task
        Dim objService As LoconetService = StartService()
        ' The checksum byte is appended as &HFF XOR every byte, so the full packet XORs to &HFF.
        Dim fncWithChecksum = Function(bytaPk As IEnumerable(Of Byte)) bytaPk.Concat({CByte(bytaPk.Aggregate(&HFF, Function(intXor, bytByte) intXor Xor bytByte))}).ToArray
        ' 14 bytes plus the checksum make a 15-byte packet.
        Dim bytaShort() As Byte = fncWithChecksum({&HED, &HF, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12})
        _objStation.Inject(bytaShort)
        ' Two header bytes, 28 zero bytes and the checksum make 31 bytes.
        _objStation.Inject(fncWithChecksum(New Byte() {&HED, &H1F}.Concat(New Byte(27) {})))
        WaitFor(Function() _lstReceived.Count = 2)
        Dim objShort As PkSpecialOem = Assert.IsType(Of PkSpecialOem)(_lstReceived(0))
        Assert.Equal(bytaShort, objShort.Bytes)
        ' The longer message keeps all 31 bytes.
        Assert.Equal(31, Assert.IsType(Of PkSpecialOem)(_lstReceived(1)).Bytes.Length)
        ' Its clone, sent on, is 15 bytes and completes on its echo.
        Dim objClone As PkSpecialOem = Assert.IsType(Of PkSpecialOem)(objShort.Clone)
        Assert.True(Await objService.TxPacket(objClone))
        Assert.True(objClone.IsEchoe)
        ' The written entry matches the hex of the first 14 bytes, so the checksum byte is not
        ' part of it.
        Assert.Equal({BitConverter.ToString(bytaShort, 0, 14)}, Written)
    End Function

End Class
