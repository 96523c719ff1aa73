' Gives COM clients read-only access to a Loconet switch-input packet by wrapping an
' RRAutoLib.Loconet.PkSwitchInput. The IPacket members forward to the wrapped base Packet. The
' five specific properties cast it back to PkSwitchInput, which holds because the only constructor
' stores that type. No member writes to the packet, so a COM client can only inspect what it was
' given.
Imports Microsoft.VisualBasic

Namespace Loconet_CCW
<ComClass("3ECD5F64-D48F-4689-B05E-1DF71C775260", "D5313E08-0890-4883-BD0B-8DC198F0C980", _
"9A062563-176B-4779-8685-B83102F382E0")> _
Public NotInheritable Class PkSwitchInput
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
    ''' Yields the library's clone as Object, not a new PkSwitchInput wrapper.
    ''' </summary>
    Public Function Clone() As Object Implements IPacket.Clone
        Return Me.WrappedClass.Clone()
    End Function


#End Region

    ''' <summary>
    ''' Friend only, with no public parameterless constructor, so COM clients cannot create this
    ''' class and only receive instances this assembly wraps around library packets.
    ''' </summary>
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkSwitchInput)
        Me._objWrappedClass = objPacket
    End Sub

    ''' <summary>
    ''' Every specific property has a getter only and reads its value from the wrapped packet on
    ''' each call, so no value is cached in the wrapper.
    ''' </summary>
    Public ReadOnly Property Type() As RRAutoLib.Loconet.SwitchInputType
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSwitchInput).Type
        End Get
    End Property
    Public ReadOnly Property DS54Address() As Short
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSwitchInput).DS54Address
        End Get
    End Property
    Public ReadOnly Property DS54InputPair() As Byte
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSwitchInput).DS54InputPair
        End Get
    End Property
    Public ReadOnly Property DS54InputType() As RRAutoLib.Loconet.DS54InputType
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSwitchInput).DS54InputType
        End Get
    End Property
    Public ReadOnly Property State() As RRAutoLib.Loconet.OnOff
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSwitchInput).State
        End Get
    End Property

End Class
End Namespace
