' Four COM-visible classes let COM clients create and inspect LocoNet packets: slot direction and
' functions, slot speed, multi-sense, and slot data reads and writes. Each class holds one
' Loconet.Packet in a private field. The public parameterless constructor creates that packet new,
' and the Friend constructor adopts a packet that already exists. The IPacket members (ID, ReqID,
' OpCode, descriptions, bytes, BytesToString, Clone) forward directly to the held packet.
' Packet-specific properties cast the field back to its concrete Loconet type on every access,
' which works because each class's constructors only ever store that one type.
Namespace Loconet_CCW

    ''' <summary>
    ''' The three GUIDs are the class, interface and event identifiers under which COM clients find
    ''' this type, so changing any of them makes clients already built against it fail to bind.
    ''' </summary>
    <ComClass("ECDE3312-869F-4321-BC67-6D3F611E0390", "A0739A96-4651-4bca-9847-81C26ED2ECC3", "39C9E07A-CBD5-4174-80CA-4D16F7B0EFF4")> _
    Public NotInheritable Class PkSetSlotDirFunc 'Encapsulates a PkSetSlotDirFunc Object, exposes through COM
        Implements IPacket

        ''' <summary>
        ''' Typed as the base Packet so the IPacket members forward without a cast, while the
        ''' members in the region below cast it to Loconet.PkSetSlotDirFunc; storing any other
        ''' packet type here would make those casts throw InvalidCastException.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet

        ''' <summary>
        ''' Friend, so COM clients never see it, while code in this assembly can reach the
        ''' underlying library packet behind the wrapper.
        ''' </summary>
        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property

        Public ReadOnly Property ID() As String Implements IPacket.ID
            Get
                ' The library's ID is handed to COM as text instead of in its own type.
                Return _objWrappedClass.ID.ToString
            End Get
        End Property

        Public ReadOnly Property ReqID() As String Implements IPacket.ReqID
            Get
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property

        Public ReadOnly Property OpCode() As Loconet.OpCodes Implements IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property

        Public ReadOnly Property ParmsDesc() As String Implements IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property

        Public ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                ' Returns whatever array the wrapped packet gives back, with no copying done in
                ' this wrapper.
                Return _objWrappedClass.Bytes
            End Get
        End Property

        Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function

        Public Function Clone() As Object Implements IPacket.Clone
            ' The clone comes back as the raw library object, not wrapped in a new
            ' PkSetSlotDirFunc, so a COM caller receives a Loconet.Packet rather than this wrapper
            ' type.
            Return _objWrappedClass.Clone
        End Function

        ''' <summary>
        ''' A parameterless public constructor is what lets COM clients create the class directly,
        ''' and it always starts from a new library packet.
        ''' </summary>
        Public Sub New()
            _objWrappedClass = New Loconet.PkSetSlotDirFunc
        End Sub
        ''' <summary>
        ''' Stores the given packet by reference, so later property changes made through this
        ''' wrapper are visible to every other holder of the same packet object.
        ''' </summary>
        Friend Sub New(ByVal objPacket As Loconet.PkSetSlotDirFunc)
            _objWrappedClass = objPacket
        End Sub

#Region "Overloaded Functions and Properties"
        Public Property Slot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkSetSlotDirFunc).Slot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkSetSlotDirFunc).Slot = Value
            End Set
        End Property
        Public Property Direction() As Loconet.LocoDirection
            Get
                Return CType(_objWrappedClass, Loconet.PkSetSlotDirFunc).Direction
            End Get
            Set(ByVal Value As Loconet.LocoDirection)
                CType(_objWrappedClass, Loconet.PkSetSlotDirFunc).Direction = Value
            End Set
        End Property
        ''' <summary>
        ''' Read-only here, so COM clients change single entries through SetFunction instead of
        ''' assigning a whole array.
        ''' </summary>
        Public ReadOnly Property Functions() As Loconet.OnOff()
            Get
                Return CType(_objWrappedClass, Loconet.PkSetSlotDirFunc).Functions
            End Get
        End Property
        ''' <summary>
        ''' Reads the current function array, changes one entry and assigns the array back through
        ''' the library's Functions setter, so the packet processes the new value through its setter
        ''' and not only through the in-place edit of the array it returned. bytFuncIdx must lie
        ''' within that array's bounds, or the element assignment throws IndexOutOfRangeException
        ''' and the packet stays unchanged.
        ''' </summary>
        Public Sub SetFunction(ByVal bytFuncIdx As Byte, ByVal enuOnOffState As Loconet.OnOff)
            Dim objFunctions() As Loconet.OnOff
            objFunctions = CType(_objWrappedClass, Loconet.PkSetSlotDirFunc).Functions
            objFunctions(bytFuncIdx) = enuOnOffState
            CType(_objWrappedClass, Loconet.PkSetSlotDirFunc).Functions = objFunctions
        End Sub
#End Region

    End Class


    <ComClass("9452D2DD-94BB-4b65-A491-FA673B257395", "32E3630F-9ACE-4956-971C-3EA3DC27FE54", "5D26C444-9F06-4d09-8B8E-9245D55836DB")> _
    Public NotInheritable Class PkSetSlotSpeed 'Encapsulates a PkSetSlotSpeed Object, exposes through COM
        Implements IPacket

        ''' <summary>
        ''' Always holds a Loconet.PkSetSlotSpeed, which is the type the Slot and Speed casts below
        ''' depend on.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet

        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property

        Public ReadOnly Property ID() As String Implements IPacket.ID
            Get
                Return _objWrappedClass.ID.ToString
            End Get
        End Property

        Public ReadOnly Property ReqID() As String Implements IPacket.ReqID
            Get
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property

        Public ReadOnly Property OpCode() As Loconet.OpCodes Implements IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property

        Public ReadOnly Property ParmsDesc() As String Implements IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property

        Public ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                Return _objWrappedClass.Bytes
            End Get
        End Property

        Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function

        Public Function Clone() As Object Implements IPacket.Clone
            ' As in the other wrappers, hands back the library's clone without wrapping it.
            Return _objWrappedClass.Clone
        End Function

        Public Sub New()
            _objWrappedClass = New Loconet.PkSetSlotSpeed
        End Sub
        ''' <summary>
        ''' Wraps an existing library packet without copying it.
        ''' </summary>
        Friend Sub New(ByVal objPacket As Loconet.PkSetSlotSpeed)
            _objWrappedClass = objPacket
        End Sub

#Region "Overloaded Functions and Properties"
        Public Property Slot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkSetSlotSpeed).Slot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkSetSlotSpeed).Slot = Value
            End Set
        End Property
        ''' <summary>
        ''' Passes the byte through unchanged; any range check or encoding of the speed is done by
        ''' the library packet, not here.
        ''' </summary>
        Public Property Speed() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkSetSlotSpeed).Speed
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkSetSlotSpeed).Speed = Value
            End Set
        End Property
#End Region

    End Class


    <ComClass("2F541458-EB74-427d-B9C2-92F4BA165D69", "ED04A139-5FB0-4f31-BAC1-7F60D05E8B1C", "64612188-F77B-434d-930A-8B3C9848C1E4")> _
    Public NotInheritable Class PkMultiSense 'Encapsulates a PkMultiSense Object, exposes through COM
        Implements IPacket

        ''' <summary>
        ''' Always holds a Loconet.PkMultiSense, set by one of the two constructors, so the casts in
        ''' the region below succeed.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet

        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property

        Public ReadOnly Property ID() As String Implements IPacket.ID
            Get
                Return _objWrappedClass.ID.ToString
            End Get
        End Property

        Public ReadOnly Property ReqID() As String Implements IPacket.ReqID
            Get
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property

        Public ReadOnly Property OpCode() As Loconet.OpCodes Implements IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property

        Public ReadOnly Property ParmsDesc() As String Implements IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property

        Public ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                Return _objWrappedClass.Bytes
            End Get
        End Property

        Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function

        Public Function Clone() As Object Implements IPacket.Clone
            Return _objWrappedClass.Clone
        End Function

        Public Sub New()
            _objWrappedClass = New Loconet.PkMultiSense
        End Sub
        ''' <summary>
        ''' Adopts an existing packet by reference rather than building a new one.
        ''' </summary>
        Friend Sub New(ByVal objPacket As Loconet.PkMultiSense)
            _objWrappedClass = objPacket
        End Sub

#Region "Overloaded Functions and Properties"
        ''' <summary>
        ''' Bracketed because Type is a Visual Basic keyword, and it forwards to the library
        ''' property of the same name.
        ''' </summary>
        Public Property [Type]() As Loconet.MultiSenseType
            Get
                Return CType(_objWrappedClass, Loconet.PkMultiSense).Type
            End Get
            Set(ByVal Value As Loconet.MultiSenseType)
                CType(_objWrappedClass, Loconet.PkMultiSense).Type = Value
            End Set
        End Property
        ''' <summary>
        ''' Only Type and the Prog members can be written through this wrapper; the Tr and Pm values
        ''' are exposed for reading alone, as whatever the library packet reports.
        ''' </summary>
        Public ReadOnly Property TrDevAddress() As Short
            Get
                Return CType(_objWrappedClass, Loconet.PkMultiSense).TrDevAddress
            End Get
        End Property
        Public ReadOnly Property TrBlock() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkMultiSense).TrBlock
            End Get
        End Property
        Public ReadOnly Property TrDCCAddress() As Integer
            Get
                Return CType(_objWrappedClass, Loconet.PkMultiSense).TrDCCAddress
            End Get
        End Property
        ''' <summary>
        ''' Hands out the library's array as returned, so no per-element setter exists here and
        ''' nothing in this wrapper writes a changed array back.
        ''' </summary>
        Public ReadOnly Property PmAsAutoRev() As Loconet.YesNo()
            Get
                Return CType(_objWrappedClass, Loconet.PkMultiSense).PmAsAutoRev
            End Get
        End Property
        Public ReadOnly Property PmRelayIsOn() As Loconet.YesNo()
            Get
                Return CType(_objWrappedClass, Loconet.PkMultiSense).PmRelayIsOn
            End Get
        End Property
        ''' <summary>
        ''' ProgWrite, ProgAddress, ProgOpSwitch and ProgOpsState pass through to the library
        ''' packet, and each assignment goes straight to the wrapped object.
        ''' </summary>
        Public Property ProgWrite() As Boolean
            Get
                Return CType(_objWrappedClass, Loconet.PkMultiSense).ProgWrite
            End Get
            Set(ByVal Value As Boolean)
                CType(_objWrappedClass, Loconet.PkMultiSense).ProgWrite = Value
            End Set
        End Property
        Public Property ProgAddress() As Short
            Get
                Return CType(_objWrappedClass, Loconet.PkMultiSense).ProgAddress
            End Get
            Set(ByVal Value As Short)
                CType(_objWrappedClass, Loconet.PkMultiSense).ProgAddress = Value
            End Set
        End Property
        Public Property ProgOpSwitch() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkMultiSense).ProgOpSwitch
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkMultiSense).ProgOpSwitch = Value
            End Set
        End Property
        Public Property ProgOpsState() As Loconet.SwitchState
            Get
                Return CType(_objWrappedClass, Loconet.PkMultiSense).ProgOpsState
            End Get
            Set(ByVal Value As Loconet.SwitchState)
                CType(_objWrappedClass, Loconet.PkMultiSense).ProgOpsState = Value
            End Set
        End Property
#End Region

    End Class


    <ComClass("85D984D0-9AB3-4263-BD1B-4D1F9B3DF67C", "7F57FEDD-ADA2-4d56-A2A0-660E742BAFC4", "AEF60A8E-D814-4409-B2D2-8DC29C3898CD")> _
    Public NotInheritable Class PkRdWrSlotData 'Encapsulates a PkRdWrSlotData Object, exposes through COM
        Implements IPacket

        ''' <summary>
        ''' Always holds a Loconet.PkRdWrSlotData, the type the Slot and status casts below require.
        ''' </summary>
        Private _objWrappedClass As Loconet.Packet

        Friend ReadOnly Property WrappedClass() As Loconet.Packet Implements IPacket.WrappedClass
            Get
                Return _objWrappedClass
            End Get
        End Property

        Public ReadOnly Property ID() As String Implements IPacket.ID
            Get
                Return _objWrappedClass.ID.ToString
            End Get
        End Property

        Public ReadOnly Property ReqID() As String Implements IPacket.ReqID
            Get
                Return _objWrappedClass.ReqID.ToString
            End Get
        End Property

        Public ReadOnly Property OpCode() As Loconet.OpCodes Implements IPacket.OpCode
            Get
                Return _objWrappedClass.OpCode
            End Get
        End Property

        Public ReadOnly Property Description() As String Implements IPacket.Description
            Get
                Return _objWrappedClass.Description
            End Get
        End Property

        Public ReadOnly Property ParmsDesc() As String Implements IPacket.ParmsDesc
            Get
                Return _objWrappedClass.ParmsDesc
            End Get
        End Property

        Public ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
            Get
                Return _objWrappedClass.Bytes
            End Get
        End Property

        Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
            Return _objWrappedClass.BytesToString(blnInHex)
        End Function

        Public Function Clone() As Object Implements IPacket.Clone
            ' Returns the library's clone of the packet, not a new PkRdWrSlotData wrapper.
            Return _objWrappedClass.Clone
        End Function

        Public Sub New()
            _objWrappedClass = New Loconet.PkRdWrSlotData
        End Sub
        ''' <summary>
        ''' Stores the caller's packet itself, so this wrapper and the caller share one object.
        ''' </summary>
        Friend Sub New(ByVal objPacket As Loconet.PkRdWrSlotData)
            _objWrappedClass = objPacket
        End Sub

#Region "Overloaded Functions and Properties"
        ''' <summary>
        ''' Slot is the only writable packet-specific value here, and the read-only flags below
        ''' report what the library packet exposes for that slot data.
        ''' </summary>
        Public Property Slot() As Byte
            Get
                Return CType(_objWrappedClass, Loconet.PkRdWrSlotData).Slot
            End Get
            Set(ByVal Value As Byte)
                CType(_objWrappedClass, Loconet.PkRdWrSlotData).Slot = Value
            End Set
        End Property
        ''' <summary>
        ''' These four flags are read straight from the library packet on each access, and this
        ''' wrapper keeps no copy of them.
        ''' </summary>
        Public ReadOnly Property ServTrackIsBusy() As Boolean
            Get
                Return CType(_objWrappedClass, Loconet.PkRdWrSlotData).ServTrackIsBusy
            End Get
        End Property
        Public ReadOnly Property IsLoconet11() As Boolean
            Get
                Return CType(_objWrappedClass, Loconet.PkRdWrSlotData).IsLoconet11
            End Get
        End Property
        Public ReadOnly Property TrackIsPaused() As Boolean
            Get
                Return CType(_objWrappedClass, Loconet.PkRdWrSlotData).TrackIsPaused
            End Get
        End Property
        Public ReadOnly Property TrackPowerIsOn() As Boolean
            Get
                Return CType(_objWrappedClass, Loconet.PkRdWrSlotData).TrackPowerIsOn
            End Get
        End Property
#End Region

    End Class

End Namespace
