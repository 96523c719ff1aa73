' Exposes slot-related LocoNet packets to COM callers as sealed wrapper classes, each owning one
' packet object from the Loconet namespace and forwarding every IPacket member to it. A wrapper
' gets its inner packet in one of two ways: its public parameterless constructor builds a fresh
' one for COM clients, and its Friend constructor adopts an existing packet of the matching type
' from code inside the assembly. The packet-specific properties cast the base-typed field back to
' that concrete type before reading or writing, so all packet state lives in the inner object and
' the wrappers keep none of their own. IDs reach COM as strings, and WrappedClass lets code inside
' the assembly reach the inner packet directly.
Namespace Loconet_CCW

    ''' <summary>
    ''' The three GUIDs fix the COM class, interface and event identities; registered COM clients
    ''' bind to these values, so they must stay unchanged and must not be reused by another class.
    ''' </summary>
    <ComClass("619884C2-40B3-40d4-8E25-64C831DE9B99", "9A7F0E86-C302-4634-B66E-D6C3F8479F69", "0A1E6B7E-C5CF-4375-89EA-E749B1AA53AD")> _
    Public NotInheritable Class PkSetLocoAdr
        Implements IPacket

        ''' <summary>
        ''' Typed as the base Loconet.Packet so the shared IPacket members can forward without a
        ''' cast. Only the two constructors assign it, and both pass a Loconet.PkSetLocoAdr, which
        ''' is why the cast in Address holds.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet
        ''' <summary>
        ''' Friend scope keeps the inner packet off the COM-visible surface while code in this
        ''' assembly can still unwrap it. It returns the same object rather than a copy, so changes
        ''' made through it show up in this wrapper too.
        ''' </summary>
        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements RRAutoLib.IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property
        ReadOnly Property ID() As String Implements RRAutoLib.IPacket.ID
            Get
                ' Converted with ToString, so COM callers always see a String whatever type the
                ' inner packet uses for its ID.
                Return _objWrappedClass.ID.ToString
            End Get
        End Property
        ReadOnly Property ReqID() As String Implements RRAutoLib.IPacket.ReqID
            Get
                ' Converted to text the same way as ID, for the same reason.
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property
        ReadOnly Property OpCode() As Loconet.OpCodes Implements RRAutoLib.IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property
        ReadOnly Property Description() As String Implements RRAutoLib.IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property
        ReadOnly Property ParmsDesc() As String Implements RRAutoLib.IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property
        ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                ' Hands back whatever array the inner packet returns; this wrapper makes no copy
                ' of it.
                Return _objWrappedClass.Bytes
            End Get
        End Property
        Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function
        Function Clone() As Object Implements IPacket.Clone
            ' The inner packet's Clone result is passed back as it is; it is not wrapped in a new
            ' PkSetLocoAdr.
            Return _objWrappedClass.Clone
        End Function
        ''' <summary>
        ''' COM needs a public parameterless constructor, so COM clients start from a new default
        ''' Loconet.PkSetLocoAdr and then fill it in through Address.
        ''' </summary>
        Public Sub New()
            _objWrappedClass = New Loconet.PkSetLocoAdr
        End Sub
        ''' <summary>
        ''' Lets assembly code wrap a packet it already holds. The parameter type limits it to
        ''' PkSetLocoAdr, so later casts cannot fail. Nothing is not rejected here, though, and the
        ''' first forwarded member would then raise NullReferenceException.
        ''' </summary>
        Friend Sub New(ByVal objPacket As Loconet.PkSetLocoAdr)
            _objWrappedClass = objPacket
        End Sub
        ''' <summary>
        ''' Reads and writes go straight to the inner packet, so the value is stored there and any
        ''' encoding into Bytes is done by that class, not here.
        ''' </summary>
        Property Address() As Short
            Get
                Return CType(_objWrappedClass, Loconet.PkSetLocoAdr).Address
            End Get
            Set(ByVal Value As Short)
                CType(_objWrappedClass, Loconet.PkSetLocoAdr).Address = Value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' These GUIDs are this class's own COM identities and must stay distinct from every other
    ''' wrapper's.
    ''' </summary>
    <ComClass("9013A674-E4F1-4fa3-81DB-BC861483C5E9", "5CAB55E8-6ED4-4fc6-8B1B-FE91821DF058", "B9D7D518-2A9F-471c-B3B0-4B21FA97D088")> _
    Public NotInheritable Class PkGetSwitchState
        Implements IPacket

        ''' <summary>
        ''' Always holds a Loconet.PkGetSwitchState, set by one of the two constructors below.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet
        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements RRAutoLib.IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property
        ReadOnly Property ID() As String Implements RRAutoLib.IPacket.ID
            Get
                Return _objWrappedClass.ID.ToString
            End Get
        End Property
        ReadOnly Property ReqID() As String Implements RRAutoLib.IPacket.ReqID
            Get
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property
        ReadOnly Property OpCode() As Loconet.OpCodes Implements RRAutoLib.IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property
        ReadOnly Property Description() As String Implements RRAutoLib.IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property
        ReadOnly Property ParmsDesc() As String Implements RRAutoLib.IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property
        ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                Return _objWrappedClass.Bytes
            End Get
        End Property
        Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function
        Function Clone() As Object Implements IPacket.Clone
            Return _objWrappedClass.Clone
        End Function
        Public Sub New()
            ' Gives COM clients a default switch-state request whose Switch is then set through
            ' the property.
            _objWrappedClass = New Loconet.PkGetSwitchState
        End Sub
        Friend Sub New(ByVal objPacket As Loconet.PkGetSwitchState)
            _objWrappedClass = objPacket
        End Sub
        ''' <summary>
        ''' Exposed as Integer for COM callers while the inner packet takes a Short; the getter
        ''' widens without loss.
        ''' </summary>
        Property [Switch]() As Integer
            Get
                Return CType(_objWrappedClass, Loconet.PkGetSwitchState).Switch
            End Get
            Set(ByVal Value As Integer)
                ' CShort checks the range: 1024 passes, while 40000 raises OverflowException
                ' unless integer overflow checks are turned off for the project. Nothing here
                ' clamps the value.
                CType(_objWrappedClass, Loconet.PkGetSwitchState).Switch = CShort(Value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Distinct COM GUIDs for the slot-data request wrapper.
    ''' </summary>
    <ComClass("9434C4D2-E4E9-42b2-A2EE-2561738E5182", "C771183D-81B3-4bf4-989E-D9D486539577", "8DF7764E-47F5-4e5c-A244-539F602D908B")> _
    Public NotInheritable Class PkReqSlotData
        Implements IPacket

        ''' <summary>
        ''' Only ever assigned a Loconet.PkReqSlotData, so the cast in Slot holds.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet
        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements RRAutoLib.IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property
        ReadOnly Property ID() As String Implements RRAutoLib.IPacket.ID
            Get
                Return _objWrappedClass.ID.ToString
            End Get
        End Property
        ReadOnly Property ReqID() As String Implements RRAutoLib.IPacket.ReqID
            Get
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property
        ReadOnly Property OpCode() As Loconet.OpCodes Implements RRAutoLib.IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property
        ReadOnly Property Description() As String Implements RRAutoLib.IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property
        ReadOnly Property ParmsDesc() As String Implements RRAutoLib.IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property
        ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                Return _objWrappedClass.Bytes
            End Get
        End Property
        Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function
        Function Clone() As Object Implements IPacket.Clone
            Return _objWrappedClass.Clone
        End Function
        Public Sub New()
            ' A new request starts with whatever slot the inner constructor sets until Slot is
            ' assigned.
            _objWrappedClass = New Loconet.PkReqSlotData
        End Sub
        Friend Sub New(ByVal objPacket As Loconet.PkReqSlotData)
            _objWrappedClass = objPacket
        End Sub
        ''' <summary>
        ''' Byte limits COM callers to 0–255; any narrower slot range the protocol allows is not
        ''' checked in this wrapper.
        ''' </summary>
        Property Slot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkReqSlotData).Slot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkReqSlotData).Slot = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Distinct COM GUIDs for the slot-move wrapper.
    ''' </summary>
    <ComClass("9305D68A-18CC-4977-B4E9-3B5875735691", "6F3812BC-F122-461e-B571-24F41830B0A1", "CB9A8C1B-602B-446f-AAFF-D2CF2C872B18")> _
    Public NotInheritable Class PkSlotMove
        Implements IPacket

        ''' <summary>
        ''' Holds a Loconet.PkSlotMove from either constructor; both slot properties cast it back to
        ''' that type.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet
        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements RRAutoLib.IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property
        ReadOnly Property ID() As String Implements RRAutoLib.IPacket.ID
            Get
                Return _objWrappedClass.ID.ToString
            End Get
        End Property
        ReadOnly Property ReqID() As String Implements RRAutoLib.IPacket.ReqID
            Get
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property
        ReadOnly Property OpCode() As Loconet.OpCodes Implements RRAutoLib.IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property
        ReadOnly Property Description() As String Implements RRAutoLib.IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property
        ReadOnly Property ParmsDesc() As String Implements RRAutoLib.IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property
        ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                Return _objWrappedClass.Bytes
            End Get
        End Property
        Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function
        Function Clone() As Object Implements IPacket.Clone
            Return _objWrappedClass.Clone
        End Function
        Public Sub New()
            ' Source and destination keep the inner packet's defaults until each property is set.
            _objWrappedClass = New Loconet.PkSlotMove
        End Sub
        Friend Sub New(ByVal objPacket As Loconet.PkSlotMove)
            _objWrappedClass = objPacket
        End Sub
        ''' <summary>
        ''' SourceSlot and DestSlot are separate fields of the inner packet; setting one leaves the
        ''' other as it was.
        ''' </summary>
        Property SourceSlot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkSlotMove).SourceSlot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkSlotMove).SourceSlot = Value
            End Set
        End Property
        ''' <summary>
        ''' Takes 0–255 like SourceSlot, with no check here that the two slots differ.
        ''' </summary>
        Property DestSlot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkSlotMove).DestSlot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkSlotMove).DestSlot = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Distinct COM GUIDs for the slot-link wrapper.
    ''' </summary>
    <ComClass("9A1EBC74-07D1-4994-948B-A54EAF2C36D7", "6F932FA1-DA94-4c68-896D-99510CDEF88F", "64FE9827-2C2F-47a4-A135-446261A71595")> _
    Public NotInheritable Class PkSlotLink
        Implements IPacket

        ''' <summary>
        ''' Always a Loconet.PkSlotLink, which both slot properties rely on when they cast.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet
        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements RRAutoLib.IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property
        ReadOnly Property ID() As String Implements RRAutoLib.IPacket.ID
            Get
                Return _objWrappedClass.ID.ToString
            End Get
        End Property
        ReadOnly Property ReqID() As String Implements RRAutoLib.IPacket.ReqID
            Get
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property
        ReadOnly Property OpCode() As Loconet.OpCodes Implements RRAutoLib.IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property
        ReadOnly Property Description() As String Implements RRAutoLib.IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property
        ReadOnly Property ParmsDesc() As String Implements RRAutoLib.IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property
        ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                Return _objWrappedClass.Bytes
            End Get
        End Property
        Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function
        Function Clone() As Object Implements IPacket.Clone
            Return _objWrappedClass.Clone
        End Function
        Public Sub New()
            ' Starts a link packet with default slots; fill in SlaveSlot and MasterSlot before
            ' using Bytes.
            _objWrappedClass = New Loconet.PkSlotLink
        End Sub
        Friend Sub New(ByVal objPacket As Loconet.PkSlotLink)
            _objWrappedClass = objPacket
        End Sub
        ''' <summary>
        ''' Stored only in the inner packet; the wrapper keeps no copy that could drift out of step
        ''' with Bytes.
        ''' </summary>
        Property SlaveSlot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkSlotLink).SlaveSlot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkSlotLink).SlaveSlot = Value
            End Set
        End Property
        ''' <summary>
        ''' Set independently of SlaveSlot; nothing here stops both from naming the same slot.
        ''' </summary>
        Property MasterSlot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkSlotLink).MasterSlot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkSlotLink).MasterSlot = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Distinct COM GUIDs for the slot-unlink wrapper.
    ''' </summary>
    <ComClass("B19E3C8A-410A-4392-8BB6-031EB07517EF", "F67EA0C4-70E9-4100-BF6F-808E5D51EB96", "7DF30213-2A55-4d20-A51D-DA29DC5EC7C3")> _
    Public NotInheritable Class PkSlotUnlink
        Implements IPacket

        ''' <summary>
        ''' Always a Loconet.PkSlotUnlink, so the UnlinkSlot and FromSlot casts hold.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet
        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements RRAutoLib.IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property
        ReadOnly Property ID() As String Implements RRAutoLib.IPacket.ID
            Get
                Return _objWrappedClass.ID.ToString
            End Get
        End Property
        ReadOnly Property ReqID() As String Implements RRAutoLib.IPacket.ReqID
            Get
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property
        ReadOnly Property OpCode() As Loconet.OpCodes Implements RRAutoLib.IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property
        ReadOnly Property Description() As String Implements RRAutoLib.IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property
        ReadOnly Property ParmsDesc() As String Implements RRAutoLib.IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property
        ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                Return _objWrappedClass.Bytes
            End Get
        End Property
        Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function
        Function Clone() As Object Implements IPacket.Clone
            Return _objWrappedClass.Clone
        End Function
        Public Sub New()
            ' Gives COM clients an unlink packet with default slots for them to set.
            _objWrappedClass = New Loconet.PkSlotUnlink
        End Sub
        Friend Sub New(ByVal objPacket As Loconet.PkSlotUnlink)
            _objWrappedClass = objPacket
        End Sub
        ''' <summary>
        ''' Reads and writes the inner packet directly, so later calls to Bytes or BytesToString
        ''' reflect the new value.
        ''' </summary>
        Property UnlinkSlot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkSlotUnlink).UnlinkSlot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkSlotUnlink).UnlinkSlot = Value
            End Set
        End Property
        ''' <summary>
        ''' Independent of UnlinkSlot; each keeps its own value in the inner packet.
        ''' </summary>
        Property FromSlot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkSlotUnlink).FromSlot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkSlotUnlink).FromSlot = Value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Distinct COM GUIDs for the slot-status wrapper.
    ''' </summary>
    <ComClass("5AC230EE-1E0B-4754-8499-548222DD33FD", "CA8DA61C-8A9F-43ed-AB36-12221AFC0EBF", "A39EA901-334D-4ffd-AF28-925D4B819216")> _
    Public NotInheritable Class PkStatus
        Implements IPacket

        ''' <summary>
        ''' Although the class is named PkStatus, this field always holds a Loconet.PkSlotStatus,
        ''' and every typed property casts to that type.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet
        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements RRAutoLib.IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property
        ReadOnly Property ID() As String Implements RRAutoLib.IPacket.ID
            Get
                Return _objWrappedClass.ID.ToString
            End Get
        End Property
        ReadOnly Property ReqID() As String Implements RRAutoLib.IPacket.ReqID
            Get
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property
        ReadOnly Property OpCode() As Loconet.OpCodes Implements RRAutoLib.IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property
        ReadOnly Property Description() As String Implements RRAutoLib.IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property
        ReadOnly Property ParmsDesc() As String Implements RRAutoLib.IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property
        ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                Return _objWrappedClass.Bytes
            End Get
        End Property
        Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function
        Function Clone() As Object Implements IPacket.Clone
            Return _objWrappedClass.Clone
        End Function
        Public Sub New()
            ' The inner packet type is PkSlotStatus, not a type named PkStatus, so any code that
            ' builds or unwraps these must use PkSlotStatus.
            _objWrappedClass = New Loconet.PkSlotStatus
        End Sub
        ''' <summary>
        ''' Adopts a slot-status packet that code in the assembly already has, so its slot,
        ''' activity, consist and speed-step values show through unchanged.
        ''' </summary>
        Friend Sub New(ByVal objPacket As Loconet.PkSlotStatus)
            _objWrappedClass = objPacket
        End Sub
        ''' <summary>
        ''' Selects which slot the status applies to; Byte keeps it within 0–255.
        ''' </summary>
        Property Slot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkSlotStatus).Slot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkSlotStatus).Slot = Value
            End Set
        End Property
        ''' <summary>
        ''' The RRAutoLib.Loconet enumeration passes through unchanged. VB enum variables accept any
        ''' value of the underlying type, so values outside the named members are not filtered here.
        ''' </summary>
        Property Activity() As RRAutoLib.Loconet.SlotActivity
            Get
                Return CType(_objWrappedClass, Loconet.PkSlotStatus).Activity
            End Get
            Set(ByVal Value As RRAutoLib.Loconet.SlotActivity)
                CType(_objWrappedClass, Loconet.PkSlotStatus).Activity = Value
            End Set
        End Property
        ''' <summary>
        ''' Passed through to the inner packet like Activity; any packing of it into the status
        ''' bytes happens there.
        ''' </summary>
        Property ConsistType() As RRAutoLib.Loconet.ConsistType
            Get
                Return CType(_objWrappedClass, Loconet.PkSlotStatus).ConsistType
            End Get
            Set(ByVal Value As RRAutoLib.Loconet.ConsistType)
                CType(_objWrappedClass, Loconet.PkSlotStatus).ConsistType = Value
            End Set
        End Property
        ''' <summary>
        ''' Stored in the inner packet next to Activity and ConsistType; setting one of the three
        ''' does not reset the others in this wrapper.
        ''' </summary>
        Property SpeedSteps() As RRAutoLib.Loconet.SpeedSteps
            Get
                Return CType(_objWrappedClass, Loconet.PkSlotStatus).SpeedSteps
            End Get
            Set(ByVal Value As RRAutoLib.Loconet.SpeedSteps)
                CType(_objWrappedClass, Loconet.PkSlotStatus).SpeedSteps = Value
            End Set
        End Property
    End Class

End Namespace
