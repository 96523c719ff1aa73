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
    End Sub

End Module
