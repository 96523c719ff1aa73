Option Explicit On 
Option Strict On

Imports System.Threading.Thread
Imports System.Collections

Namespace Loconet_CCW
''' <summary>
''' COM-visible front for RRAutoLib.Loconet.LoconetService. Received packets are rewrapped as CCW
''' packet classes before clients see them, and packets to send must be those wrappers.
''' </summary>
<ComClass(LoconetService.ClassId, LoconetService.InterfaceId, LoconetService.EventsId)> _
Public Class LoconetService

#Region " COM GUIDs "
  ' These  GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "383F5F0D-ABFE-414C-B71C-E2369AA8BCCD"
  Public Const InterfaceId As String = "BE00CB07-54ED-4322-8075-125F3F0D2EF2"
  Public Const EventsId As String = "6444E0EF-91C5-4C4A-992A-3CE8325F1528"
#End Region

  ''' <summary>
  ''' Each instance owns its own underlying service, created with the instance. Every property and
  ''' method here passes straight through to it.
  ''' </summary>
  Friend _objLoconetService As New RRAutoLib.Loconet.LoconetService

#Region " Events "

  'These events are exposed to the controlling client.
  'If you add or remove a method, be sure to add or remove
  '  the appropriate InterfaceId.
  Public Event RxPacket(ByVal objPacket As Object)

#End Region

#Region " Local Variables "
#End Region

#Region " Construction and Destruction Code "
#End Region

#Region " Local Properties and Methods "

  ' Property: ComPort. Comm port to use for talking to Loconet.
  Public Property ComPort() As Byte
    Get
      Return _objLoconetService.ComPort
    End Get
    Set(ByVal Value As Byte)
      _objLoconetService.ComPort = Value
    End Set
  End Property

  ' Property: BaudRate. Comm port baud rate to use for talking to Loconet.
  Public Property BaudRate() As Loconet.BaudRate
    Get
      Return _objLoconetService.BaudRate
    End Get
    Set(ByVal Value As Loconet.BaudRate)
      _objLoconetService.BaudRate = Value
    End Set
  End Property

  ' Read-only Property: IsStarted.
  Public ReadOnly Property IsStarted() As Boolean
    Get
      Return _objLoconetService.IsStarted
    End Get
  End Property

  ' Starts the Loconet service on this computer.
  Public Function Start() As String
    Dim exError As Exception
    ' Failure is caught here rather than thrown on, so the COM client gets
    ' the message text. On success the function returns Nothing.
    Try
      _objLoconetService.Start()
    Catch exStart As Exception
      exError = exStart
    End Try
    If exError IsNot Nothing Then
      Return exError.Message
    Else
      ' The handler is attached only after a successful start. RaiseEvent is synchronous, so
      ' clients receive RxPacket on whatever thread raises RxPacketOnWorkerThread. A second Start
      ' attaches it only once.
      RemoveHandler _objLoconetService.RxPacketOnWorkerThread, AddressOf RxPacket_
      AddHandler _objLoconetService.RxPacketOnWorkerThread, AddressOf RxPacket_
    End If
  End Function

  ' Handles the wrapped service's RxPacketOnWorkerThread event.
  Private Sub RxPacket_(ByVal objPacket As Loconet.Packet)
    ' The first matching TypeOf wins, so a subtype must be listed before its base type. A packet
    ' of any type not listed raises no event. TryCast cannot yield Nothing in any case below,
    ' because that case has already tested the type.
    Select Case True

      Case TypeOf objPacket Is Loconet.PkUnknown
        RaiseEvent RxPacket(New PkUnknown(TryCast(objPacket, Loconet.PkUnknown)))

      Case TypeOf objPacket Is Loconet.PkSetEmergStop
        RaiseEvent RxPacket(New PkSetEmergStop(TryCast(objPacket, Loconet.PkSetEmergStop)))

      Case TypeOf objPacket Is Loconet.PkSetPowerOn
        RaiseEvent RxPacket(New PkSetPowerOn(TryCast(objPacket, Loconet.PkSetPowerOn)))

      Case TypeOf objPacket Is Loconet.PkSetPowerOff
        RaiseEvent RxPacket(New PkSetPowerOff(TryCast(objPacket, Loconet.PkSetPowerOff)))

      Case TypeOf objPacket Is Loconet.PkBusy
        RaiseEvent RxPacket(New PkBusy(TryCast(objPacket, Loconet.PkBusy)))

      Case TypeOf objPacket Is Loconet.PkSetLocoAdr
        RaiseEvent RxPacket(New PkSetLocoAdr(TryCast(objPacket, Loconet.PkSetLocoAdr)))

      Case TypeOf objPacket Is Loconet.PkGetSwitchState
        RaiseEvent RxPacket(New PkGetSwitchState(TryCast(objPacket, Loconet.PkGetSwitchState)))

      Case TypeOf objPacket Is Loconet.PkReqSlotData
        RaiseEvent RxPacket(New PkReqSlotData(TryCast(objPacket, Loconet.PkReqSlotData)))

      Case TypeOf objPacket Is Loconet.PkSlotMove
        RaiseEvent RxPacket(New PkSlotMove(TryCast(objPacket, Loconet.PkSlotMove)))

      Case TypeOf objPacket Is Loconet.PkSlotLink
        RaiseEvent RxPacket(New PkSlotLink(TryCast(objPacket, Loconet.PkSlotLink)))

      Case TypeOf objPacket Is Loconet.PkSlotUnlink
        RaiseEvent RxPacket(New PkSlotUnlink(TryCast(objPacket, Loconet.PkSlotUnlink)))

      Case TypeOf objPacket Is Loconet.PkSlotStatus
        RaiseEvent RxPacket(New PkStatus(TryCast(objPacket, Loconet.PkSlotStatus)))

      Case TypeOf objPacket Is Loconet.PkLongAck
        RaiseEvent RxPacket(New PkLongAck(TryCast(objPacket, Loconet.PkLongAck)))

      Case TypeOf objPacket Is Loconet.PkInput
        RaiseEvent RxPacket(New PkInput(TryCast(objPacket, Loconet.PkInput)))

      Case TypeOf objPacket Is Loconet.PkSwitchInput
        RaiseEvent RxPacket(New PkSwitchInput(TryCast(objPacket, Loconet.PkSwitchInput)))

      Case TypeOf objPacket Is Loconet.PkSetSwitch
        RaiseEvent RxPacket(New PkSetSwitch(TryCast(objPacket, Loconet.PkSetSwitch)))

      Case TypeOf objPacket Is Loconet.PkSetSlotFunc9to12
        RaiseEvent RxPacket(New PkSetSlotFunc9to12(TryCast(objPacket, Loconet.PkSetSlotFunc9to12)))

      Case TypeOf objPacket Is Loconet.PkSetSlotFunc5to8
        RaiseEvent RxPacket(New PkSetSlotFunc5to8(TryCast(objPacket, Loconet.PkSetSlotFunc5to8)))

      Case TypeOf objPacket Is Loconet.PkSetSlotDirFunc
        RaiseEvent RxPacket(New PkSetSlotDirFunc(TryCast(objPacket, Loconet.PkSetSlotDirFunc)))

      Case TypeOf objPacket Is Loconet.PkSetSlotSpeed
        RaiseEvent RxPacket(New PkSetSlotSpeed(TryCast(objPacket, Loconet.PkSetSlotSpeed)))

      Case TypeOf objPacket Is Loconet.PkMultiSense
        RaiseEvent RxPacket(New PkMultiSense(TryCast(objPacket, Loconet.PkMultiSense)))

      Case TypeOf objPacket Is Loconet.PkLocoSlot
        RaiseEvent RxPacket(New PkLocoSlot(TryCast(objPacket, Loconet.PkLocoSlot)))

      Case TypeOf objPacket Is Loconet.PkFastClock
        RaiseEvent RxPacket(New PkFastClock(TryCast(objPacket, Loconet.PkFastClock)))

      Case TypeOf objPacket Is Loconet.PkDccProgram
        RaiseEvent RxPacket(New PkDccProgram(TryCast(objPacket, Loconet.PkDccProgram)))

      Case TypeOf objPacket Is Loconet.PkComStatOps
        RaiseEvent RxPacket(New PkComStatOps(TryCast(objPacket, Loconet.PkComStatOps)))

      Case TypeOf objPacket Is Loconet.PkRdWrSlotData
        RaiseEvent RxPacket(New PkRdWrSlotData(TryCast(objPacket, Loconet.PkRdWrSlotData)))

      Case TypeOf objPacket Is Loconet.PkPeerXfer
        RaiseEvent RxPacket(New PkPeerXfer(TryCast(objPacket, Loconet.PkPeerXfer)))

      Case TypeOf objPacket Is Loconet.PkFind
        RaiseEvent RxPacket(New PkFind(TryCast(objPacket, Loconet.PkFind)))

      Case TypeOf objPacket Is Loconet.PkSecurityElem
        RaiseEvent RxPacket(New PkSecurityElem(TryCast(objPacket, Loconet.PkSecurityElem)))

      Case TypeOf objPacket Is Loconet.PkImmediate
        RaiseEvent RxPacket(New PkImmediate(TryCast(objPacket, Loconet.PkImmediate)))

    End Select

  End Sub

  ' Transmits a packet over the Loconet.
  Public Sub TxPacket(ByVal objPacket As Object)
    ' Only CCW wrappers are accepted; a raw Loconet packet or any other object throws. The wrapped
    ' packet object itself is sent, not a copy.
    If TypeOf objPacket Is IPacket Then
      _objLoconetService.TxPacket(DirectCast(objPacket, IPacket).WrappedClass)
    Else
      Throw New ApplicationException("Object passed to TxPacket() is not a packet type.")
    End If
  End Sub

  ' Transmits a high-priority packet over the Loconet.
  Public Sub TxPriorityPacket(ByVal objPacket As Object)
    If TypeOf objPacket Is IPacket Then
      _objLoconetService.TxPriorityPacket(DirectCast(objPacket, IPacket).WrappedClass)
    Else
      Throw New ApplicationException("Object passed to TxPriorityPacket() is not a packet type.")
    End If
  End Sub

  ' Transmits a buffered high-priority speed change over the Loconet.
  Public Sub TxPriorityBufferedSpeed(ByVal bytSlot As Byte, ByVal bytSpeed As Byte)
    _objLoconetService.TxPrioritySpeed(bytSlot, bytSpeed, Nothing)
  End Sub

  ' Stops the Loconet service on this computer.
  Public Sub [Stop]()
    ' Detached before stopping, so no packet that arrives during shutdown is forwarded.
    ' RemoveHandler does nothing if Start never attached the handler, so Stop can be called after
    ' a failed Start.
    RemoveHandler _objLoconetService.RxPacketOnWorkerThread, AddressOf RxPacket_
    _objLoconetService.Stop()
  End Sub

#End Region

#Region " Generic Methods "
#End Region

End Class
End Namespace
