' A host of the library: runs LocoNet and a small CTC layout on the LocoNet interface stand-in (COM3).
Module Program

    Sub Main()
        ' LocoNet: request a locomotive address and print what comes back.
        Dim objLoconet As New LoconetService With {.ComPort = 3}
        AddHandler objLoconet.RxPacketOnWorkerThread, Sub(p) Console.WriteLine("  rx {0}: {1} ({2})", p.BytesToString, p.Description, p.ParmsDesc)
        objLoconet.Start()
        Dim objRequest As New PkSetLocoAdr(1234)
        Dim blnEcho As Boolean = objLoconet.TxPacket(objRequest).Result
        Console.WriteLine("Address request echoed: {0}", blnEcho)
        If objRequest.RxPacket IsNot Nothing Then Console.WriteLine("Reply: {0} ({1})", objRequest.RxPacket.Description, objRequest.RxPacket.ParmsDesc)
        objLoconet.Stop()

        ' CTC: a turnout with two states and a route that throws it.
        AddHandler CtcService.MessagePosted, Sub(c, m) Console.WriteLine("[{0}] {1}", c, m)
        CtcService.LoconetService.ComPort = 3
        Dim objTurnout As New Track(Track.TrackType.TurnoutLeft, 1)
        objTurnout.States.Add(Track.TrackState.Straight, "Straight", New PkSetSwitch(5, SwitchState.Straight, OnOff.On))
        objTurnout.States.Add(Track.TrackState.Diverging, "Diverging", New PkSetSwitch(5, SwitchState.Thrown, OnOff.On))
        CtcService.Tracks.Add(objTurnout)
        Dim objRoute As New Route
        CtcService.Routes.Add(objRoute)
        objRoute.RouteElements.Add(New Route.RouteElement(objTurnout, Track.TrackState.Straight))

        CtcService.Start()
        objTurnout.Press().Wait()
        objTurnout.Release().Wait()
        Console.WriteLine("{0} is {1}", objTurnout.Name, objTurnout.State.Name)
        Console.WriteLine("Route set: {0}", objRoute.Set().Result)
        Console.WriteLine("{0} is {1}, route {2}", objTurnout.Name, objTurnout.State.Name, objRoute.State)
        CtcService.Stop()
    End Sub

End Module
