' Wraps an RRAutoLib.Loconet.PkSetSlotFunc9to12 for COM clients, in the same way as the wrapper
' for the function 5 to 8 packet. The IPacket members forward to the base Packet, and Slot,
' Functions and SetFunction cast it to the specific type. Because Functions offers no setter here,
' SetFunction is the one way to change a single entry. It fetches the array, replaces one element
' and assigns the array back to the library packet.
Namespace Loconet_CCW
<ComClass("34FC0548-9283-4a94-9F24-08F946356DEB", "5EC426E1-6830-4891-A438-0AE1563497BF", _
"E129DD81-5918-4d69-B0A8-365EAAF97A21")> _
Public NotInheritable Class PkSetSlotFunc9to12
    Implements IPacket

    Private _objWrappedClass As RRAutoLib.Loconet.Packet

#Region "  ComVisible False Region  "
    Friend ReadOnly Property WrappedClass() As RRAutoLib.Loconet.Packet Implements IPacket.WrappedClass
        Get
            Return Me._objWrappedClass
        End Get
    End Property
    Public ReadOnly Property ID() As String Implements IPacket.ID
        Get
            Return Me.WrappedClass().ID.ToString
        End Get
    End Property
    Public ReadOnly Property ReqID() As String Implements IPacket.ReqID
        Get
            Return Me.WrappedClass().ReqID.ToString
        End Get
    End Property
    Public ReadOnly Property OpCode() As RRAutoLib.Loconet.OpCodes Implements IPacket.OpCode
        Get
            Return Me.WrappedClass().OpCode
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements IPacket.Description
        Get
            Return Me.WrappedClass().Description
        End Get
    End Property
    Public ReadOnly Property ParmsDesc() As String Implements IPacket.ParmsDesc
        Get
            Return Me.WrappedClass().ParmsDesc
        End Get
    End Property
    Public ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
        Get
            Return Me.WrappedClass().Bytes
        End Get
    End Property
    Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
        Return Me.WrappedClass().BytesToString(blnInHex)
    End Function
    ''' <summary>
    ''' The result is the library's own clone, not a PkSetSlotFunc9to12 wrapper.
    ''' </summary>
    Public Function Clone() As Object Implements IPacket.Clone
        Return Me.WrappedClass.Clone()
    End Function

#End Region

    ''' <summary>
    ''' Public so COM clients can create the packet; initial slot and function values come from the
    ''' library's constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me._objWrappedClass = New RRAutoLib.Loconet.PkSetSlotFunc9to12()

    End Sub

    ''' <summary>
    ''' Stores the given library packet by reference, so the wrapper and its creator share one
    ''' object.
    ''' </summary>
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkSetSlotFunc9to12)
        Me._objWrappedClass = objPacket

    End Sub

    Public Property Slot() As Byte
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSlotFunc9to12).Slot
        End Get
        Set(ByVal Value As Byte)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSlotFunc9to12).Slot = Value
        End Set
    End Property
    Public ReadOnly Property Functions() As RRAutoLib.Loconet.OnOff()
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSlotFunc9to12).Functions
        End Get
    End Property
    ''' <summary>
    ''' The index is zero-based into the array the library returns; a value beyond its last element
    ''' throws IndexOutOfRangeException and leaves the packet unchanged.
    ''' </summary>
    Public Sub SetFunction(ByVal bytFuncIdx As Byte, ByVal enuOnOffState As RRAutoLib.Loconet.OnOff)
        Dim objFunctions As RRAutoLib.Loconet.OnOff()
        objFunctions = Me.Functions
        objFunctions(bytFuncIdx) = enuOnOffState
        ' The assignment sends the altered array through the library's setter, so the update holds
        ' even if the getter returned a copy.
        CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSlotFunc9to12).Functions = objFunctions
    End Sub

End Class
End Namespace
