Imports System.IO
Imports System.Reflection
Imports RRAutoLib.CTC

''' <summary>
''' Sensors, signals, accessories, buttons and labels in the running CTC, on the stand-in's COM3.
''' </summary>
<Collection("COM3")>
Public Class ObjectsTests
    Inherits CtcTestBase

    ''' <summary>
    ''' Builds an active (OnOff.On) set-switch packet. The tests compare these through Hex, which
    ''' drops the checksum, so a packet built here matches the bytes written for the same address
    ''' and direction.
    ''' </summary>
    Private Shared Function Switch(srtAddress As UShort, enuState As SwitchState) As PkSetSwitch
        Return New PkSetSwitch(srtAddress, enuState, OnOff.On)
    End Function

    ''' <summary>A signal with the aspects Stop, Approach and Clear, each one packet to switch address srtAddress.</summary>
    Private Shared Function AddSignal(srtAddress As UShort) As Signal
        Dim objSignal As New Signal
        objSignal.States.Add(0, "Stop", Switch(srtAddress, SwitchState.Thrown))
        ' Approach holds two packets. For address 30 they are 30 Straight and then 31 Thrown, the
        ' order the signal test expects from Written().
        objSignal.States.Add(1, "Approach", Switch(srtAddress, SwitchState.Straight), Switch(CUShort(srtAddress + 1), SwitchState.Thrown))
        objSignal.States.Add(2, "Clear", Switch(CUShort(srtAddress + 1), SwitchState.Straight))
        ' Adding the signal to CtcService.Signals is what puts it in Start's broadcast and in
        ' saved definitions. The base class deletes everything in this list before the next test.
        CtcService.Signals.Add(objSignal)
        Return objSignal
    End Function

    ''' <summary>
    ''' Both states use the same address. State 0, Off (Thrown), is the one a fresh accessory starts
    ''' in: Start broadcasts 40 Thrown, and a definition-only load leaves it Off.
    ''' </summary>
    Private Shared Function AddAccessory(srtAddress As UShort) As Accessory
        Dim objAccessory As New Accessory
        objAccessory.States.Add(0, "Off", Switch(srtAddress, SwitchState.Thrown))
        objAccessory.States.Add(1, "On", Switch(srtAddress, SwitchState.Straight))
        CtcService.Accessories.Add(objAccessory)
        Return objAccessory
    End Function

    ''' <summary>
    ''' A sensor picks up a report only when both its ObservePacket type and its Address match. The
    ''' first test sets up neighbours that differ in just one of these.
    ''' </summary>
    Private Shared Function AddSensor(enuObserve As Sensor.ObservePacketType, srtAddress As UShort) As Sensor
        Dim objSensor As New Sensor With {.ObservePacket = enuObserve, .Address = srtAddress}
        CtcService.Sensors.Add(objSensor)
        Return objSensor
    End Function

    ''' <summary>
    ''' Behavior decides what Press and Release do. PushState follows the press, ToggleState flips
    ''' on release, and ManualState ignores both and changes only through SetState, as the button
    ''' test traces.
    ''' </summary>
    Private Shared Function AddButton(enuBehavior As Button.ButtonBehavior) As Button
        Dim objButton As New Button With {.Behavior = enuBehavior}
        CtcService.Buttons.Add(objButton)
        Return objButton
    End Function

    <Fact>
    Public Sub Sensor_ReportsOfItsPacketTypeAndAddress_SetStateAndRaiseEvents()
        ' objInput is the target, objOtherAddress differs only in address, objOtherType differs
        ' only in packet type, and objMulti listens for multi-sense reports at device address 200.
        Dim objInput As Sensor = AddSensor(Sensor.ObservePacketType.InputRep, 100)
        Dim objOtherAddress As Sensor = AddSensor(Sensor.ObservePacketType.InputRep, 101)
        Dim objOtherType As Sensor = AddSensor(Sensor.ObservePacketType.SwitchRep, 100)
        Dim objMulti As Sensor = AddSensor(Sensor.ObservePacketType.MultiSense, 200)
        ' The handlers bump these counters through Interlocked because they run apart from the
        ' test thread, which reads the counters in WaitFor and the asserts.
        Dim intChanged, intReported, intOthers As Integer
        AddHandler objInput.StateChanged, Sub(s, p) Interlocked.Increment(intChanged)
        AddHandler objInput.StateReported, Sub(s, p) Interlocked.Increment(intReported)
        AddHandler objOtherAddress.StateReported, Sub(s, p) Interlocked.Increment(intOthers)
        AddHandler objOtherType.StateReported, Sub(s, p) Interlocked.Increment(intOthers)
        ' The handlers are attached before Start, so the first injected report cannot pass unseen.
        CtcService.Start()

        Dim objReport As New PkInput With {.Address = 100, .State = OnOff.On}
        ' The same report goes in twice. Both raise StateReported (intReported reaches 2), but
        ' only the first changes Off to On. StateChanged therefore fires once, and the second
        ' report is logged as already set.
        _objStation.Inject(objReport.Bytes)
        _objStation.Inject(objReport.Bytes)
        ' WaitFor spins for up to 3 seconds. Reports are handled off the test thread, so the state
        ' asserts below hold only once both counts are reached.
        WaitFor(Function() intReported = 2 AndAlso intChanged = 1)
        Assert.Equal(OnOff.On, objInput.State)
        ' Both neighbours keep Off, the state a sensor has before any matching report.
        Assert.Equal(OnOff.Off, objOtherAddress.State)
        Assert.Equal(OnOff.Off, objOtherType.State)
        Assert.Contains("[Sensor." & objInput.Name & "] already set to [On].", Messages(CtcService.MessageCat.Native))

        ' A multi-sense transponder detect turns its sensor on, a transponder (gone) report turns it off.
        _objStation.Inject(New PkMultiSense With {.Type = MultiSenseType.TransponderDetect, .DeviceAddress = 200, .TrDCCAddress = 3}.Bytes)
        ' TransponderDetect at device address 200 turns objMulti on, and the following Transponder
        ' report turns it back off.
        WaitFor(Function() objMulti.State = OnOff.On)
        _objStation.Inject(New PkMultiSense With {.Type = MultiSenseType.Transponder, .DeviceAddress = 200, .TrDCCAddress = 3}.Bytes)
        WaitFor(Function() objMulti.State = OnOff.Off)
        ' The pause gives any late, unexpected events time to arrive, so the exact counts below
        ' are not checked too early.
        Thread.Sleep(100)
        ' Still 1, because the multi-sense reports changed only objMulti and never objInput.
        Assert.Equal(1, intChanged)
        Assert.Equal(0, intOthers)

        ' SetState from the host goes the same way.
        objInput.SetState(OnOff.Off).Wait()
        ' The state is already Off once the task from SetState has completed.
        Assert.Equal(OnOff.Off, objInput.State)
    End Sub

    <Fact>
    Public Sub Signal_SetByAspectName_SendsItsPacketsAndReleaseStepsToNextAspect()
        Dim objSignal As Signal = AddSignal(30)
        CtcService.Start()
        ' Reset after Start throws away the packets from Start's broadcast, so Written() holds
        ' only what SetAspect sends.
        _objStation.Reset()

        ' Result blocks until the call ends. True means the aspect name was found and its packets
        ' went out.
        Assert.True(objSignal.SetAspect("Approach").Result)
        Assert.Equal("Approach", objSignal.State.Name)
        Assert.Equal({Hex(Switch(30, SwitchState.Straight)), Hex(Switch(31, SwitchState.Thrown))}, Written())

        ' Press alone leaves the aspect unchanged, and each Release steps to the next key:
        ' Approach (1) to Clear (2).
        Assert.True(objSignal.Press.Result)
        Assert.Equal("Approach", objSignal.State.Name)
        Assert.True(objSignal.Release.Result)
        Assert.Equal("Clear", objSignal.State.Name)
        Assert.Equal(Hex(Switch(31, SwitchState.Straight)), Written.Last)
        ' Clear is the highest key, so Release wraps around to Stop, key 0.
        Assert.True(objSignal.Release.Result)
        Assert.Equal("Stop", objSignal.State.Name)

        ' An aspect the signal does not have is refused and sends nothing.
        Dim intCount As Integer = Written.Count
        Assert.False(objSignal.SetAspect("Dark").Result)
        Assert.Equal("Stop", objSignal.State.Name)
        Assert.Equal(intCount, Written.Count)
        ' The refusal goes to the Error category. It is matched by prefix because more text
        ' follows the quoted part.
        Assert.Contains(Messages(CtcService.MessageCat.Error), Function(m) m.StartsWith("[Signal." & objSignal.Name & "] has no state [Dark]"))
    End Sub

    <Fact>
    Public Sub Accessory_SetByStateName_SendsItsPackets()
        Dim objAccessory As Accessory = AddAccessory(40)
        CtcService.Start()
        ' Reset drops Start's broadcast of Off (40 Thrown), so only SetState's packet remains.
        _objStation.Reset()

        Assert.True(objAccessory.SetState("On").Result)
        Assert.Equal("On", objAccessory.State.Name)
        ' On is exactly one packet: 40 Straight.
        Assert.Equal({Hex(Switch(40, SwitchState.Straight))}, Written())
    End Sub

    <Fact>
    Public Sub Start_BroadcastsTurnoutSignalAndAccessoryStates_SkipsPendingOne()
        AddTurnout(5)
        AddSignal(30)
        Dim objPending As Signal = AddSignal(50)
        AddAccessory(40)
        ' This accessory has no states at all. The broadcast assert below looks only at the first
        ' three packets written.
        CtcService.Accessories.Add(New Accessory)
        ' A signal whose aspect is still being sent (no public call leaves one pending at start).
        GetType(PkStatesList).GetField("_enuDisposition", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(objPending.States, PkStatesList.StateDisposition.Pending)

        ' Start broadcasts each object's current state. objPending was forced to Pending through
        ' the private field above, so it is skipped and reported in Error, while the other objects
        ' are still sent.
        CtcService.Start()
        ' The first three packets are turnout 5 Straight (its first state), signal 30 Thrown
        ' (Stop) and accessory 40 Thrown (Off). In this case that is tracks, then signals, then
        ' accessories, each sending the state it starts in.
        Assert.Equal({Hex(Switch(5, SwitchState.Straight)), Hex(Switch(30, SwitchState.Thrown)), Hex(Switch(40, SwitchState.Thrown))}, Written.Take(3))
        ' The pending signal's Stop packet (50 Thrown) is never written.
        Assert.DoesNotContain(Hex(Switch(50, SwitchState.Thrown)), Written())
        Assert.Contains("Could not broadcast the state for [Signal." & objPending.Name & "] because it is in a pending disposition.", Messages(CtcService.MessageCat.Error))
        Assert.Contains("Broadcast states completed.", Messages(CtcService.MessageCat.Native))
    End Sub

    <Fact>
    Public Sub Buttons_PushToggleAndManualBehaviours()
        Dim objPush As Button = AddButton(Button.ButtonBehavior.PushState)
        Dim objToggle As Button = AddButton(Button.ButtonBehavior.ToggleState)
        Dim objManual As Button = AddButton(Button.ButtonBehavior.ManualState)
        ' Simulation mode is set before Start. The base class clears it again in Dispose and in
        ' the next test's constructor.
        CtcService.SimulationMode = True
        CtcService.Start()

        ' PushState is On while pressed and Off after release.
        Assert.True(objPush.Press.Result)
        Assert.Equal(OnOff.On, objPush.State)
        Assert.True(objPush.Release.Result)
        Assert.Equal(OnOff.Off, objPush.State)

        ' ToggleState: Press leaves it Off and the flip happens on Release. Two full press/release
        ' cycles therefore bring it from Off to On and back to Off.
        objToggle.Press.Wait()
        Assert.Equal(OnOff.Off, objToggle.State)
        objToggle.Release.Wait()
        Assert.Equal(OnOff.On, objToggle.State)
        objToggle.Press.Wait()
        objToggle.Release.Wait()
        Assert.Equal(OnOff.Off, objToggle.State)

        ' ManualState ignores press and release, and only SetState moves it.
        objManual.Press.Wait()
        objManual.Release.Wait()
        Assert.Equal(OnOff.Off, objManual.State)
        objManual.SetState(OnOff.On).Wait()
        Assert.Equal(OnOff.On, objManual.State)
    End Sub

    <Fact>
    Public Sub EventScripts_CancelButtonChangeAndSignalStep_RunOnLabelPressAndRelease()
        Dim objButton As Button = AddButton(Button.ButtonBehavior.PushState)
        Dim objSignal As Signal = AddSignal(30)
        Dim objLabel As New Label
        CtcService.Labels.Add(objLabel)
        ' In a Before event, setting e.ReqCancel.Value to True cancels the change that would
        ' follow. One script here carries two bindings on two different objects.
        Dim objCancel As New EventScript With {.Script = "e.ReqCancel.Value = True"}
        objCancel.EventBindings.Add(New EventScript.EventBinding With {.Owner = objButton, .EventName = "BeforeStateChange"})
        objCancel.EventBindings.Add(New EventScript.EventBinding With {.Owner = objSignal, .EventName = "BeforeOperateRelease"})
        CtcService.EventScripts.Add(objCancel)
        ' Doubled quotes escape the space literal. The last asserts expect e.Sender.ToString to
        ' give "Label.<name>", followed by the event name.
        Dim objPost As New EventScript With {.Script = "CtcService.PostMessage(CtcService.MessageCat.Native, e.Sender.ToString & "" "" & e.EventName)"}
        objPost.EventBindings.Add(New EventScript.EventBinding With {.Owner = objLabel, .EventName = "BeforeOperatePress"})
        objPost.EventBindings.Add(New EventScript.EventBinding With {.Owner = objLabel, .EventName = "BeforeOperateRelease"})
        CtcService.EventScripts.Add(objPost)
        CtcService.SimulationMode = True
        CtcService.Start()

        ' Press still returns True even though the state change was canceled, so the button stays
        ' Off.
        Assert.True(objButton.Press.Result)
        Assert.Equal(OnOff.Off, objButton.State)
        Assert.Contains("[Button." & objButton.Name & "] state change was canceled by user script.", Messages(CtcService.MessageCat.Native))
        ' The step from Stop to Approach is canceled by the script, yet Release still returns
        ' True.
        Assert.True(objSignal.Release.Result)
        Assert.Equal("Stop", objSignal.State.Name)
        Assert.Contains("Native operation for [Signal." & objSignal.Name & "] was canceled by user script.", Messages(CtcService.MessageCat.Native))

        ' A label has no state to change, so its press and release only run the bound scripts.
        Assert.True(objLabel.Press.Result)
        Assert.True(objLabel.Release.Result)
        Assert.Contains("Label." & objLabel.Name & " BeforeOperatePress", Messages(CtcService.MessageCat.Native))
        Assert.Contains("Label." & objLabel.Name & " BeforeOperateRelease", Messages(CtcService.MessageCat.Native))
    End Sub

    <Fact>
    Public Sub SaveAndLoad_DefinitionAndStateOfEachKind()
        Dim objSensor As Sensor = AddSensor(Sensor.ObservePacketType.SwitchRep, 2000)
        Dim objSignal As Signal = AddSignal(30)
        objSignal.Location = New Location(4, 5)
        Dim objAccessory As Accessory = AddAccessory(40)
        Dim objButton As Button = AddButton(Button.ButtonBehavior.ToggleState)
        Dim objLabel As New Label With {.Location = New Location(6, 7)}
        CtcService.Labels.Add(objLabel)
        ' The definition is saved before Start, while every object is still in its first state.
        Dim objDefinition As New MemoryStream
        CtcService.Save(objDefinition, SerializationContent.Definition)

        CtcService.SimulationMode = True
        CtcService.Start()
        ' Every object is moved off its first state, so the state stream saved after Stop differs
        ' from what the definition alone gives.
        objSensor.SetState(OnOff.On).Wait()
        objSignal.SetAspect("Clear").Wait()
        objAccessory.SetState("On").Wait()
        objButton.SetState(OnOff.On).Wait()
        CtcService.Stop()
        Dim objState As New MemoryStream
        CtcService.Save(objState, SerializationContent.State)

        objDefinition.Position = 0
        ' Loading the definition replaces the objects. The test fetches the new instances by the
        ' old IDs rather than reusing objSensor and the others.
        CtcService.Load(objDefinition, SerializationContent.Definition)
        Dim objSensor2 As Sensor = CtcService.Sensors(objSensor.ID)
        Dim objSignal2 As Signal = CtcService.Signals(objSignal.ID)
        Dim objAccessory2 As Accessory = CtcService.Accessories(objAccessory.ID)
        Dim objButton2 As Button = CtcService.Buttons(objButton.ID)
        Assert.Equal(Sensor.ObservePacketType.SwitchRep, objSensor2.ObservePacket)
        Assert.Equal(2000, CInt(objSensor2.Address))
        Assert.Equal(New Location(4, 5), objSignal2.Location)
        ' States are indexed by their Byte key, and keys 0 to 2 keep their names.
        Assert.Equal({"Stop", "Approach", "Clear"}, {objSignal2.States(CByte(0)).Name, objSignal2.States(CByte(1)).Name, objSignal2.States(CByte(2)).Name})
        ' The Clear state's first packet survives the round trip as 31 Straight.
        Assert.Equal(Hex(Switch(31, SwitchState.Straight)), Hex(objSignal2.States("Clear")(0)))
        ' The definition carries no states, so the accessory is Off and the sensor and button are
        ' Off.
        Assert.Equal("Off", objAccessory2.State.Name)
        Assert.Equal(Button.ButtonBehavior.ToggleState, objButton2.Behavior)
        Assert.Equal(New Location(6, 7), CtcService.Labels(objLabel.ID).Location)
        Assert.Equal({OnOff.Off, OnOff.Off}, {objSensor2.State, objButton2.State})

        objState.Position = 0
        ' Loading the state stream updates the instances already loaded from the definition,
        ' restoring what was set before Stop.
        CtcService.Load(objState, SerializationContent.State)
        Assert.Equal({OnOff.On, OnOff.On}, {objSensor2.State, objButton2.State})
        Assert.Equal({"Clear", "On"}, {objSignal2.State.Name, objAccessory2.State.Name})
    End Sub

    <Fact>
    Public Sub Delete_RemovesBlockSensorAndEventScriptBindings()
        Dim objSensor As Sensor = AddSensor(Sensor.ObservePacketType.InputRep, 1)
        ' The block refers to the sensor, so deleting the sensor must also clear Block.Sensor.
        Dim objBlock As New Block With {.Sensor = objSensor}
        CtcService.Blocks.Add(objBlock)
        Dim objaObjects As Scripting.ISupportsScriptEvents() = {objSensor, AddSignal(30), AddAccessory(40), AddButton(Button.ButtonBehavior.PushState), New Label}
        ' Only the Add helpers register their objects, so the label is added to Labels by hand.
        CtcService.Labels.Add(DirectCast(objaObjects(4), Label))
        Dim objScript As New EventScript
        For Each objObject In objaObjects
            ' Each of the five objects gets one StateChanged binding on the same script.
            objScript.EventBindings.Add(New EventScript.EventBinding With {.Owner = objObject, .EventName = "StateChanged"})
        Next
        CtcService.EventScripts.Add(objScript)

        For Each objObject In objaObjects
            ' The array is typed as ISupportsScriptEvents, and every element is a CtcObjectBase.
            ' Each DeleteSelf also removes that object's binding, so the script ends with none.
            DirectCast(objObject, CtcObjectBase).DeleteSelf()
        Next
        Assert.Null(objBlock.Sensor)
        Assert.Empty(objScript.EventBindings)
        ' All five lists are empty. The block itself stays in Blocks and is not counted here.
        Assert.Equal({0, 0, 0, 0, 0}, {CtcService.Sensors.Count, CtcService.Signals.Count, CtcService.Accessories.Count, CtcService.Buttons.Count, CtcService.Labels.Count})
    End Sub

End Class
