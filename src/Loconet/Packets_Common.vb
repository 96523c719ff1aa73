' Builds the fixed-length LocoNet command packets for track power, emergency stop, busy, switch
' control, switch-state query, loco address request and slot speed, direction and function
' control. Each class fills _bytaBytes with its opcode followed by zeroed bytes. The last byte is
' the checksum slot, which Packet.SetParityByte overwrites by XORing the preceding bytes and
' inverting the result. Typed properties read and write fields directly in that array and leave
' the bit packing to the BitWise module, so each setter changes only its own bits.
' ValidPacketResponse overrides state which reply opcodes complete a request.
Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace Loconet
<Serializable()> Public Class PkSetEmergStop : Inherits Packet
    Public Sub New()
        Call MyBase.New()
        ' Two-byte packet made of the opcode plus a checksum byte that stays zero until the parity
        ' is set. Opcode 0x85 has bit 3 clear, so the base NeedsPacketResponse reports False.
        _bytaBytes = {&H85S, &H0S}
    End Sub
    ''' <summary>
    ''' Serialization constructor. Packet.New restores the bytes from info according to the
    ''' streaming context, and this class adds no state of its own.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_IDLE
        End Get
    End Property
    Public Overrides ReadOnly Property Description As String
        Get
            Return "Emergency stop broadcast"
        End Get
    End Property
    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "None"
        End Get
    End Property
End Class
'-------------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSetPowerOn : Inherits Packet
    Public Sub New()
        Call MyBase.New()
        ' Same two-byte shape as the emergency stop; only the opcode byte differs.
        _bytaBytes = {&H83S, &H0S}
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_GPON
        End Get
    End Property
    Public Overrides ReadOnly Property Description As String
        Get
            Return "Track power on"
        End Get
    End Property
    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "None"
        End Get
    End Property
End Class
'-------------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSetPowerOff : Inherits Packet
    Public Sub New()
        Call MyBase.New()
        _bytaBytes = {&H82S, &H0S}
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_GPOFF
        End Get
    End Property
    Public Overrides ReadOnly Property Description As String
        Get
            Return "Track power off"
        End Get
    End Property
    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "None"
        End Get
    End Property
End Class
'-------------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkBusy : Inherits Packet
    Public Sub New()
        Call MyBase.New()
        _bytaBytes = {&H81S, &H0S}
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_BUSY
        End Get
    End Property
    ''' <summary>
    ''' Overrides the base test on bit 3 of the opcode, which for 0x81 would give False, so a busy
    ''' packet always waits for a reply.
    ''' </summary>
    Public Overrides ReadOnly Property NeedsPacketResponse As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        ' AndAlso checks the opcode first, so the casts to PkPeerXfer run only on a peer-transfer
        ' packet. The reply is accepted only if its source ID is 0x50 and its target address bytes
        ' are 0x01 and 0x50.
        Return objResponsePacket.OpCode = OpCodes.OPC_PEER_XFER AndAlso _
          (DirectCast(objResponsePacket, PkPeerXfer).SourceID = &H50S And _
          DirectCast(objResponsePacket, PkPeerXfer).TargetHighAdr = &H1S And _
          DirectCast(objResponsePacket, PkPeerXfer).TargetLowAdr = &H50S)
    End Function
    Public Overrides ReadOnly Property Description As String
        Get
            Return "Master is busy"
        End Get
    End Property
    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "None"
        End Get
    End Property
End Class

'-------------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSetSwitch : Inherits Packet

    Public Sub New()
        Call MyBase.New()
        ' Byte 1 holds the low 7 bits of the zero-based switch number. Byte 2 holds the upper 4
        ' bits in its low nibble, plus the state in bit 5 and the key in bit 4. The key starts On,
        ' and opcode 0xB0 has bit 3 clear, so the base rule awaits no reply.
        Me._bytaBytes = {&HB0S, &H0S, &H0S, &H0S}
        Me.Key = OnOff.On
    End Sub

    Public Sub New(ByVal srtSwitch As UShort, ByVal enuState As SwitchState, ByVal enuKey As OnOff)
        ' Me.New runs first so the array exists. SetSwitch keeps the high nibble of byte 2, so
        ' Switch, State and Key can be set in this order without overwriting each other.
        Me.New()
        Me.Switch = srtSwitch
        Me.State = enuState
        Me.Key = enuKey
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_SW_REQ
        End Get
    End Property

    Public Property [Switch] As UShort
        Get
            ' Byte 2 is passed as the high byte. Example: switch 200 is stored as 199, giving byte
            ' 1 = 0x47 and a byte 2 low nibble of 1; reading back gives ((1 << 7) Or 0x47) + 1 =
            ' 200.
            Return BitWise.GetSwitch(Me._bytaBytes(2), Me._bytaBytes(1))
        End Get
        Set(ByVal Value As UShort)
            ' Throws ArgumentOutOfRangeException outside 1-2048 before any byte changes.
            BitWise.SetSwitch(Me._bytaBytes(2), Me._bytaBytes(1), Value)
        End Set
    End Property

    Public Property State As SwitchState
        Get
            ' Returns bit 5 of byte 2 (0 or 1) cast to SwitchState.
            Return CType((Me._bytaBytes(2) And &H20S) >> 5, SwitchState)
        End Get
        Set(ByVal Value As SwitchState)
            ' Only Straight sets bit 5; every other value clears it, and the rest of byte 2 is
            ' left as it was.
            If Value = SwitchState.Straight Then
                Me._bytaBytes(2) = Me._bytaBytes(2) Or &H20S
            Else
                Me._bytaBytes(2) = Me._bytaBytes(2) And &HDFS
            End If
        End Set
    End Property

    Public Property Key As OnOff
        Get
            ' The key is bit 4 of byte 2, shared with the switch-number nibble and the state bit.
            Return BitWise.GetOnOffState(Me._bytaBytes(2))
        End Get
        Set(ByVal Value As OnOff)
            BitWise.SetOnOffState(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Switch control"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return String.Format("Switch={0} Dir={1} Key={2}", [Switch], State, Key)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkGetSwitchState : Inherits Packet

    Public Sub New()
        Call MyBase.New()
        ' Opcode 0xBC has bit 3 set, so the base NeedsPacketResponse returns True and a reply is
        ' expected. The high nibble of byte 2 stays zero because only the switch number is
        ' written.
        Me._bytaBytes = {&HBCS, &H0S, &H0S, &H0S}
    End Sub
    Public Sub New(ByVal srtSwitch As UShort)
        Me.New()
        Me.Switch = srtSwitch
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub
    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_SW_STATE
        End Get
    End Property
    Public Property [Switch] As UShort
        Get
            ' Uses the same switch encoding as PkSetSwitch: a one-based number stored minus one
            ' across bytes 1 and 2.
            Return BitWise.GetSwitch(Me._bytaBytes(2), Me._bytaBytes(1))
        End Get
        Set(ByVal Value As UShort)
            BitWise.SetSwitch(Me._bytaBytes(2), Me._bytaBytes(1), Value)
        End Set
    End Property
    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        ' Any long acknowledge is taken as the reply; its contents are not checked.
        Return objResponsePacket.OpCode = OpCodes.OPC_LONG_ACK
    End Function
    Public Overrides ReadOnly Property Description As String
        Get
            Return "Switch state request"
        End Get
    End Property
    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "Num=" & [Switch]
        End Get
    End Property
End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSetLocoAdr : Inherits Packet

    Public Sub New()
        Call MyBase.New()
        ' Opcode 0xBF has bit 3 set, so this request expects a reply. Bytes 1 and 2 carry the
        ' address.
        Me._bytaBytes = {&HBFS, &H0S, &H0S, &H0S}
    End Sub

    Public Sub New(ByVal srtAddress As UShort)
        Me.New()
        Me.Address = srtAddress
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_LOCO_ADR
        End Get
    End Property

    Public Property Address As UShort
        Get
            ' Byte 1 carries the high 7 bits and byte 2 the low 7. Example: address 1000 becomes
            ' byte 1 = 7 and byte 2 = 0x68, since 7 * 128 + 104 = 1000.
            Return BitWise.GetAddress(Me._bytaBytes(1), Me._bytaBytes(2))
        End Get
        Set(ByVal Value As UShort)
            ' SetAddress throws for values above 16383, the largest number two 7-bit bytes can
            ' hold.
            BitWise.SetAddress(Me._bytaBytes(1), Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        ' Either a slot read-data packet or a long acknowledge counts as the answer.
        Return objResponsePacket.OpCode = OpCodes.OPC_SL_RD_DATA Or objResponsePacket.OpCode = OpCodes.OPC_LONG_ACK
    End Function

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Locomotive slot assignment"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "Adr=" & Address
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSetSlotSpeed : Inherits Packet

    Public Sub New()
        Call MyBase.New()
        ' Byte 1 is the slot and byte 2 the speed. Opcode 0xA0 has bit 3 clear, so no reply is
        ' awaited.
        Me._bytaBytes = {&HA0S, &H0S, &H0S, &H0S}
    End Sub

    Public Sub New(ByVal bytSlot As Byte, ByVal bytSpeed As Byte, Optional ByVal objTag As Object = Nothing)
        Me.New()
        Me.Slot = bytSlot
        Me.Speed = bytSpeed
        ' The tag is stored only on this object and never enters the bytes.
        Me.Tag = objTag
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_LOCO_SPD
        End Get
    End Property

    Public Property Slot As Byte
        Get
            Return Me._bytaBytes(1)
        End Get
        Set(ByVal Value As Byte)
            ' Accepts slots 1-120 (0x78); 0 and higher values throw and leave the byte unchanged.
            If Value < &H1S Or Value > &H78S Then Throw New ArgumentOutOfRangeException("Value", "Invalid slot number. Valid values are 1-120.")
            Me._bytaBytes(1) = Value
        End Set
    End Property

    Public Property Speed As Byte
        Get
            Return Me._bytaBytes(2)
        End Get
        Set(ByVal Value As Byte)
            ' Speed is capped at 127 because data bytes after the opcode must keep bit 7 clear.
            If Value > &H7FS Then Throw New ArgumentOutOfRangeException("Value", "Invalid speed value. Valid values are 0-127.")
            Me._bytaBytes(2) = Value
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Speed control"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return String.Format("Slot={0} Spd={1}", Slot, Speed)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSetSlotDirFunc : Inherits Packet

    Public Sub New()
        Call MyBase.New()
        ' Byte 2 packs the direction and F0-F4. Opcode 0xA1 has bit 3 clear, so no reply is
        ' awaited.
        Me._bytaBytes = {&HA1S, &H0S, &H0S, &H0S}
    End Sub

    Public Sub New(ByVal bytSlot As Byte, ByVal enuDirection As LocoDirection, ByVal enuaFuncs() As OnOff)
        Me.New()
        Me.Slot = bytSlot
        ' SetDirection touches only bit 5 and SetFunctions0to4 keeps bits 5-7, so direction and
        ' functions survive each other whichever is set first.
        Me.Direction = enuDirection
        Me.Functions = enuaFuncs
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_LOCO_DIRF
        End Get
    End Property

    Public Property Slot As Byte
        Get
            Return Me._bytaBytes(1)
        End Get
        Set(ByVal Value As Byte)
            If Value < &H1S Or Value > &H78S Then Throw New ArgumentOutOfRangeException("Value", "Invalid slot number. Valid values are 1-120.")
            Me._bytaBytes(1) = Value
        End Set
    End Property

    Public Property Direction As LocoDirection
        Get
            ' Direction is bit 5 of byte 2.
            Return BitWise.GetDirection(Me._bytaBytes(2))
        End Get
        Set(ByVal Value As LocoDirection)
            BitWise.SetDirection(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Property Functions As OnOff()
        Get
            ' GetFunctions0to4 rotates byte 2 so that F0 (bit 4) lands in element 0 and F1-F4
            ' (bits 0-3) in elements 1-4. Example: byte 0x10 gives {On,Off,Off,Off,Off}.
            Return BitWise.GetFunctions0to4(Me._bytaBytes(2))
        End Get
        Set(ByVal Value As OnOff())
            ' Needs exactly five elements (upper bound 4), otherwise IndexOutOfRangeException is
            ' thrown. Element 0 goes to bit 4, so {On,Off,Off,Off,Off} writes 0x10 while keeping
            ' the direction bit.
            BitWise.SetFunctions0to4(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Direction/function control"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' Decodes the array once so all five format arguments come from a single read.
            Dim enuaTemp() As OnOff = Me.Functions
            Return String.Format("Slot={0} Dir={1} Func(0-4)={{{2},{3},{4},{5},{6}}}", Slot, Direction, enuaTemp(0), enuaTemp(1), enuaTemp(2), enuaTemp(3), enuaTemp(4))
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSetSlotFunc5to8 : Inherits Packet

    Public Sub New()
        Call MyBase.New()
        ' The low nibble of byte 2 carries F5-F8. Opcode 0xA2 has bit 3 clear, so no reply is
        ' expected.
        Me._bytaBytes = {&HA2S, &H0S, &H0S, &H0S}
    End Sub

    Public Sub New(ByVal bytSlot As Byte, ByVal enuaFuncs() As OnOff)
        Me.New()
        Me.Slot = bytSlot
        Me.Functions = enuaFuncs
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_LOCO_SND
        End Get
    End Property

    Public Property Slot As Byte
        Get
            Return Me._bytaBytes(1)
        End Get
        Set(ByVal Value As Byte)
            If Value < &H1S Or Value > &H78S Then Throw New ArgumentOutOfRangeException("Value", "Invalid slot number. Valid values are 1-120.")
            Me._bytaBytes(1) = Value
        End Set
    End Property

    Public Property Functions As OnOff()
        Get
            ' Element 0 comes from bit 0 (F5) up to element 3 from bit 3 (F8); higher bits are
            ' ignored.
            Return BitWise.BitFlagsToArray(Me._bytaBytes(2), 4)
        End Get
        Set(ByVal Value As OnOff())
            ' Needs exactly four elements. The low nibble is replaced and the high nibble kept, so
            ' {On,Off,On,Off} yields a low nibble of 0101 = 5.
            BitWise.SetFunctions5to8or9to12(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Function control"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Dim enuaTemp() As OnOff = Me.Functions
            Return String.Format("Slot={0} Func(5-8)={{{1},{2},{3},{4}}}", Slot, enuaTemp(0), enuaTemp(1), enuaTemp(2), enuaTemp(3))
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSetSlotFunc9to12 : Inherits Packet

    Public Sub New()
        Call MyBase.New()
        ' Same layout as PkSetSlotFunc5to8 but with opcode 0xA3, so the low nibble of byte 2
        ' carries F9-F12.
        Me._bytaBytes = {&HA3S, &H0S, &H0S, &H0S}
    End Sub

    Public Sub New(ByVal bytSlot As Byte, ByVal enuaFuncs() As OnOff)
        Me.New()
        Me.Slot = bytSlot
        Me.Functions = enuaFuncs
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_LOCO_F912
        End Get
    End Property

    Public Property Slot As Byte
        Get
            Return Me._bytaBytes(1)
        End Get
        Set(ByVal Value As Byte)
            If Value < &H1S Or Value > &H78S Then Throw New ArgumentOutOfRangeException("Value", "Invalid slot number. Valid values are 1-120.")
            Me._bytaBytes(1) = Value
        End Set
    End Property

    Public Property Functions As OnOff()
        Get
            ' Decodes the low nibble the same way as the F5-F8 packet: element 0 is F9 and element
            ' 3 is F12.
            Return BitWise.BitFlagsToArray(Me._bytaBytes(2), 4)
        End Get
        Set(ByVal Value As OnOff())
            BitWise.SetFunctions5to8or9to12(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Function control"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Dim enuaTemp() As OnOff = Me.Functions
            Return String.Format("Slot={0} Func(9-12)={{{1},{2},{3},{4}}}", Slot, enuaTemp(0), enuaTemp(1), enuaTemp(2), enuaTemp(3))
        End Get
    End Property

End Class
End Namespace
