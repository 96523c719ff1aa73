Imports System.IO
Imports RRAutoLib.CTC
Imports RRAutoLib.Scripting

''' <summary>
''' User scripts: event scripts bound to object events, step scripts, global scripts, compile errors.
''' </summary>
<Collection("COM3")>
Public Class ScriptTests
    Inherits CtcTestBase

    ''' <summary>
    ''' VB runs the base constructor first, and it turns simulation mode off. Setting it here
    ''' afterwards makes every test in this class run simulated.
    ''' </summary>
    Public Sub New()
        CtcService.SimulationMode = True
    End Sub

    Private Shared Function AddEventScript(strScript As String, objOwner As ISupportsScriptEvents, strEventName As String) As EventScript
        Dim objScript As New EventScript With {.Script = strScript}
        ' Each script made by this helper has exactly one binding.
        objScript.EventBindings.Add(New EventScript.EventBinding With {.Owner = objOwner, .EventName = strEventName})
        CtcService.EventScripts.Add(objScript)
        Return objScript
    End Function

    <Fact>
    Public Sub EventScript_CallingGlobalFunction_CancelsRelease_AndWithoutItReleaseSteps()
        Dim objTrack As Track = AddTurnout(5)
        ' The global script's lines are joined with vbLf. The event script below calls Veto by
        ' name.
        CtcService.GlobalScripts.Add(New GlobalScript With {.Script = "Public Function Veto() As Boolean" & vbLf & "Return True" & vbLf & "End Function"})
        Dim objScript = AddEventScript("e.ReqCancel.Value = Veto()", objTrack, "BeforeOperateRelease")

        CtcService.Start()
        ' Scripts are bound after Start and unbound after Stop, as these two asserts check.
        Assert.True(IsScriptBound)
        ' Wait returning True only shows that the task finished. The release was canceled through
        ' Veto, so the turnout stays Straight.
        Assert.True(objTrack.Release().Wait(5000))
        Assert.Equal("Straight", objTrack.State.Name)
        Assert.Contains($"Native operation for [{objTrack}] was canceled by user script.", Messages())
        CtcService.Stop()
        Assert.False(IsScriptBound)

        ' A disabled script is left unbound on the next Start, so this Release steps to Diverging.
        objScript.Enabled = False
        CtcService.Start()
        Assert.True(objTrack.Release().Wait(5000))
        Assert.Equal("Diverging", objTrack.State.Name)
    End Sub

    <Fact>
    Public Sub EventScripts_AScriptThatEndsLeavesTheNextOnesAwait_SoItsCancelHolds()
        Dim objTrack As Track = AddTurnout(5)
        ' The first script calls e.EndAwait and then keeps running. The second script waits 400 ms
        ' before canceling.
        AddEventScript("e.EndAwait()" & vbLf & "Await Task.Delay(100)", objTrack, "BeforeOperateRelease")
        AddEventScript("Await Task.Delay(400)" & vbLf & "e.ReqCancel.Value = True", objTrack, "BeforeOperateRelease")
        CtcService.Start()
        Assert.True(objTrack.Release().Wait(5000))
        ' The turnout stays Straight, so the operation still waited for the second script and
        ' honoured its late cancel.
        Assert.Equal("Straight", objTrack.State.Name)
    End Sub

    <Fact>
    Public Sub EventScript_BindSlotBindsOnlyAnEngineThatAutoBinds()
        Dim objTrack As Track = AddTurnout(5)
        Dim objAuto As New Engine With {.Address = 3, .AutoBindInOpr = True}, objManual As New Engine With {.Address = 4}
        CtcService.Engines.Add(objAuto)
        CtcService.Engines.Add(objManual)
        ' BindSlot is awaited for every engine. The assert expects only the engine with
        ' AutoBindInOpr to end up bound.
        AddEventScript("For Each objEngine In CtcService.Engines" & vbLf & "Await objEngine.BindSlot()" & vbLf & "Next", objTrack, "BeforeOperatePress")
        CtcService.Start()
        Assert.True(objTrack.Press().Wait(5000))
        Assert.Equal({True, False}, {objAuto.IsBound, objManual.IsBound})
    End Sub

    <Fact>
    Public Sub DeletingStepScript_RemovesEventScriptBindingsToIt()
        Dim objStep As New StepScript
        CtcService.StepScripts.Add(objStep)
        ' The script is empty. What matters is its binding to the StepScript's BeforeStart.
        Dim objScript = AddEventScript("", objStep, "BeforeStart")
        objStep.DeleteSelf()
        Assert.Empty(objScript.EventBindings)
    End Sub

    <Fact>
    Public Sub SyntaxError_IsReportedWithItsScriptAndLine_AndNothingIsBound()
        Dim objTrack As New Track(Track.TrackType.TurnoutLeft, 3)
        CtcService.Tracks.Add(objTrack)
        ' An unbound script with valid code, so it adds no error.
        CtcService.EventScripts.Add(New EventScript With {.Script = "Dim x As Integer = 1"})
        Dim objScript = AddEventScript("Dim x As Integer = 1" & vbCrLf & "If x = 1 Then" & vbCrLf & "x = 2", objTrack, "BeforeOperateRelease")

        Dim objError = Assert.Single(ValidateScript())
        Assert.Equal($"EventScript: {objScript.Name}", objError.Location)
        Assert.Equal("User Script", objError.CodeType)
        Assert.Equal(2, objError.Line)

        CtcService.Start()
        Assert.False(IsScriptBound)
        Assert.Contains(Messages(), Function(m) m.StartsWith($"EventScript: {objScript.Name} (2,"))
    End Sub

    <Fact>
    Public Sub StepScript_RunsStepsInOrder_Completes_Loops_AndStopsBetweenSteps()
        Dim strSteps As String = ""
        For Each strStep In {"A", "B", "C"}
            ' Each of steps A, B and C posts "step X" and then awaits 400 ms, so one pass takes
            ' about 1.2 seconds.
            strSteps &= $"o.Step(""{strStep}"", Async Function()" & vbLf &
                        $"CtcService.PostMessage(CtcService.MessageCat.Native, ""step {strStep}"")" & vbLf &
                        "Await Task.Delay(400)" & vbLf & "End Function)" & vbLf
        Next
        Dim objScript As New StepScript With {.Script = strSteps}
        CtcService.StepScripts.Add(objScript)
        AddEventScript("CtcService.PostMessage(CtcService.MessageCat.Native, ""Completed event"")", objScript, "Completed")

        CtcService.Start()
        Assert.Equal({"A", "B", "C"}, objScript.StepNames)
        Assert.True(objScript.StartAt(0).Wait(5000))
        ' Messages are taken from just after the start message: the three steps, the completion
        ' line, and then the Completed event script's message.
        Assert.Equal({"step A", "step B", "step C", $"[{objScript}] completed normally.", "Completed event"},
                     Messages().SkipWhile(Function(m) Not m.Contains("started at step [A]")).Skip(1))

        objScript.Loop = True
        ' With Loop set, the run starts at B: B, C, A, B, and so on. The task is kept so the test
        ' can wait for it after Stop.
        Dim tskRun As Task = objScript.StartAt(1)
        ' "step B" appears three times in all: once from the first run and twice from this one.
        ' Stop therefore lands during the second B, and the run ends "stopped in step [B]" with no
        ' C after it.
        Assert.True(SpinWait.SpinUntil(Function() Messages().Where(Function(m) m = "step B").Count = 3, 5000))
        objScript.Stop()
        Assert.True(tskRun.Wait(5000))
        Assert.False(objScript.Running)
        Dim objRun = Messages().SkipWhile(Function(m) Not m.Contains("started at step [B]")).ToList
        Assert.Equal({"step B", "step C", "step A", "step B"}, objRun.Where(Function(m) m.StartsWith("step")))
        Assert.Equal($"[{objScript}] was stopped in step [B].", objRun.Last)
    End Sub

    <Fact>
    Public Sub StepScript_LoopOfStepsThatNeverAwait_RunsUntilStopped()
        ' Both steps are plain Subs that never await. B posts once when intPasses reaches 100000,
        ' which shows the loop keeps running and that Stop still ends it.
        Dim objScript As New StepScript With {.Loop = True, .Script = "Dim intPasses As Integer" & vbLf &
            "o.Step(""A"", Sub() intPasses += 1)" & vbLf &
            "o.Step(""B"", Sub() If intPasses = 100000 Then CtcService.PostMessage(CtcService.MessageCat.Native, ""looped""))"}
        CtcService.StepScripts.Add(objScript)
        CtcService.Start()
        Dim tskRun As Task = objScript.StartAt(0)
        WaitFor(Function() Messages().Contains("looped"))
        objScript.Stop()
        Assert.True(tskRun.Wait(5000))
        Assert.False(objScript.Running)
    End Sub

    <Fact>
    Public Sub Route_RequestMadeWhileItsScriptsRun_IsRefused()
        Dim objRoute As New Route
        objRoute.RouteElements.Add(New Route.RouteElement(AddTurnout(5), Track.TrackState.Diverging))
        CtcService.Routes.Add(objRoute)
        ' The BeforeLock script holds the first Lock for 300 ms.
        AddEventScript("Await Task.Delay(300)", objRoute, "BeforeLock")
        CtcService.Start()
        ' Both Lock calls start at once. The second finds the route pending and is refused, while
        ' the first locks it.
        Dim tskaLocks() As Task(Of Boolean) = {objRoute.Lock(), objRoute.Lock()}
        Assert.True(Task.WaitAll(tskaLocks, 5000))
        Assert.Equal({True, False}, tskaLocks.Select(Function(t) t.Result))
        Assert.Contains($"[{objRoute}] is in a pending state. Action aborted.", Messages())
        Assert.Equal(Route.RouteState.Locked, objRoute.State)
    End Sub

    <Fact>
    Public Sub EventScript_IsSavedAndLoadedWithItsBindings()
        Dim objTrack As New Track(Track.TrackType.TurnoutLeft, 3)
        CtcService.Tracks.Add(objTrack)
        Dim objScript = AddEventScript("e.ReqCancel.Value = True", objTrack, "BeforeOperatePress")
        ' Enabled = False is saved along with the script, as the "False" in the assert below
        ' shows.
        objScript.Enabled = False

        Using objStream As New MemoryStream
            CtcService.Save(objStream, SerializationContent.Definition)
            objStream.Position = 0
            CtcService.Load(objStream, SerializationContent.Definition)
        End Using

        Dim objLoaded = CtcService.EventScripts(objScript.ID)
        ' Loading creates new instances, and the ID finds the loaded copy.
        Assert.NotSame(objScript, objLoaded)
        Assert.Equal({"e.ReqCancel.Value = True", "False", "BeforeOperatePress"}, {objLoaded.Script, objLoaded.Enabled.ToString, objLoaded.EventBindings.Single.EventName})
        ' The binding's owner resolves to the loaded Track, the same instance as
        ' Tracks(objTrack.ID), not the old one.
        Assert.Same(CtcService.Tracks(objTrack.ID), objLoaded.EventBindings.Single.Owner)
    End Sub

End Class
