' Exercises the COM-facing LocoNet wrappers by driving them directly from .NET tests. A
' LoconetService is started on the shared port, packets are sent through it, and the bytes the
' command station records are compared with packets built by Pk, which appends the checksum.
' Received wrappers are collected by an RxPacket handler, and WaitFor polls until the expected
' writes or receptions appear. Every test that starts the service stops it in Finally, so the next
' test finds the port free.
Imports Ccw = RRAutoLib.Loconet_CCW

''' <summary>The COM wrappers (Loconet_CCW) used as plain .NET classes, on the LocoNet interface stand-in.</summary>
<Collection("COM3")>
Public Class CcwTests
    Inherits CtcTestBase

    ' A whole packet: the given bytes and their checksum.
    Private Shared Function Pk(ParamArray bytData() As Byte) As Byte()
        ' The checksum starts at FF and XORs in each byte, e.g. Pk(&H83) gives FF Xor 83 = 7C, and
        ' Pk(&HB0, 5, &H31) gives 4F, 4A, then 7B.
        Dim bytChk As Byte = &HFF
        For Each bytByte As Byte In bytData
            bytChk = bytChk Xor bytByte
        Next
        Return bytData.Concat({bytChk}).ToArray
    End Function

    ''' <summary>
    ''' The command station's list is filled from another thread, so it is read under the same lock
    ''' the list itself serves as.
    ''' </summary>
    Private Function WasWritten(bytaPacket() As Byte) As Boolean
        SyncLock _objStation.Written
            ' Arrays compare by reference, so SequenceEqual is needed to match by content,
            ' checksum included.
            Return _objStation.Written.Any(Function(b) b.SequenceEqual(bytaPacket))
        End SyncLock
    End Function

    Private Shared Function Received(Of T)(objaRx As List(Of Object)) As List(Of T)
        SyncLock objaRx
            ' Copying into a new list inside the lock gives callers a snapshot that the receive
            ' handler cannot change while they enumerate it.
            Return objaRx.OfType(Of T).ToList
        End SyncLock
    End Function

    <Fact>
    Public Sub ServiceWrapperSendsWrappersAndRaisesThemOnReceive()
        Dim objService As New Ccw.LoconetService With {.ComPort = 3}
        Dim objaRx As New List(Of Object)
        AddHandler objService.RxPacket, Sub(objPacket)
                                            SyncLock objaRx
                                                objaRx.Add(objPacket)
                                            End SyncLock
                                        End Sub
        Assert.Null(objService.Start())
        Try
            Assert.True(objService.IsStarted)
            ' A second Start on a running service also returns Nothing instead of an error text.
            Assert.Null(objService.Start())

            ' Wrapped packets go out as their wrapped packets; the echo comes back wrapped again.
            Dim objSwitch As New Ccw.PkSetSwitch With {.Switch = 134, .State = SwitchState.Straight}
            objService.TxPacket(objSwitch)
            objService.TxPriorityPacket(New Ccw.PkSetPowerOn)
            objService.TxPriorityBufferedSpeed(5, 40)
            WaitFor(Function() WasWritten(Pk(&HB0, &H5, &H31)) AndAlso
                               WasWritten(Pk(&H83)) AndAlso
                               WasWritten(Pk(&HA0, 5, 40)))
            ' The echo is a new wrapper object, so it is matched to the sent one by ID rather than
            ' by reference.
            WaitFor(Function() Received(Of Ccw.PkSetSwitch)(objaRx).Any(Function(p) p.ID = objSwitch.ID))

            ' A reply's ReqID is the ID of the request it was matched to.
            Dim objReq As New Ccw.PkGetSwitchState With {.Switch = 134}
            objService.TxPacket(objReq)
            WaitFor(Function() Received(Of Ccw.PkLongAck)(objaRx).Any)
            ' Single also checks that exactly one long acknowledgement arrived for the request.
            Assert.Equal(objReq.ID, Received(Of Ccw.PkLongAck)(objaRx).Single.ReqID)

            ' Only packet wrappers are sent.
            Assert.Throws(Of ApplicationException)(Sub() objService.TxPacket(New PkSetSwitch))
            Assert.Throws(Of ApplicationException)(Sub() objService.TxPriorityPacket("B0 05 31"))

            ' Layout reports come in as the matching wrapper types.
            _objStation.Inject(Pk(&HB2, &H5, &H50))
            _objStation.Inject(Pk(&HB1, &H5, &H30))
            _objStation.Inject(Pk(&HE7, &HE, 5, &H33, 3, 0, 0, 7, 0, 0, 0, 0, 0))
            WaitFor(Function() Received(Of Ccw.PkInput)(objaRx).Any AndAlso Received(Of Ccw.PkSwitchInput)(objaRx).Any AndAlso
                               Received(Of Ccw.PkLocoSlot)(objaRx).Any(Function(p) p.Slot = 5 AndAlso p.Address = 3))
            ' Of the three injected reports, exactly one is expected to arrive as a PkInput.
            Assert.Single(Received(Of Ccw.PkInput)(objaRx))
        Finally
            ' Stopping in Finally releases the shared port even when an assertion fails, so later
            ' tests can start it.
            objService.Stop()
        End Try
        Assert.False(objService.IsStarted)
    End Sub

    <Fact>
    Public Sub SetDcc4DigitAddressWritesInTheModeGiven()
        Dim objService As New Ccw.LoconetService With {.ComPort = 3}
        Assert.Null(objService.Start())
        Try
            Dim objProgrammer As New Ccw.PkDccProgram
            objProgrammer.SetDcc4DigitAddress(objService, DccProgMode.PagedByte, 1234)
            ' Each SetDcc4DigitAddress call writes three packets, one each for CV17, CV18 and
            ' CV29, so the count reaches 3 and then 6.
            WaitFor(Function() Written.Count = 3)
            objProgrammer.SetDcc4DigitAddress(objService, DccProgMode.DirectByte, 1234)
            WaitFor(Function() Written.Count = 6)
        Finally
            objService.Stop()
        End Try
        Dim lstTasks As List(Of String) = _objStation.Written.Select(Function(bytaPk)
                                                                         Dim objTask As New PkDccProgram
                                                                         ' Copying the written bytes, checksum included, into
                                                                         ' a fresh PkDccProgram lets its ProgMode and
                                                                         ' CvNumber fields decode them.
                                                                         bytaPk.CopyTo(objTask.Bytes, 0)
                                                                         Return objTask.ProgMode.ToString & " CV" & objTask.CvNumber
                                                                     End Function).ToList
        Assert.Equal({"PagedByte CV17", "PagedByte CV18", "PagedByte CV29", "DirectByte CV17", "DirectByte CV18", "DirectByte CV29"}, lstTasks)
    End Sub

    <Fact>
    Public Sub ServiceWrapperReturnsTheErrorTextOfAFailedStart()
        Dim objService As New Ccw.LoconetService With {.ComPort = 9}
        ' A failed Start returns its error text instead of throwing, and the text names the port.
        Assert.Contains("COM9", objService.Start())
        Assert.False(objService.IsStarted)
        objService.Stop()
    End Sub

    <Fact>
    Public Sub WrappersCreatedFromComSetTheWrappedPacketsBytes()
        Dim objSwitch As New Ccw.PkSetSwitch With {.Switch = 134, .State = SwitchState.Straight, .Key = OnOff.Off}
        Assert.Equal(New Byte() {&HB0, &H5, &H21}, objSwitch.Bytes.Take(3))
        Assert.Equal("B0 05 21 00", objSwitch.BytesToString(True))

        ' SetFunction changes one function and keeps the others.
        Dim objFunc As New Ccw.PkSetSlotFunc5to8 With {.Slot = 7}
        objFunc.SetFunction(0, OnOff.On)
        objFunc.SetFunction(2, OnOff.On)
        ' Functions 0 and 2 set bits 1 and 4, giving the value 5 in the third byte.
        Assert.Equal(New Byte() {&HA2, 7, &H5}, objFunc.Bytes.Take(3))
    End Sub

End Class
