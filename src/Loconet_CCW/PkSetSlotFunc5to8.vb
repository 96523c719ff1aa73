' Wraps an RRAutoLib.Loconet.PkSetSlotFunc5to8 so COM clients can build or inspect a packet that
' sets a slot's functions. The IPacket members forward to the base Packet, while Slot and
' Functions cast it to the specific type first. Functions is read-only here, so a single function
' is changed through SetFunction. SetFunction reads the whole array, alters one entry and writes
' the array back through the library's setter.
Namespace Loconet_CCW
<ComClass("DB2881B9-04B7-4776-B68B-27BCA1359F34", "283DC522-284A-4a45-8481-90E3F12671A4", _
"DA614308-4B67-4bc5-9709-8DC71DEEF155")> _
Public NotInheritable Class PkSetSlotFunc5to8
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
    ''' Returns the library's clone, typed as Object, not a new wrapper of this class.
    ''' </summary>
    Public Function Clone() As Object Implements IPacket.Clone
        Return Me.WrappedClass.Clone()
    End Function

#End Region

    ''' <summary>
    ''' COM clients create the packet through this constructor; slot and function values start at
    ''' whatever the library's constructor sets.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me._objWrappedClass = New RRAutoLib.Loconet.PkSetSlotFunc5to8()

    End Sub

    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkSetSlotFunc5to8)
        Me._objWrappedClass = objPacket

    End Sub

    Public Property Slot() As Byte
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSlotFunc5to8).Slot
        End Get
        Set(ByVal Value As Byte)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSlotFunc5to8).Slot = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-only at this level; COM callers change entries through SetFunction so that each change
    ''' passes through the library's setter.
    ''' </summary>
    Public ReadOnly Property Functions() As RRAutoLib.Loconet.OnOff()
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSlotFunc5to8).Functions
        End Get
    End Property
    ''' <summary>
    ''' bytFuncIdx is a zero-based index into the Functions array; an index past its end raises
    ''' IndexOutOfRangeException before anything is written back.
    ''' </summary>
    Public Sub SetFunction(ByVal bytFuncIdx As Byte, ByVal enuOnOffState As RRAutoLib.Loconet.OnOff)
        Dim objFunctions As RRAutoLib.Loconet.OnOff()
        objFunctions = Me.Functions()
        objFunctions(bytFuncIdx) = enuOnOffState
        ' Writing the array back routes the change through the library's setter, whether or not
        ' the getter handed out the packet's own array.
        CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSlotFunc5to8).Functions = objFunctions
    End Sub

End Class
End Namespace
