Imports System.Runtime.Serialization

Namespace Loconet
'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSlotStatus : Inherits Packet

    ''' <summary>
    ''' A bare slot status packet is four bytes: the opcode, the slot number in byte 1, the STAT1
    ''' byte in byte 2, and a last byte this constructor leaves zero.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HB5S, &H0S, &H0S, &H0S}
    End Sub

    ''' <summary>
    ''' The fields are written through the property setters, so each value reaches its own bits.
    ''' Activity, consist type and speed steps all land in byte 2, and the order in which they are
    ''' set does not change the result.
    ''' </summary>
    Public Sub New(ByVal bytSlot As Byte, ByVal enuActivity As SlotActivity, ByVal enuConsistType As ConsistType, ByVal enuSpeedSteps As SpeedSteps)
        Me.New()
        Me.Slot = bytSlot
        Me.Activity = enuActivity
        Me.ConsistType = enuConsistType
        Me.SpeedSteps = enuSpeedSteps
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_SLOT_STAT1
        End Get
    End Property

    ''' <summary>
    ''' The slot is stored as given, with no range check and no masking of bit 7.
    ''' </summary>
    Public Property Slot As Byte
        Get
            Return Me._bytaBytes(1)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(1) = Value
        End Set
    End Property

    ' Activity, consist type and speed steps share the STAT1 byte; each setter changes only its bits.
    Public Property Activity As SlotActivity
        Get
            Return BitWise.GetActivity(Me._bytaBytes(2))
        End Get
        Set(ByVal Value As SlotActivity)
            BitWise.SetActivity(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Property ConsistType As ConsistType
        Get
            Return BitWise.GetConsistType(Me._bytaBytes(2))
        End Get
        Set(ByVal Value As ConsistType)
            BitWise.SetConsistType(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Property SpeedSteps As SpeedSteps
        Get
            Return BitWise.GetSpeedSteps(Me._bytaBytes(2))
        End Get
        Set(ByVal Value As SpeedSteps)
            BitWise.SetSpeedSteps(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Slot status"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' String.Format prints the three enum values by member name, for example "Slot=3
            ' Activity=InUse Consist=NoConsist Steps=Dcc128".
            Return String.Format("Slot={0} Activity={1} Consist={2} Steps={3}", Slot, Activity, ConsistType, SpeedSteps)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSlotUnlink : Inherits Packet

    ''' <summary>
    ''' Four bytes: the opcode, the slot to unlink in byte 1, the slot it is unlinked from in byte
    ''' 2, and a last byte left zero.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HB8S, &H0S, &H0S, &H0S}
    End Sub

    ''' <summary>
    ''' Both slots are stored raw, with no range check.
    ''' </summary>
    Public Sub New(ByVal bytUnlinkSlot As Byte, ByVal bytFromSlot As Byte)
        Me.New()
        Me.UnlinkSlot = bytUnlinkSlot
        Me.FromSlot = bytFromSlot
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_UNLINK_SLOTS
        End Get
    End Property

    Public Property UnlinkSlot As Byte
        Get
            Return Me._bytaBytes(1)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(1) = Value
        End Set
    End Property

    Public Property FromSlot As Byte
        Get
            Return Me._bytaBytes(2)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(2) = Value
        End Set
    End Property

    ''' <summary>
    ''' True when the reply is slot data (OPC_SL_RD_DATA) or a long acknowledge, so a reply that
    ''' refuses the request also counts as an answer.
    ''' </summary>
    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        Return objResponsePacket.OpCode = OpCodes.OPC_SL_RD_DATA Or objResponsePacket.OpCode = OpCodes.OPC_LONG_ACK
    End Function

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Slot unlink"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' Printed in byte order: the slot being unlinked first, then the slot it leaves.
            Return String.Format("Slot={0} From={1}", UnlinkSlot, FromSlot)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSlotLink : Inherits Packet

    ''' <summary>
    ''' Four bytes: the opcode, the slave slot in byte 1, the master slot in byte 2, and a last byte
    ''' left zero.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HB9S, &H0S, &H0S, &H0S}
    End Sub

    ''' <summary>
    ''' The slave slot goes in byte 1 and the master slot in byte 2. Swapping the arguments swaps
    ''' which slot joins the other.
    ''' </summary>
    Public Sub New(ByVal bytSlaveSlot As Byte, ByVal bytMasterSlot As Byte)
        Me.New()
        Me.SlaveSlot = bytSlaveSlot
        Me.MasterSlot = bytMasterSlot
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_LINK_SLOTS
        End Get
    End Property

    Public Property SlaveSlot As Byte
        Get
            Return Me._bytaBytes(1)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(1) = Value
        End Set
    End Property

    Public Property MasterSlot As Byte
        Get
            Return Me._bytaBytes(2)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(2) = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts either the resulting slot data or a long acknowledge as the answer to a link
    ''' request.
    ''' </summary>
    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        Return objResponsePacket.OpCode = OpCodes.OPC_SL_RD_DATA Or objResponsePacket.OpCode = OpCodes.OPC_LONG_ACK
    End Function

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Slot link"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return String.Format("Slave={0} Master={1}", SlaveSlot, MasterSlot)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSlotMove : Inherits Packet

    ''' <summary>
    ''' Four bytes: the opcode, the source slot in byte 1, the destination slot in byte 2, and a
    ''' last byte left zero.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HBAS, &H0S, &H0S, &H0S}
    End Sub

    ''' <summary>
    ''' Source and destination are set independently. The Slot property below is the view that keeps
    ''' a null move intact.
    ''' </summary>
    Public Sub New(ByVal bytSourceSlot As Byte, ByVal bytDestSlot As Byte)
        Me.New()
        Me.SourceSlot = bytSourceSlot
        Me.DestSlot = bytDestSlot
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_MOVE_SLOTS
        End Get
    End Property

    Public Property SourceSlot As Byte
        Get
            Return Me._bytaBytes(1)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(1) = Value
        End Set
    End Property

    Public Property DestSlot As Byte
        Get
            Return Me._bytaBytes(2)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(2) = Value
        End Set
    End Property

    ''' <summary>The slot moved: Sequence.SubstituteSlot reads and writes Slot on every slot packet it
    ''' recorded, this one included.</summary>
    Public Property Slot As Byte
        Get
            ' Reading Slot gives the source, so code that handles slot packets generally sees the
            ' slot being moved.
            Return SourceSlot
        End Get
        Set(ByVal Value As Byte)
            ' A null move (a slot to itself, marking it in use) stays a null move.
            If DestSlot = SourceSlot Then DestSlot = Value
            ' The source is written only after the comparison has been made against its old value.
            ' Example: a move 5→5 given Slot = 9 becomes 9→9, while a move 5→0 given Slot = 9
            ' becomes 9→0.
            SourceSlot = Value
        End Set
    End Property

    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        ' Slot data when the move is done, a long acknowledge when it is refused.
        Return objResponsePacket.OpCode = OpCodes.OPC_SL_RD_DATA Or objResponsePacket.OpCode = OpCodes.OPC_LONG_ACK
    End Function

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Slot move"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return String.Format("Src={0} Dest={1}", SourceSlot, DestSlot)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkReqSlotData : Inherits Packet

    ''' <summary>
    ''' Four bytes: the opcode, the requested slot in byte 1, byte 2 left zero, and a last byte left
    ''' zero.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HBBS, &H0S, &H0S, &H0S}
    End Sub

    Public Sub New(ByVal bytSlot As Byte)
        Me.New()
        Me.Slot = bytSlot
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_RQ_SL_DATA
        End Get
    End Property

    Public Property Slot As Byte
        Get
            Return Me._bytaBytes(1)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(1) = Value
        End Set
    End Property

    ''' <summary>
    ''' Only a slot data read counts as the answer; a long acknowledge is not accepted for this
    ''' request.
    ''' </summary>
    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        Return objResponsePacket.OpCode = OpCodes.OPC_SL_RD_DATA
    End Function

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Slot data request"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "Slot=" & Slot
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSetLocoAdrExp : Inherits Packet

    ''' <summary>
    ''' Four bytes: the opcode OPC_LOCO_ADR_P2, the address split over bytes 1 and 2, and a last
    ''' byte left zero.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HBES, &H0S, &H0S, &H0S}
    End Sub

    ''' <summary>
    ''' The address is a UShort and goes straight through the Address setter; any range limit is
    ''' whatever BitWise.SetAddress enforces.
    ''' </summary>
    Public Sub New(ByVal srtAddress As UShort)
        Me.New()
        Me.Address = srtAddress
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_LOCO_ADR_P2
        End Get
    End Property

    Public Property Address As UShort
        Get
            ' Same layout as PkSetLocoAdr: byte 1 high 7 bits, byte 2 low 7 bits.
            Return BitWise.GetAddress(Me._bytaBytes(1), Me._bytaBytes(2))
        End Get
        Set(ByVal Value As UShort)
            ' Both address bytes are passed by reference, so SetAddress rewrites bytes 1 and 2 in
            ' place.
            BitWise.SetAddress(Me._bytaBytes(1), Me._bytaBytes(2), Value)
        End Set
    End Property

    ''' <summary>
    ''' The expanded request accepts the expanded slot read (OPC_SL_RD_DATA_P2) or a long
    ''' acknowledge. The plain OPC_SL_RD_DATA reply does not count.
    ''' </summary>
    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        Return objResponsePacket.OpCode = OpCodes.OPC_SL_RD_DATA_P2 Or objResponsePacket.OpCode = OpCodes.OPC_LONG_ACK
    End Function

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Locomotive expanded slot assignment"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "Adr=" & Address
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkLongAck : Inherits Packet

    ''' <summary>
    ''' There is only a parameterless constructor, so the answered type and the ack code are filled
    ''' in through Type and through the raw byte 2.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        ' Bytes are opcode, the answered opcode with bit 7 cleared, the ack code, and checksum.
        Me._bytaBytes = {&HB4S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_LONG_ACK
        End Get
    End Property

    Public Property Type As LongAckType
        Get
            ' The byte is cast without validation. A value with no LongAckType member still comes
            ' back as that number.
            Return CType(Me._bytaBytes(1), LongAckType)
        End Get
        Set(ByVal Value As LongAckType)
            ' The enum value is stored as is. Every LongAckType member is below &H80, so each fits
            ' in a 7-bit data byte.
            Me._bytaBytes(1) = Value
        End Set
    End Property

    ''' <summary>The state in a switch state answer: bit 5 of the ack code.</summary>
    Public Property ProgOpsState As SwitchState
        Get
            ' Example: an ack code of &H20 gives (&H20 And &H20) >> 5 = 1, which is Straight; &H00
            ' gives Thrown.
            Return CType((Me._bytaBytes(2) And &H20S) >> 5, SwitchState)
        End Get
        Set(ByVal Value As SwitchState)
            ' &HDF clears only bit 5 before the new state is ORed in, so the other bits of the ack
            ' code are kept.
            Me._bytaBytes(2) = (Me._bytaBytes(2) And &HDFS) Or (CByte(Value) << 5)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Long acknowledge"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' The ack code is printed as a raw number, because its meaning depends on Type.
            Return String.Format("Type={0} Ack={1}", Type, Me._bytaBytes(2))
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSwitchInput : Inherits Packet

    ''' <summary>
    ''' Four bytes: the opcode OPC_SW_REP, two data bytes carrying the address, type and level bits,
    ''' and a last byte left zero.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HB1S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_SW_REP
        End Get
    End Property

    ''' <summary>Zero-based switch address, 0-2047: byte 1 bits 0-6 and byte 2 bits 0-3.</summary>
    Public Property Address As UShort
        Get
            ' Example: byte 1 = 44 and byte 2 low nibble = 2 give (2 << 7) Or 44 = 300.
            Return ((Me._bytaBytes(2) And &HFS) << 7) Or Me._bytaBytes(1)
        End Get
        Set(ByVal Value As UShort)
            ' 2047 is the largest value that fits 7 bits in byte 1 plus 4 bits in byte 2.
            If Value > 2047 Then Throw New ArgumentOutOfRangeException("Value", "Invalid address. Valid values are 0-2047.")
            Me._bytaBytes(1) = Value And &H7FS
            ' Only the low nibble of byte 2 is replaced, so the type and state bits in its upper
            ' nibble survive an address change. Example: 300 stores 300 And &H7F = 44 and 300 >> 7
            ' = 2.
            Me._bytaBytes(2) = (Me._bytaBytes(2) And &HF0S) Or (Value >> 7)
        End Set
    End Property

    Public Property Type As SwitchInputType
        Get
            ' Bit 6 of byte 2. The setter's mask &HBF clears just that bit before writing.
            Return CType((Me._bytaBytes(2) And &H40S) >> 6, SwitchInputType)
        End Get
        Set(ByVal Value As SwitchInputType)
            Me._bytaBytes(2) = (Me._bytaBytes(2) And &HBFS) Or (CByte(Value) << 6)
        End Set
    End Property

    Public Property DS54Address As UShort
        Get
            ' The DS54 properties read the same bytes 1 and 2 as Address, so setting one view
            ' changes the others.
            Return BitWise.GetDS54Address(Me._bytaBytes(1), Me._bytaBytes(2))
        End Get
        Set(ByVal Value As UShort)
            BitWise.SetDS54Address(Me._bytaBytes(1), Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Property DS54InputPair As Byte
        Get
            Return BitWise.GetDS54InputPair(Me._bytaBytes(1))
        End Get
        Set(ByVal Value As Byte)
            BitWise.SetDS54InputPair(Me._bytaBytes(1), Value)
        End Set
    End Property

    Public Property DS54InputType As DS54InputType
        Get
            Return BitWise.GetDS54InputType(Me._bytaBytes(2))
        End Get
        Set(ByVal Value As DS54InputType)
            BitWise.SetDS54InputType(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Property State As OnOff
        Get
            ' The on/off level comes from byte 2 through BitWise, alongside the type bit kept by
            ' Type.
            Return BitWise.GetOnOffState(Me._bytaBytes(2))
        End Get
        Set(ByVal Value As OnOff)
            BitWise.SetOnOffState(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Switch sensor report"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' Shows the plain address, the input type and the level.
            Return String.Format("Adr={0} Type={1} State={2}", Address, Type, State)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkInput : Inherits Packet

    ''' <summary>
    ''' Four bytes: the opcode OPC_INPUT_REP, two data bytes holding the address and level, and a
    ''' last byte left zero.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HB2S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_INPUT_REP
        End Get
    End Property

    ''' <summary>Zero-based input address, 0-4095: byte 1 bits 0-6 and byte 2 bits 0-3 give bits
    ''' 1-11, and byte 2 bit 5 (the switch/aux bit) gives bit 0.</summary>
    Public Property Address As UShort
        Get
            ' Example: byte 1 = 116, byte 2 low nibble = 3 and bit 5 clear give (3 << 8) Or (116
            ' << 1) Or 0 = 768 + 232 = 1000.
            Return ((Me._bytaBytes(2) And &HFS) << 8) Or (CUShort(Me._bytaBytes(1)) << 1) Or ((Me._bytaBytes(2) And &H20S) >> 5)
        End Get
        Set(ByVal Value As UShort)
            ' 4095 is the largest value the 12 address bits can hold.
            If Value > 4095 Then Throw New ArgumentOutOfRangeException("Value", "Invalid address. Valid values are 0-4095.")
            ' The address is shifted right by one, because its bit 0 is not stored here but in bit
            ' 5 of byte 2. Example: 1000 >> 1 = 500, and 500 And &H7F = 116.
            Me._bytaBytes(1) = (Value >> 1) And &H7FS
            ' &HD0 clears bits 0-3 and bit 5 and keeps bits 4, 6 and 7. Example: 1000 stores 1000
            ' >> 8 = 3 and, being even, leaves bit 5 clear.
            Me._bytaBytes(2) = (Me._bytaBytes(2) And &HD0S) Or (Value >> 8) Or ((Value And 1) << 5)
        End Set
    End Property

    ''' <summary>BDL16x board (1-256) and port (1-16) of the address.</summary>
    Public Property BDL16Address As UShort
        Get
            ' Sixteen inputs per board. Example: address 1000 gives board 1000 \ 16 + 1 = 63 and
            ' port 1000 Mod 16 + 1 = 9.
            Return Address \ 16 + 1
        End Get
        Set(ByVal Value As UShort)
            ' Keeps the current port while the board changes. Example: board 63 with port 9 sets
            ' address 62 * 16 + 8 = 1000.
            Address = (Value - 1) * 16 + (BDL16Port - 1)
        End Set
    End Property

    Public Property BDL16Port As Byte
        Get
            Return Address Mod 16 + 1
        End Get
        Set(ByVal Value As Byte)
            ' Keeps the current board while the port changes, so setting a board first and then a
            ' port reaches any address.
            Address = (BDL16Address - 1) * 16 + (Value - 1)
        End Set
    End Property

    Public Property DS54Address As UShort
        Get
            ' The DS54 views read the same bytes 1 and 2 as Address, so each change shows through
            ' all of them.
            Return BitWise.GetDS54Address(Me._bytaBytes(1), Me._bytaBytes(2))
        End Get
        Set(ByVal Value As UShort)
            BitWise.SetDS54Address(Me._bytaBytes(1), Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Property DS54InputPair As Byte
        Get
            Return BitWise.GetDS54InputPair(Me._bytaBytes(1))
        End Get
        Set(ByVal Value As Byte)
            BitWise.SetDS54InputPair(Me._bytaBytes(1), Value)
        End Set
    End Property

    Public Property DS54InputType As DS54InputType
        Get
            Return BitWise.GetDS54InputType(Me._bytaBytes(2))
        End Get
        Set(ByVal Value As DS54InputType)
            BitWise.SetDS54InputType(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Property State As OnOff
        Get
            ' The level comes from byte 2, next to the address bits that Address masks around.
            Return BitWise.GetOnOffState(Me._bytaBytes(2))
        End Get
        Set(ByVal Value As OnOff)
            BitWise.SetOnOffState(Me._bytaBytes(2), Value)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Sensor input report"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' Shows the zero-based address only; BDL16 and DS54 numbering are left to the matching
            ' properties.
            Return String.Format("Adr={0} State={1}", Address, State)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkMultiSense : Inherits Packet

    ''' <summary>
    ''' The existing layout comment applies. The type decides which of the properties below is
    ''' meaningful for the received bytes.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        ' Bytes are opcode, type and address high bits, address low bits, two data bytes, checksum.
        Me._bytaBytes = {&HD0S, &H0S, &H0S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_MULTI_SENSE
        End Get
    End Property

    Public Property Type As MultiSenseType
        Get
            ' Example: byte 1 = &H45 gives (&H45 And &H60) >> 5 = 2, DeviceProgram.
            Return CType((Me._bytaBytes(1) And &H60S) >> 5, MultiSenseType)
        End Get
        Set(ByVal Value As MultiSenseType)
            ' &H9F clears bits 5 and 6 only, so the address bits 0-4 and the write bit stay as
            ' they were.
            Me._bytaBytes(1) = (Me._bytaBytes(1) And &H9FS) Or (CByte(Value) << 5)
        End Set
    End Property

    ''' <summary>Zero-based detection section, 0-4095: byte 1 bits 0-4 and byte 2 bits 0-6.</summary>
    Public Property DeviceAddress As UShort
        Get
            ' Example: byte 1 low five bits = 15 and byte 2 = 80 give (15 << 7) Or 80 = 1920 + 80
            ' = 2000.
            Return ((Me._bytaBytes(1) And &H1FS) << 7) Or Me._bytaBytes(2)
        End Get
        Set(ByVal Value As UShort)
            If Value > 4095 Then Throw New ArgumentOutOfRangeException("Value", "Invalid address. Valid values are 0-4095.")
            ' &HE0 keeps the type bits. A value of at most 4095 shifted right 7 is at most 31, so
            ' it fits the five cleared bits.
            Me._bytaBytes(1) = (Me._bytaBytes(1) And &HE0S) Or (Value >> 7)
            Me._bytaBytes(2) = Value And &H7FS
        End Set
    End Property

    ''' <summary>Transponding board (1-256) and block (1-16) of the section.</summary>
    Public ReadOnly Property TrDevAddress As UShort
        Get
            ' Example: section 2000 is board 2000 \ 16 + 1 = 126 and block 2000 Mod 16 + 1 = 1.
            Return DeviceAddress \ 16 + 1
        End Get
    End Property

    Public ReadOnly Property TrBlock As Byte
        Get
            Return DeviceAddress Mod 16 + 1
        End Get
    End Property

    ''' <summary>The transponder's locomotive address: &amp;H7D in byte 3 marks a short address in
    ''' byte 4.</summary>
    Public Property TrDCCAddress As UShort
        Get
            ' With the &H7D marker the short address sits whole in byte 4; otherwise bytes 3 and 4
            ' hold the high and low 7-bit halves.
            If Me._bytaBytes(3) = &H7DS Then Return Me._bytaBytes(4)
            Return BitWise.GetAddress(Me._bytaBytes(3), Me._bytaBytes(4))
        End Get
        Set(ByVal Value As UShort)
            ' Addresses below 128 always take the short form, so a long address of 100 cannot be
            ' written through this setter.
            If Value < 128 Then
                Me._bytaBytes(3) = &H7DS
                Me._bytaBytes(4) = Value
            Else
                BitWise.SetAddress(Me._bytaBytes(3), Me._bytaBytes(4), Value)
            End If
        End Set
    End Property

    ''' <summary>Power manager sub-districts 1-4: auto-reverse in byte 3 bits 0-3, relay in byte 4.</summary>
    Public ReadOnly Property PmAsAutoRev As YesNo()
        Get
            ' BitFlagsToArray yields OnOff flags for the four low bits. OnOff and YesNo share the
            ' values 0 and 1, so the cast maps Off to No and On to Yes.
            Return Array.ConvertAll(BitWise.BitFlagsToArray(Me._bytaBytes(3), 4), Function(enuOnOff) CType(enuOnOff, YesNo))
        End Get
    End Property

    Public ReadOnly Property PmRelayIsOn As YesNo()
        Get
            ' Same conversion as PmAsAutoRev, applied to the relay bits in byte 4.
            Return Array.ConvertAll(BitWise.BitFlagsToArray(Me._bytaBytes(4), 4), Function(enuOnOff) CType(enuOnOff, YesNo))
        End Get
    End Property

    ''' <summary>Device programming: write flag in byte 1 bit 4, device address in byte 1 bits 0-3
    ''' and byte 2, option switch in byte 3, its state in byte 4 bit 5.</summary>
    Public Property ProgWrite As Boolean
        Get
            ' Bit 4 of byte 1. It overlaps the top bit of the 5-bit DeviceAddress field, so these
            ' programming properties only make sense when Type is DeviceProgram.
            Return (Me._bytaBytes(1) And &H10S) <> 0
        End Get
        Set(ByVal Value As Boolean)
            Me._bytaBytes(1) = If(Value, Me._bytaBytes(1) Or &H10S, Me._bytaBytes(1) And &HEFS)
        End Set
    End Property

    Public Property ProgAddress As UShort
        Get
            ' Reads the same bytes as DeviceAddress, but takes only four bits of byte 1, leaving
            ' bit 4 to ProgWrite.
            Return ((Me._bytaBytes(1) And &HFS) << 7) Or Me._bytaBytes(2)
        End Get
        Set(ByVal Value As UShort)
            If Value > 2047 Then Throw New ArgumentOutOfRangeException("Value", "Invalid address. Valid values are 0-2047.")
            ' &HF0 keeps the write flag and the type bits. Values up to 2047 give at most 15 after
            ' the shift right by 7.
            Me._bytaBytes(1) = (Me._bytaBytes(1) And &HF0S) Or (Value >> 7)
            Me._bytaBytes(2) = Value And &H7FS
        End Set
    End Property

    Public Property ProgOpSwitch As Byte
        Get
            Return Me._bytaBytes(3)
        End Get
        Set(ByVal Value As Byte)
            ' Bit 7 is dropped because a LocoNet data byte cannot carry it; for example 200 would
            ' be stored as 72.
            Me._bytaBytes(3) = Value And &H7FS
        End Set
    End Property

    Public Property ProgOpsState As SwitchState
        Get
            ' Bit 5 of byte 4 holds the option switch state. The setter's &HDF mask leaves the
            ' other bits of byte 4 alone.
            Return CType((Me._bytaBytes(4) And &H20S) >> 5, SwitchState)
        End Get
        Set(ByVal Value As SwitchState)
            Me._bytaBytes(4) = (Me._bytaBytes(4) And &HDFS) Or (CByte(Value) << 5)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Multi-sense report"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return String.Format("Type={0} Adr={1}", Type, DeviceAddress)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSlotCommand : Inherits Packet

    ''' <summary>
    ''' Six bytes with only the opcode set. This class has no field accessors, so the body is filled
    ''' through the raw bytes.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HD4S, &H0S, &H0S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_EXP_SLOT_CMD
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Expanded slot command"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' With no decoded fields, the parameters are shown as the raw bytes.
            Return BytesToString()
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkLocoCommand : Inherits Packet

    ''' <summary>
    ''' Like PkSlotCommand: six bytes with only the opcode set, and no field accessors.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HD5S, &H0S, &H0S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_EXP_LOCO_CMD
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Expanded locomotive command"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return BytesToString()
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSecurityElem : Inherits Packet

    ''' <summary>
    ''' Byte 1 holds the message length, 9, which matches the array. PkLissy shares opcode &amp;HE4
    ''' but has length 8, so byte 1 is what tells the two apart.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HE4S, &H9S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_LISSY_UPDATE
        End Get
    End Property

    ''' <summary>Security element address, 0-16383: byte 3 high 7 bits, byte 4 low 7 bits.</summary>
    Public Property Address As UShort
        Get
            ' Bytes 3 and 4 are the high and low 7-bit halves. Example: 3 and 5 give 3 * 128 + 5 =
            ' 389.
            Return BitWise.GetAddress(Me._bytaBytes(3), Me._bytaBytes(4))
        End Get
        Set(ByVal Value As UShort)
            BitWise.SetAddress(Me._bytaBytes(3), Me._bytaBytes(4), Value)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Security element report"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "Adr=" & Address
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkLissy : Inherits Packet

    ''' <summary>
    ''' Eight bytes with length 8 in byte 1, against the 9 of PkSecurityElem under the same opcode.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HE4S, &H8S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_LISSY_UPDATE
        End Get
    End Property

    ''' <summary>Address of the reporting Lissy unit: byte 3 high 7 bits, byte 4 low 7 bits.</summary>
    Public Property DevAddr As UShort
        Get
            ' Uses the same two bytes, 3 and 4, as PkSecurityElem.Address, as high and low halves.
            Return BitWise.GetAddress(Me._bytaBytes(3), Me._bytaBytes(4))
        End Get
        Set(ByVal Value As UShort)
            BitWise.SetAddress(Me._bytaBytes(3), Me._bytaBytes(4), Value)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Lissy report"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "Adr=" & DevAddr
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkFind : Inherits Packet

    ''' <summary>
    ''' A 9-byte peer transfer with length 9 in byte 1. PkPeerXfer uses the same opcode with length
    ''' 16.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        Me._bytaBytes = {&HE5S, &H9S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_PEER_XFER
        End Get
    End Property

    ''' <summary>Bit 0 of byte 2: set in a find request, clear in an answer.</summary>
    Public Property IsRequest As Boolean
        Get
            ' Only bit 0 of byte 2 is read; the remaining bits do not affect IsRequest.
            Return (Me._bytaBytes(2) And &H1S) <> 0
        End Get
        Set(ByVal Value As Boolean)
            ' &HFE clears bit 0 only, so the other bits of byte 2 are kept.
            Me._bytaBytes(2) = If(Value, Me._bytaBytes(2) Or &H1S, Me._bytaBytes(2) And &HFES)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Find"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "Request=" & IsRequest
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkPeerXfer : Inherits Packet

    ''' <summary>
    ''' Byte 1 is the 16-byte length. The data bytes are stored with bit 7 cleared and read back
    ''' through the indexer.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        ' E5 10 SRC DSTL DSTH PXCT1 D1 D2 D3 D4 PXCT2 D5 D6 D7 D8 CHK. PXCT1 and PXCT2 hold bit 7 of
        ' D1-D4 and D5-D8.
        Me._bytaBytes = {&HE5S, &H10S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_PEER_XFER
        End Get
    End Property

    Public Property SourceID As Byte
        Get
            ' The source ID in byte 2 is stored raw, with no masking.
            Return Me._bytaBytes(2)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(2) = Value
        End Set
    End Property

    Public Property TargetLowAdr As Byte
        Get
            Return Me._bytaBytes(3)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(3) = Value
        End Set
    End Property

    Public Property TargetHighAdr As Byte
        Get
            Return Me._bytaBytes(4)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(4) = Value
        End Set
    End Property

    ''' <summary>Data byte D1-D8 by zero-based index 0-7, its bit 7 kept in PXCT1 or PXCT2.</summary>
    Default Public Property Item(ByVal bytIdx As Byte) As Byte
        Get
            ' Indexes 0-3 use PXCT1 at byte 5 and data bytes 6-9; indexes 4-7 use PXCT2 at byte 10
            ' and data bytes 11-14. Example: index 5 gives PXCT byte 10 and bit 1, so data byte 12
            ' is D6.
            Dim bytPxct As Byte = If(bytIdx < 4, 5, 10)
            Dim bytBit As Byte = bytIdx Mod 4
            ' Example: stored data byte &H43 with bit 1 of PXCT2 set reads back as &H43 Or &H80 =
            ' &HC3.
            Return Me._bytaBytes(bytPxct + 1 + bytBit) Or (((Me._bytaBytes(bytPxct) >> bytBit) And 1) << 7)
        End Get
        Set(ByVal Value As Byte)
            Dim bytPxct As Byte = If(bytIdx < 4, 5, 10)
            Dim bytBit As Byte = bytIdx Mod 4
            ' Example: writing &HC3 at index 5 stores &H43 in byte 12 and sets bit 1 of byte 10.
            ' The other PXCT bits are kept by the Not mask.
            Me._bytaBytes(bytPxct + 1 + bytBit) = Value And &H7FS
            Me._bytaBytes(bytPxct) = (Me._bytaBytes(bytPxct) And Not (1 << bytBit)) Or ((Value >> 7) << bytBit)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Peer transfer"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' All eight data bytes are read through the indexer, so each is shown with its bit 7
            ' restored. The destination is printed high address first.
            Return String.Format("Src={0} Dst={1}/{2} Data={{{3},{4},{5},{6},{7},{8},{9},{10}}}", SourceID, TargetHighAdr, TargetLowAdr,
                                 Me(0), Me(1), Me(2), Me(3), Me(4), Me(5), Me(6), Me(7))
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
Partial Public Class PkLocoIO

    ''' <summary>LocoIO command in D1.</summary>
    Public Enum CommandType As Byte
        ''' <summary>
        ''' These are the values placed in D1. An unlisted command read back is still cast to
        ''' CommandType.
        ''' </summary>
        CvRead = 2
        MultiPortRead = 4
    End Enum

    ''' <summary>
    ''' The source ID &amp;H50 and target high address 1 are fixed here; the board is picked with
    ''' Address, that is the target's low address.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        ' A request goes from the PC (&amp;H50) to a board at high address 1.
        Me.SourceID = &H50S
        Me.TargetHighAdr = &H1S
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>The board's address (the target's low address).</summary>
    Public Property Address As Byte
        Get
            ' The board's address reuses the target's low address byte; there is no separate field
            ' for it.
            Return TargetLowAdr
        End Get
        Set(ByVal Value As Byte)
            TargetLowAdr = Value
        End Set
    End Property

    Public Property Command As CommandType
        Get
            ' D1 is index 0 of the indexer, so a command value of &H80 or more would have its bit
            ' 7 carried in PXCT1.
            Return CType(Me(0), CommandType)
        End Get
        Set(ByVal Value As CommandType)
            Me(0) = Value
        End Set
    End Property

    Public Property Register As Byte
        Get
            ' The register travels in D2, index 1.
            Return Me(1)
        End Get
        Set(ByVal Value As Byte)
            Me(1) = Value
        End Set
    End Property

    Public Property SubAddress As Byte
        Get
            ' The sub-address travels in D5, index 4, which is the first byte handled through
            ' PXCT2.
            Return Me(4)
        End Get
        Set(ByVal Value As Byte)
            Me(4) = Value
        End Set
    End Property

    ''' <summary>
    ''' Opcode &amp;HE5 has bit 3 clear, so the base would report no reply; a board answers each
    ''' request.
    ''' </summary>
    Public Overrides ReadOnly Property NeedsPacketResponse As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        ' The board answers from its own address.
        Return TypeOf objResponsePacket Is PkLocoIO AndAlso DirectCast(objResponsePacket, PkLocoIO).SourceID = Address
    End Function

    Public Overrides ReadOnly Property Description As String
        Get
            Return "LocoIO"
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkImmediate : Inherits Packet

    ''' <summary>
    ''' Byte 1 is the 11-byte length and byte 2 is fixed at &amp;H7F. REPS, DHI and the DCC bytes
    ''' start at zero.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        ' ED 0B 7F REPS DHI IM1 IM2 IM3 IM4 IM5 CHK. DHI holds bit 7 of IM1-IM5.
        Me._bytaBytes = {&HEDS, &HBS, &H7FS, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_IMM_PACKET
        End Get
    End Property

    ''' <summary>Number of DCC bytes, REPS bits 4-6.</summary>
    Public Property ByteCount As Byte
        Get
            ' Example: REPS = &H32 gives a byte count of (&H32 And &H70) >> 4 = 3 and a repeat
            ' count of &H32 And 7 = 2.
            Return (Me._bytaBytes(3) And &H70S) >> 4
        End Get
        Set(ByVal Value As Byte)
            ' The value is cut to 3 bits, so 9 is stored as 1. &H8F keeps bit 7 and the repeat
            ' bits.
            Me._bytaBytes(3) = (Me._bytaBytes(3) And &H8FS) Or ((Value And 7) << 4)
        End Set
    End Property

    ''' <summary>Number of repeats, REPS bits 0-2.</summary>
    Public Property RepeatCount As Byte
        Get
            Return Me._bytaBytes(3) And 7
        End Get
        Set(ByVal Value As Byte)
            ' The value is cut to 3 bits and &HF8 keeps the byte-count bits, so the two counts are
            ' set independently.
            Me._bytaBytes(3) = (Me._bytaBytes(3) And &HF8S) Or (Value And 7)
        End Set
    End Property

    ''' <summary>DCC byte IM1-IM5 by zero-based index 0-4, its bit 7 kept in DHI.</summary>
    Default Public Property Item(ByVal bytIdx As Byte) As Byte
        Get
            ' Index 0-4 selects byte 5-9 and bit 0-4 of DHI in byte 4. Example: byte 5 = &H25 with
            ' DHI bit 0 set reads as &HA5.
            Return Me._bytaBytes(5 + bytIdx) Or (((Me._bytaBytes(4) >> bytIdx) And 1) << 7)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(5 + bytIdx) = Value And &H7FS
            ' Example: &HA5 at index 0 stores &H25 in byte 5 and sets DHI bit 0; the other DHI
            ' bits are kept.
            Me._bytaBytes(4) = (Me._bytaBytes(4) And Not (1 << bytIdx)) Or ((Value >> 7) << bytIdx)
        End Set
    End Property

    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        ' Only a long acknowledge answers an immediate packet.
        Return objResponsePacket.OpCode = OpCodes.OPC_LONG_ACK
    End Function

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Immediate DCC packet"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' The five DCC bytes are shown through the indexer with bit 7 restored, whatever
            ' ByteCount says.
            Return String.Format("Count={0} Repeat={1} Data={{{2},{3},{4},{5},{6}}}", ByteCount, RepeatCount, Me(0), Me(1), Me(2), Me(3), Me(4))
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkSpecialOem : Inherits Packet

    ''' <summary>
    ''' With no length given, the message is 31 bytes.
    ''' </summary>
    Public Sub New()
        Me.New(31)
    End Sub

    ''' <summary>A message of bytLength bytes in all: 15 or 31.</summary>
    Public Sub New(ByVal bytLength As Byte)
        Call MyBase.New()
        ' All bytes start at zero; only the opcode and the length are filled in.
        Me._bytaBytes = New Byte(bytLength - 1) {}
        Me._bytaBytes(0) = &HEDS
        ' Byte 1 holds the total length, as in the other variable-length messages here.
        Me._bytaBytes(1) = bytLength
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            Return OpCodes.OPC_IMM_PACKET
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Special OEM message"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return BytesToString()
        End Get
    End Property

    Public Overrides Function Clone() As Object
        ' The base Clone needs a parameterless constructor; this one keeps the length.
        Dim objTmpPacket As New PkSpecialOem(CByte(Me._bytaBytes.Length))
        ' The copy has the same length by construction, so CopyTo fills it exactly.
        Me._bytaBytes.CopyTo(objTmpPacket._bytaBytes, 0)
        ' Tag is carried to the copy along with the bytes.
        objTmpPacket.Tag = Me.Tag
        Return objTmpPacket
    End Function

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkRdWrSlotData : Inherits Packet

    ''' <summary>
    ''' Byte 1 is the 14-byte length, and byte 0 starts as the read opcode &amp;HE7.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        ' E7 (read) or EF (write), 0E, SLOT, then 10 slot bytes (TRK at 7) and checksum.
        Me._bytaBytes = {&HE7S, &HES, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S, &H0S}
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            ' OPC_SL_RD_DATA or OPC_WR_SL_DATA.
            Return CType(Me._bytaBytes(0), OpCodes)
        End Get
    End Property

    Public Property Slot As Byte
        Get
            ' The slot number is stored raw in byte 2.
            Return Me._bytaBytes(2)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(2) = Value
        End Set
    End Property

    ''' <summary>TRK byte: bit 3 programming track busy, bit 2 LocoNet 1.1, bit 1 clear when the track
    ''' is paused, bit 0 track power.</summary>
    Public ReadOnly Property ServTrackIsBusy As Boolean
        Get
            ' Each TRK flag is a single-bit test on byte 7; the flags do not depend on one
            ' another.
            Return (Me._bytaBytes(7) And &H8S) <> 0
        End Get
    End Property

    Public ReadOnly Property IsLoconet11 As Boolean
        Get
            Return (Me._bytaBytes(7) And &H4S) <> 0
        End Get
    End Property

    Public ReadOnly Property TrackIsPaused As Boolean
        Get
            ' The sense is reversed: a clear bit 1 means paused, so a TRK byte of 0 reads as
            ' paused with power off.
            Return (Me._bytaBytes(7) And &H2S) = 0
        End Get
    End Property

    Public ReadOnly Property TrackPowerIsOn As Boolean
        Get
            Return (Me._bytaBytes(7) And &H1S) <> 0
        End Get
    End Property

    Public Overrides Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
        ' Only a write (EF) waits for a reply.
        Return objResponsePacket.OpCode = OpCodes.OPC_LONG_ACK
    End Function

    Public Overrides ReadOnly Property Description As String
        Get
            ' The description follows byte 0: "Write slot data" for &HEF, "Slot data" otherwise.
            Return If(OpCode = OpCodes.OPC_WR_SL_DATA, "Write slot data", "Slot data")
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            Return "Slot=" & Slot
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkLocoSlot : Inherits PkRdWrSlotData

    ''' <summary>
    ''' Adds locomotive meanings to slot bytes 3-12 and changes neither the length nor the opcode.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ' Slot bytes: 3 STAT1, 4 ADR, 5 SPD, 6 DIRF, 7 TRK, 8 SS2, 9 ADR2, 10 SND, 11 ID1, 12 ID2.
    Public Property Address As UShort
        Get
            ' ADR2 at byte 9 is passed as the high half and ADR at byte 4 as the low half.
            ' Example: ADR2 = 1 and ADR = 10 give 138.
            Return BitWise.GetAddress(Me._bytaBytes(9), Me._bytaBytes(4))
        End Get
        Set(ByVal Value As UShort)
            BitWise.SetAddress(Me._bytaBytes(9), Me._bytaBytes(4), Value)
        End Set
    End Property

    Public Property Speed As Byte
        Get
            ' The speed byte is stored raw, with no masking and no check against the speed-step
            ' mode.
            Return Me._bytaBytes(5)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(5) = Value
        End Set
    End Property

    Public Property Direction As LocoDirection
        Get
            ' Direction and functions 0-4 share the DIRF byte, and each accessor works through
            ' BitWise on byte 6.
            Return BitWise.GetDirection(Me._bytaBytes(6))
        End Get
        Set(ByVal Value As LocoDirection)
            BitWise.SetDirection(Me._bytaBytes(6), Value)
        End Set
    End Property

    Public Property Functions0to4 As OnOff()
        Get
            Return BitWise.GetFunctions0to4(Me._bytaBytes(6))
        End Get
        Set(ByVal Value As OnOff())
            BitWise.SetFunctions0to4(Me._bytaBytes(6), Value)
        End Set
    End Property

    Public Property Functions5to8 As OnOff()
        Get
            ' Functions 5-8 are the four low bits of the SND byte. The getter reads them with
            ' BitFlagsToArray; the setter uses the shared 5-8/9-12 helper.
            Return BitWise.BitFlagsToArray(Me._bytaBytes(10), 4)
        End Get
        Set(ByVal Value As OnOff())
            BitWise.SetFunctions5to8or9to12(Me._bytaBytes(10), Value)
        End Set
    End Property

    Public Property Activity As SlotActivity
        Get
            ' Activity, consist and speed steps share STAT1 in byte 3 here, unlike PkSlotStatus,
            ' which keeps them in byte 2.
            Return BitWise.GetActivity(Me._bytaBytes(3))
        End Get
        Set(ByVal Value As SlotActivity)
            BitWise.SetActivity(Me._bytaBytes(3), Value)
        End Set
    End Property

    Public Property ConsistType As ConsistType
        Get
            Return BitWise.GetConsistType(Me._bytaBytes(3))
        End Get
        Set(ByVal Value As ConsistType)
            BitWise.SetConsistType(Me._bytaBytes(3), Value)
        End Set
    End Property

    Public Property SpeedSteps As SpeedSteps
        Get
            Return BitWise.GetSpeedSteps(Me._bytaBytes(3))
        End Get
        Set(ByVal Value As SpeedSteps)
            BitWise.SetSpeedSteps(Me._bytaBytes(3), Value)
        End Set
    End Property

    ''' <summary>ID of the throttle holding the slot: ID2 high 7 bits, ID1 low 7 bits.</summary>
    Public Property ThrottleID As UShort
        Get
            ' ID2 at byte 12 is the high half and ID1 at byte 11 the low half.
            Return BitWise.GetAddress(Me._bytaBytes(12), Me._bytaBytes(11))
        End Get
        Set(ByVal Value As UShort)
            BitWise.SetAddress(Me._bytaBytes(12), Me._bytaBytes(11), Value)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Locomotive slot data"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' Shows the decoded slot fields; functions and the throttle ID are left out.
            Return String.Format("Slot={0} Adr={1} Spd={2} Dir={3} Activity={4}", Slot, Address, Speed, Direction, Activity)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkFastClock : Inherits PkRdWrSlotData

    Public Sub New()
        Call MyBase.New()
        ' Slot 123 is written through the inherited Slot property; the opcode stays the read value
        ' until byte 0 is changed.
        Me.Slot = 123
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Fast clock"
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkComStatOps : Inherits PkRdWrSlotData

    Public Sub New()
        Call MyBase.New()
        ' Slot 127 is set the same way; the option switches are then read and written through
        ' CommandStationOps.
        Me.Slot = 127
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    ''' <summary>Command station option switches 1-64, eight to each of slot bytes 3-6 and 8-11 (TRK
    ''' at 7 is skipped); a set bit is closed. Bit 7 of a data byte cannot be sent, so option switches
    ''' 8, 16... always read thrown.</summary>
    Public Property CommandStationOps As SwitchState()
        Get
            ' 64 entries, index 0 being option switch 1.
            Dim enuaOps(63) As SwitchState
            For bytLoop As Byte = 0 To 7
                ' Loops 0-3 read bytes 3-6 and loops 4-7 read bytes 8-11. Example: option switch
                ' 21 is index 20, which is loop 2, bit 4, so byte 5 bit 4.
                Dim enuaFlags() As OnOff = BitWise.BitFlagsToArray(Me._bytaBytes(If(bytLoop < 4, 3, 4) + bytLoop), 8)
                For bytBit As Byte = 0 To 7
                    enuaOps(bytLoop * 8 + bytBit) = CType(enuaFlags(bytBit), SwitchState)
                Next
            Next
            Return enuaOps
        End Get
        Set(ByVal Value As SwitchState())
            ' The array must have exactly 64 entries, with upper bound 63; any other size throws
            ' before a byte is changed.
            If Value.GetUpperBound(0) <> 63 Then Throw New IndexOutOfRangeException("The upper bound of given array must be 63.")
            For bytLoop As Byte = 0 To 7
                Dim enuaFlags(7) As OnOff
                For bytBit As Byte = 0 To 7
                    enuaFlags(bytBit) = CType(Value(bytLoop * 8 + bytBit), OnOff)
                Next
                ' Each byte is rebuilt whole from its eight flags, then bit 7 is dropped. Byte 7
                ' is never touched.
                Me._bytaBytes(If(bytLoop < 4, 3, 4) + bytLoop) = BitWise.ArrayToBitFlags(enuaFlags) And &H7FS
            Next
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Command station options"
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
Partial Public Class PkDccProgram

    ''' <summary>
    ''' The other properties depend on byte 0 being the write opcode and the slot being 124.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        ' A programmer task is a slot write to slot 124: PCMD 3, PSTAT 4, HOPSA 5, LOPSA 6, TRK 7,
        ' CVH 8, CVL 9, DATA7 10.
        Me._bytaBytes(0) = &HEFS
        ' Slot is set after the opcode; both go into bytes inherited from the slot data layout.
        Me.Slot = 124
    End Sub

    ''' <summary>
    ''' A programmer task for CV srtCvNumber (1-1024). With a locomotive address it programs that
    ''' locomotive on the main (operations mode), without one on the programming track (direct mode),
    ''' unless enuProgMode is given.
    ''' </summary>
    Public Sub New(ByVal blnProgWrite As Boolean, ByVal objAddress As PkSetLocoAdr, ByVal srtCvNumber As UShort, ByVal bytCvValue As Byte,
                   Optional ByVal enuProgMode As DccProgMode? = Nothing)
        ' ProgWrite only sets bit 6 of PCMD, and the mode is applied afterwards into bits 2-5, so
        ' the order of the two does not matter.
        Me.New()
        Me.ProgWrite = blnProgWrite
        If objAddress Is Nothing Then
            Me.ProgMode = DccProgMode.DirectByte
        Else
            Me.ProgMode = DccProgMode.OpsByteNoFeedback
            ' The locomotive address goes into HOPSA and LOPSA only when one is given; otherwise
            ' those bytes stay zero.
            Me.OpAddress = objAddress.Address
        End If
        ' An explicit mode replaces the default but not the operations address. A direct mode
        ' given together with an address still carries that address.
        If enuProgMode.HasValue Then Me.ProgMode = enuProgMode.Value
        Me.CvNumber = srtCvNumber
        Me.CvValue = bytCvValue
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Property ProgWrite As Boolean
        Get
            ' Bit 6 of PCMD; the setter's &HBF mask clears only that bit.
            Return (Me._bytaBytes(3) And &H40S) <> 0
        End Get
        Set(ByVal Value As Boolean)
            Me._bytaBytes(3) = If(Value, Me._bytaBytes(3) Or &H40S, Me._bytaBytes(3) And &HBFS)
        End Set
    End Property

    Public Property ProgMode As DccProgMode
        Get
            ' &H3C takes bits 2-5, so the write bit and bits 0-1 do not affect the mode read back.
            Return CType(Me._bytaBytes(3) And &H3CS, DccProgMode)
        End Get
        Set(ByVal Value As DccProgMode)
            ' &H43 keeps bits 0, 1 and 6 and clears the old mode. The value is ORed in unmasked,
            ' so it is expected to be a DccProgMode member.
            Me._bytaBytes(3) = (Me._bytaBytes(3) And &H43S) Or CByte(Value)
        End Set
    End Property

    ''' <summary>The programmer's status (PSTAT) in its reply; 0 when the task succeeded.</summary>
    Public ReadOnly Property ReplyCode As Byte
        Get
            ' PSTAT is raw byte 4; it is only meaningful once a reply's bytes are in the packet.
            Return Me._bytaBytes(4)
        End Get
    End Property

    Public Property OpAddress As UShort
        Get
            ' HOPSA at byte 5 is the high half and LOPSA at byte 6 the low half.
            Return BitWise.GetAddress(Me._bytaBytes(5), Me._bytaBytes(6))
        End Get
        Set(ByVal Value As UShort)
            BitWise.SetAddress(Me._bytaBytes(5), Me._bytaBytes(6), Value)
        End Set
    End Property

    ''' <summary>Sent zero-based (CV 1 as 0): bits 0-6 in CVL, bit 7 in CVH bit 0, bits 8-9 in CVH
    ''' bits 4-5.</summary>
    Public Property CvNumber As UShort
        Get
            ' Example: CVH = &H31 and CVL = &H7F give (&H30 << 4) Or (1 << 7) Or &H7F = &H3FF,
            ' plus 1, which is CV 1024.
            Return (((Me._bytaBytes(8) And &H30S) << 4) Or ((Me._bytaBytes(8) And &H1S) << 7) Or Me._bytaBytes(9)) + 1
        End Get
        Set(ByVal Value As UShort)
            ' 1024 is the largest CV that fits 10 zero-based bits.
            If Value < 1 Or Value > 1024 Then Throw New ArgumentOutOfRangeException("Value", "Invalid CV number. Valid values are 1-1024.")
            Value -= 1
            Me._bytaBytes(9) = Value And &H7FS
            ' &H2 keeps CVH bit 1, the data value's bit 7. Example: CV 29 stores 28 in CVL and
            ' leaves CVH bits 0, 4 and 5 clear.
            Me._bytaBytes(8) = (Me._bytaBytes(8) And &H2S) Or ((Value And &H80S) >> 7) Or ((Value And &H300S) >> 4)
        End Set
    End Property

    ''' <summary>Bits 0-6 in DATA7, bit 7 in CVH bit 1.</summary>
    Public Property CvValue As Byte
        Get
            ' Example: DATA7 = &H48 with CVH bit 1 set reads as &H48 Or &H80 = 200.
            Return Me._bytaBytes(10) Or ((Me._bytaBytes(8) And &H2S) << 6)
        End Get
        Set(ByVal Value As Byte)
            Me._bytaBytes(10) = Value And &H7FS
            ' &HFD clears only CVH bit 1, so the CV number bits survive. Example: 200 sets that
            ' bit by (&H80 >> 6) = 2.
            Me._bytaBytes(8) = (Me._bytaBytes(8) And &HFDS) Or ((Value And &H80S) >> 6)
        End Set
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Programmer task"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' Shows the mode, the address and the decoded 1-based CV along with the raw reply
            ' code.
            Return String.Format("Write={0} Mode={1} OpAdr={2} CV={3} Val={4} Reply={5}", ProgWrite, ProgMode, OpAddress, CvNumber, CvValue, ReplyCode)
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkRdWrSlotDataExp : Inherits Packet

    ''' <summary>
    ''' Twenty-one bytes: opcode, the length &amp;H15 = 21, 18 slot bytes, and a last byte left
    ''' zero.
    ''' </summary>
    Public Sub New()
        Call MyBase.New()
        ' E6 (read) or EE (write), 15, then 18 expanded slot bytes and checksum.
        Me._bytaBytes = New Byte(20) {}
        ' Byte 0 starts as the expanded read opcode. Like the short form, the opcode is taken from
        ' this byte.
        Me._bytaBytes(0) = &HE6S
        Me._bytaBytes(1) = &H15S
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            ' OPC_SL_RD_DATA_P2 or OPC_WR_SL_DATA_P2.
            Return CType(Me._bytaBytes(0), OpCodes)
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return "Expanded slot data"
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' No expanded slot fields are decoded, so the parameters are the raw bytes.
            Return BytesToString()
        End Get
    End Property

End Class

'-------------------------------------------------------------------------------------------------------
<Serializable()> Public Class PkUnknown : Inherits Packet

    ''' <summary>
    ''' The description is chosen by the code that builds the packet and is kept through
    ''' serialization.
    ''' </summary>
    Private _strDescription As String

    ''' <summary>A received packet of no known type, or cut off: sized to the bytes received.</summary>
    Public Sub New(ByVal bytCount As Byte, ByVal strDescription As String)
        Call MyBase.New()
        ' The array has exactly bytCount bytes, all zero until the received bytes are copied in.
        Me._bytaBytes = New Byte(bytCount - 1) {}
        _strDescription = strDescription
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        ' The description is read back under the same "Description" key that GetObjectData writes.
        _strDescription = info.GetString("Description")
    End Sub

    Protected Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        ' The base data is written first, then the description, matching the order in which the
        ' constructor above restores them.
        info.AddValue("Description", _strDescription)
    End Sub

    Public Overrides ReadOnly Property OpCode As OpCodes
        Get
            ' The opcode is whatever byte 0 holds, even a value with no OpCodes member.
            Return CType(Me._bytaBytes(0), OpCodes)
        End Get
    End Property

    Public Overrides ReadOnly Property Description As String
        Get
            Return _strDescription
        End Get
    End Property

    Public Overrides ReadOnly Property ParmsDesc As String
        Get
            ' Unknown packets show their raw bytes.
            Return BytesToString()
        End Get
    End Property

    Public Overrides Function Clone() As Object
        ' The base Clone needs a parameterless constructor; this one keeps the length and description.
        Dim objTmpPacket As New PkUnknown(CByte(Me._bytaBytes.Length), _strDescription)
        ' The constructor above gives the copy an array of the same length, so CopyTo fills it
        ' exactly; Tag is then copied too.
        Me._bytaBytes.CopyTo(objTmpPacket._bytaBytes, 0)
        objTmpPacket.Tag = Me.Tag
        Return objTmpPacket
    End Function

End Class
End Namespace
