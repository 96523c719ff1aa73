' Gives COM clients read-only access to a Loconet long-acknowledge packet by wrapping an
' RRAutoLib.Loconet.PkLongAck. The shared IPacket members forward to the wrapped base Packet. The
' two packet-specific properties cast it back to PkLongAck, which holds because the only
' constructor stores that type.
Imports Microsoft.VisualBasic

Namespace Loconet_CCW
<ComClass("1E6174CE-14CA-4e28-86D6-11177EE8190D", "93A4721B-0816-4cc3-91A1-1502A55723D0", _
"BA7399E8-8913-4b57-8DA7-2896E97580B2")> _
Public NotInheritable Class PkLongAck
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
    ''' Hands back the library's clone of the packet rather than a new PkLongAck wrapper.
    ''' </summary>
    Public Function Clone() As Object Implements IPacket.Clone
        Return Me.WrappedClass.Clone()
    End Function


#End Region

    ''' <summary>
    ''' The only constructor is Friend, so COM clients cannot create this class; they only obtain
    ''' instances this assembly builds around existing library packets.
    ''' </summary>
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkLongAck)
        Me._objWrappedClass = objPacket

    End Sub

    ''' <summary>
    ''' Both specific properties are read-only, so nothing here lets a caller alter the
    ''' acknowledgement.
    ''' </summary>
    Public ReadOnly Property Type() As RRAutoLib.Loconet.LongAckType
        Get
            Return CType(Me.WrappedClass, RRAutoLib.Loconet.PkLongAck).Type
        End Get
    End Property
    Public ReadOnly Property ProgOpsState() As RRAutoLib.Loconet.SwitchState
        Get
            Return CType(Me.WrappedClass, RRAutoLib.Loconet.PkLongAck).ProgOpsState

        End Get

    End Property


End Class
End Namespace
