Imports RRAutoLib.CTC

' CtcService and the stand-in's command station are shared, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts with CtcService stopped, out of simulation mode, on COM3 with no objects, and the stand-in reset.
''' </summary>
Public MustInherit Class CtcTestBase
    Implements IDisposable

    Protected ReadOnly _objStation As CommandStation = CommandStation.Find("COM3")
    Private ReadOnly _objMessages As New List(Of KeyValuePair(Of CtcService.MessageCat, String))

    Protected Sub New()
        If CtcService.IsStarted Then CtcService.Stop()
        CtcService.SimulationMode = False
        CtcService.LoconetService.ComPort = 3
        _objStation.Reset()
        Dim objaLists As IEnumerable(Of CtcObjectBase)() = {CtcService.Tracks, CtcService.Blocks, CtcService.Routes,
            CtcService.Sensors, CtcService.Signals, CtcService.Accessories, CtcService.Labels, CtcService.Buttons,
            CtcService.Engines, CtcService.Sequences, CtcService.EventScripts, CtcService.StepScripts, CtcService.GlobalScripts}
        For Each objObject In objaLists.SelectMany(Function(l) l).ToList
            objObject.DeleteSelf()
        Next
        AddHandler CtcService.MessagePosted, AddressOf OnMessage
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If CtcService.IsStarted Then CtcService.Stop()
        CtcService.SimulationMode = False
        RemoveHandler CtcService.MessagePosted, AddressOf OnMessage
    End Sub

    Private Sub OnMessage(enuCat As CtcService.MessageCat, strMessage As String)
        SyncLock _objMessages
            _objMessages.Add(New KeyValuePair(Of CtcService.MessageCat, String)(enuCat, strMessage))
        End SyncLock
    End Sub

    ''' <summary>The messages posted so far, of the one category if given.</summary>
    Protected Function Messages(Optional enuCat As CtcService.MessageCat? = Nothing) As List(Of String)
        SyncLock _objMessages
            Return _objMessages.Where(Function(m) Not enuCat.HasValue OrElse m.Key = enuCat.Value).Select(Function(m) m.Value).ToList
        End SyncLock
    End Function

    ''' <summary>The packets written to the command station after the first intSkip, without their checksums.</summary>
    Protected Function Written(Optional intSkip As Integer = 0) As List(Of String)
        SyncLock _objStation.Written
            Return _objStation.Written.Skip(intSkip).Select(Function(b) BitConverter.ToString(b, 0, b.Length - 1)).ToList
        End SyncLock
    End Function

    ''' <summary>A packet's bytes without the checksum, which is set when it is sent.</summary>
    Protected Shared Function Hex(objPacket As Packet) As String
        Return BitConverter.ToString(objPacket.Bytes, 0, objPacket.Bytes.Length - 1)
    End Function

    ''' <summary>A turnout: Straight (one packet, active) and Diverging (two packets: coil on, coil off).</summary>
    Protected Shared Function AddTurnout(srtAddress As UShort) As Track
        Dim objTrack As New Track(Track.TrackType.TurnoutLeft, 3)
        objTrack.States.Add(Track.TrackState.Straight, "Straight", New PkSetSwitch(srtAddress, SwitchState.Straight, OnOff.On))
        objTrack.States.Add(Track.TrackState.Diverging, "Diverging", New PkSetSwitch(srtAddress, SwitchState.Thrown, OnOff.On), New PkSetSwitch(srtAddress, SwitchState.Thrown, OnOff.Off))
        CtcService.Tracks.Add(objTrack)
        Return objTrack
    End Function

    Protected Shared Sub WaitFor(fncDone As Func(Of Boolean))
        Assert.True(SpinWait.SpinUntil(fncDone, 3000))
    End Sub

End Class
