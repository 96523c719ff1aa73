Imports System.Runtime.Serialization
Imports System.Threading
Imports RRAutoLib.Loconet
Imports RRAutoLib.Scripting


Namespace CTC

  ''' <summary>
  ''' Represents a CTC Sensor.
  ''' </summary>
  <Serializable>
  Public NotInheritable Class Sensor
    Inherits CtcObjectBase
    Implements ISupportsScriptEvents

    ''' <summary>
    ''' Creates a sensor.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Deserialization constructor. Three stored layouts are tried in turn: the current keys, then
    ''' an older layout that stored the device under "InputRepConfig", then the oldest layout that
    ''' rebuilt the address from the raw bytes of an input packet. Reading either older layout sets
    ''' CtcService.CompatibilityMode.
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
      MyBase.New(info, context)              ' Tell the base class to unpack its stuff

      Select Case CtcService.SerializationContent
      Case SerializationContent.Definition
        Try
          _enuObservePacket = CType(info.GetValue("ObservePacket", GetType(Object)), ObservePacketType)
          _srtAddress = CUShort(info.GetValue("Address", GetType(Object)))   ' Store the required items
          _enuInputDevice = CType(info.GetValue("InputDevice", GetType(Object)), DeviceType)
        Catch e As Exception
          Try
            _enuObservePacket = CType(info.GetValue("ObservePacket", GetType(Object)), ObservePacketType)
            _srtAddress = CUShort(info.GetValue("Address", GetType(Object)))   ' Store the required items
            _enuInputDevice = CType(info.GetValue("InputRepConfig", GetType(Object)), DeviceType)
            CtcService.CompatibilityMode = True
          Catch
            ' In the oldest layout, sensors could only observe input reports, so the packet type
            ' is fixed rather than read.
            _enuObservePacket = ObservePacketType.InputRep
            _enuInputDevice = CType(info.GetValue("InputDevice", GetType(Object)), DeviceType)
            Dim objPackInit As New PkInput
            objPackInit.Bytes(1) = info.GetByte("Byte1")
            objPackInit.Bytes(2) = info.GetByte("Byte2")
            _srtAddress = objPackInit.Address
            CtcService.CompatibilityMode = True
          End Try
        End Try
      Case SerializationContent.State
        ' State is applied only when a sensor with this ID is already registered in
        ' CtcService.Sensors. Saved state for unknown sensors is ignored.
        If CtcService.Sensors(ID) IsNot Nothing Then
          CtcService.Sensors(ID)._enuState = CType(info.GetValue("State", GetType(Object)), OnOff)
        End If
      End Select
    End Sub

    Friend Overrides Sub Initialize()
      MyBase.Initialize()

      ' Initialization work goes here
      InitStoredState()
    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
    Protected Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
      MyBase.GetObjectData(info, context)

      ' Pack your stuff onto info. Info will use Add functions to store data for your class
      Select Case CtcService.SerializationContent
      Case SerializationContent.Definition
        ' Enums are written as bytes and read back through CType. Renumbering ObservePacketType,
        ' DeviceType or OnOff would corrupt saved files.
        info.AddValue("ObservePacket", CByte(_enuObservePacket))
        info.AddValue("Address", _srtAddress)
        info.AddValue("InputDevice", CByte(_enuInputDevice))
      Case SerializationContent.State
        info.AddValue("State", CByte(_enuState))
      End Select
    End Sub

    Public Overrides Sub DeleteSelf()
      MyBase.DeleteSelf()

      ' Block and event-script associations are removed before the sensor leaves the Sensors
      ' collection.
      CtcService.Blocks.RemoveSensorAssoc(Me)
      CtcService.EventScripts.RemoveEventsAssoc(Me)
      CtcService.Sensors.Remove(Me)
    End Sub

    Public Overrides Function ToString() As String
      Return "Sensor." & Name
    End Function

    Friend Overrides Function AfterCtcServiceStart() As Task
      ' Paired with the RemoveHandler in BeforeCtcServiceStop. Each start must be matched by a
      ' stop, or packets are handled twice.
      AddHandler CtcService.LoconetService.RxPacketOnWorkerThread, AddressOf RxPacket
      Return Task.FromResult(0)
    End Function

    Friend Overrides Sub BeforeCtcServiceStop()
      RemoveHandler CtcService.LoconetService.RxPacketOnWorkerThread, AddressOf RxPacket
    End Sub

    ''' <summary>
    ''' Represents the possible packets that a CTC Sensor can observe.
    ''' </summary>
    Public Enum ObservePacketType As Byte
      ''' <summary>
      ''' These values are persisted as bytes, so existing numbers must not change.
      ''' </summary>
      InputRep = 0
      SwitchRep = 1
      MultiSense = 2
      SecurityElem = 3
      Lissy = 4
    End Enum

    Private _enuObservePacket As ObservePacketType = ObservePacketType.InputRep

    ''' <summary>
    ''' Gets or sets the type of Loconet Packet that this device will observe.
    ''' </summary>
    ''' <returns></returns>
    ''' <exception cref="InvalidOperationException">You made a modification while CTC was running. Your modification is ignored.
    ''' This exception is raised when your application is compiled in DEBUG mode and the CTC Service is running.</exception>
    ''' <remarks></remarks>
    Public Property ObservePacket As ObservePacketType
      Get
        Return _enuObservePacket
      End Get
      Set
        ' The running check applies only once the sensor is registered. Sensors being built or
        ' loaded can be set freely.
        If CtcService.Sensors.Contains(Me) Then CtcIsStartedException.Check()    ' Raise error if CTC is running
        _enuObservePacket = Value

        Dim astDeviceList As List(Of DeviceType)
        Dim srtMaxAddr As UShort
        Select Case Value
        Case ObservePacketType.InputRep     ' OPC_INPUT_REP
          astDeviceList = New List(Of DeviceType) From {DeviceType.Other, DeviceType.BDL16x, DeviceType.DS54}
          srtMaxAddr = 4095
        Case ObservePacketType.SwitchRep    ' OPC_SW_REP
          astDeviceList = New List(Of DeviceType) From {DeviceType.Other, DeviceType.DS54}
          srtMaxAddr = 2047
        Case ObservePacketType.MultiSense   ' OPC_MULTI_SENSE
          astDeviceList = New List(Of DeviceType) From {DeviceType.Other, DeviceType.BDL16x}
          srtMaxAddr = 4095
        Case ObservePacketType.SecurityElem ' OPC_SL_RD_DATA
          astDeviceList = New List(Of DeviceType) From {DeviceType.Other}
          srtMaxAddr = 16383
        Case ObservePacketType.Lissy        ' OPC_LISSY_UPDATE
          astDeviceList = New List(Of DeviceType) From {DeviceType.Other}
          srtMaxAddr = 4095
        End Select

        ' An existing device type that is not allowed for the new packet type is replaced by the
        ' first entry in the list, which is always Other.
        If Not astDeviceList.Contains(_enuInputDevice) Then _enuInputDevice = astDeviceList(0)
        ' The address is clamped here, while the Address setter throws instead. For example,
        ' address 3000 becomes 2047 on a change to SwitchRep.
        _srtAddress = Math.Min(_srtAddress, srtMaxAddr)
      End Set
    End Property

    Private _srtAddress As UShort

    ''' <summary>
    ''' Gets or sets the address to be observed for the specified observation packet. The maximum allowed value depends on the observation packet chosen.
    ''' </summary>
    ''' <returns></returns>
    ''' <exception cref="ArgumentOutOfRangeException">The specified value is too large.</exception>
    ''' <exception cref="InvalidOperationException">You made a modification while CTC was running. Your modification is ignored.
    ''' This exception is raised when your application is compiled in DEBUG mode and the CTC Service is running.</exception>
    ''' <remarks></remarks>
    Public Property Address As UShort
      Get
        Return _srtAddress
      End Get
      Set
        If CtcService.Sensors.Contains(Me) Then CtcIsStartedException.Check()    ' Raise error if CTC is running

        ' These limits must stay in step with the ones in the ObservePacket setter.
        Dim srtMaxAddr As UShort
        Select Case _enuObservePacket
        Case ObservePacketType.SwitchRep    ' OPC_SW_REP
          srtMaxAddr = 2047
        Case ObservePacketType.InputRep, ObservePacketType.MultiSense, ObservePacketType.Lissy      ' OPC_INPUT_REP & OPC_MULTI_SENSE & OPC_LISSY_UPDATE
          srtMaxAddr = 4095
        Case ObservePacketType.SecurityElem ' OPC_SL_RD_DATA
          srtMaxAddr = 16383
        End Select

        If Value > srtMaxAddr Then Throw New ArgumentOutOfRangeException(Nothing, String.Format("Invalid address. For observing '{0}' packets, valid values are 0-{1}.", _enuObservePacket, srtMaxAddr))

        _srtAddress = Value
      End Set
    End Property

    ''' <summary>
    ''' Represents the possible input devices observed by a CTC Sensor.
    ''' </summary>
    Public Enum DeviceType As Byte
      BDL16x = 0
      DS54 = 1
      Other = 2
    End Enum

    ''' <summary>
    ''' Nothing means BDL16x (0), which is allowed for the default InputRep packet type.
    ''' </summary>
    Private _enuInputDevice As DeviceType = Nothing

    ''' <summary>
    ''' Gets or sets the type of device represented by this objet. This device type affects how the state of the sensor is handled.
    ''' </summary>
    ''' <returns>Device type.</returns>
    ''' <remarks></remarks>
    Public Property InputDevice As DeviceType
      Get
        Return _enuInputDevice
      End Get
      Set
        _enuInputDevice = Value
      End Set
    End Property

    Private _enuState As OnOff

    ''' <summary>
    ''' Gets the current stored state of the sensor.
    ''' </summary>
    ''' <value>Sensor state.</value>
    ''' <remarks></remarks>
    Public ReadOnly Property State As OnOff
      Get
        Return _enuState
      End Get
    End Property

    Public Overloads Function SetState(enuState As OnOff, Optional sctCancelToken As CancellationToken = Nothing) As Task
      Return SetState(enuState, Nothing, sctCancelToken)
    End Function

    Private Overloads Function SetState(enuState As OnOff, objPacket As Packet, sctCancelToken As CancellationToken) As Task
      ' On the CTC thread, the state is set directly. From any other thread, CTC must be running,
      ' and the work is queued to it. The returned task completes after all handlers have run.
      If CtcService.IsCurrentThread Then Return SetStateOnCtc(enuState, objPacket, sctCancelToken)

      CtcIsStoppedException.Check()
      Dim objResult As New TaskCompletionSource(Of Boolean)
      CtcService.Execute(Async Sub()
                           Try
                             Await SetStateOnCtc(enuState, objPacket, sctCancelToken)
                             objResult.TrySetResult(True)
                           Catch ex As Exception
                             objResult.TrySetException(ex)
                           End Try
                         End Sub)
      Return objResult.Task
    End Function

    ''' <summary>
    ''' Called on the LocoNet worker thread. A packet takes effect only when its type matches
    ''' ObservePacket and its address matches Address.
    ''' </summary>
    Private Sub RxPacket(objPacket As Packet)
      Select Case True
      Case TypeOf objPacket Is PkInput AndAlso _enuObservePacket = ObservePacketType.InputRep
        Dim objPack As PkInput = objPacket
        If objPack.Address <> _srtAddress Then Return
        SetState(objPack.State, objPack, Nothing)
      Case TypeOf objPacket Is PkSwitchInput AndAlso _enuObservePacket = ObservePacketType.SwitchRep
        Dim objPack As PkSwitchInput = objPacket
        If objPack.Address <> _srtAddress Then Return
        SetState(objPack.State, objPack, Nothing)
      Case TypeOf objPacket Is PkMultiSense AndAlso _enuObservePacket = ObservePacketType.MultiSense
        Dim objPack As PkMultiSense = objPacket
        If objPack.DeviceAddress <> _srtAddress Then Return
        ' MultiSense types other than these two are ignored.
        Select Case objPack.Type
        Case MultiSenseType.Transponder 'Means sensor is off
          SetState(OnOff.Off, objPack, Nothing)
        Case MultiSenseType.TransponderDetect
          SetState(OnOff.On, objPack, Nothing)
        End Select
      Case TypeOf objPacket Is PkSecurityElem AndAlso _enuObservePacket = ObservePacketType.SecurityElem
        Dim objPack As PkSecurityElem = objPacket
        If objPack.Address <> _srtAddress Then Return
        ' Security element and Lissy reports always set the sensor Off.
        SetState(OnOff.Off, objPack, Nothing)
      Case TypeOf objPacket Is PkLissy AndAlso _enuObservePacket = ObservePacketType.Lissy
        Dim objPack As PkLissy = objPacket
        If objPack.DevAddr <> _srtAddress Then Return
        SetState(OnOff.Off, objPack, Nothing)
      End Select
    End Sub

    Public Event StateChanged(objSender As Sensor, objPacket As Packet)

    Friend Delegate Sub StateChangedOnCtcThreadEventHandler(objPacket As Packet)
    Friend Event StateChangedOnCtcThread As StateChangedOnCtcThreadEventHandler

    Friend Sub RaiseStateChangedEvent(objPacket As Packet)
      ' The internal event is raised first, synchronously, on the calling thread.
      RaiseEvent StateChangedOnCtcThread(objPacket)
      If CtcService.SyncContext Is Nothing Then
        ' Without a sync context, the public event runs on a thread-pool thread. Listeners may
        ' therefore run concurrently with CTC and out of order with other notices.
        Dim actRaise As Action = Sub() RaiseEvent StateChanged(Me, objPacket)
        actRaise.BeginInvoke(Nothing, Nothing)
      Else
        ' If already on the sync context's thread, the event is raised inline; otherwise it is
        ' queued without waiting.
        If CtcService.SyncContext.CheckAccess Then
          RaiseEvent StateChanged(Me, objPacket)
        Else
          CtcService.SyncContext.InvokeAsync(Sub() RaiseEvent StateChanged(Me, objPacket))
        End If
      End If
    End Sub

    Public Event StateReported(objSender As Sensor, objPacket As Packet)

    Friend Sub RaiseStateReportedEvent(objPacket As Packet)
      If CtcService.SyncContext Is Nothing Then
        Dim actRaise As Action = Sub() RaiseEvent StateReported(Me, objPacket)
        actRaise.BeginInvoke(Nothing, Nothing)
      Else
        If CtcService.SyncContext.CheckAccess Then
          RaiseEvent StateReported(Me, objPacket)
        Else
          CtcService.SyncContext.InvokeAsync(Sub() RaiseEvent StateReported(Me, objPacket))
        End If
      End If
    End Sub

    ''' <summary>
    ''' These names must match the event names passed to ScriptEventArgs in SetStateOnCtc.
    ''' </summary>
    Private ReadOnly _objScriptEventBinder As New ScriptEventBinder(Me, "StateChanged", "StateReported")

    Public ReadOnly Property ScriptEventBinder As ScriptEventBinder Implements ISupportsScriptEvents.ScriptEventBinder
      Get
        Return _objScriptEventBinder
      End Get
    End Property

    Private Async Function SetStateOnCtc(enuState As OnOff, objPacket As Packet, sctCancelToken As CancellationToken) As Task
      ' StateChanged fires only on an actual change. StateReported fires for every report, always
      ' after any StateChanged. Script handlers are awaited before the matching .NET event is
      ' raised.
      If enuState <> _enuState Then
        _enuState = enuState
        NotifyObjectChanged(Me)
        CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("[{0}] has been set to [{1}].", ToString(), _enuState.ToString()))
        Await ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateChanged", objPacket, sctCancelToken))
        RaiseStateChangedEvent(objPacket)
      Else
        CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("[{0}] already set to [{1}].", ToString(), _enuState.ToString()))
      End If

      Await ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateReported", objPacket, sctCancelToken))
      RaiseStateReportedEvent(objPacket)
    End Function

  End Class

End Namespace
