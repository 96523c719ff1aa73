' Exposes a Loconet set-switch packet to COM clients by wrapping an RRAutoLib.Loconet.PkSetSwitch.
' The IPacket members forward to the base Packet, and the Switch, State and Key properties cast it
' back to PkSetSwitch on each call. The wrapper holds no other state, so a caller sets these
' properties and then reads Bytes or BytesToString from the same library object.
Imports Microsoft.VisualBasic

Namespace Loconet_CCW
<ComClass("2739580E-C43B-4bfd-909D-28BBDE6C1D65", "D4354CD1-7A27-48ba-A55D-498C444A423D", _
"D03F3A78-300B-4d62-B3D5-4B502645A6E4")> _
Public NotInheritable Class PkSetSwitch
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
    ''' Returns the library's clone of the packet, not a new PkSetSwitch wrapper.
    ''' </summary>
    Public Function Clone() As Object Implements IPacket.Clone
        Return Me.WrappedClass.Clone()
    End Function

#End Region

    ''' <summary>
    ''' The public constructor lets COM clients create a set-switch packet, starting from the
    ''' library's default values.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me._objWrappedClass = New RRAutoLib.Loconet.PkSetSwitch()

    End Sub

    ''' <summary>
    ''' Wraps an existing library packet by reference, for use inside this assembly only.
    ''' </summary>
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkSetSwitch)
        Me._objWrappedClass = objPacket

    End Sub

    ''' <summary>
    ''' Exposed as Integer but narrowed to Short with CType before it is stored, so only -32768 to
    ''' 32767 fit. For example, 40000 fails in the conversion with an OverflowException under VB's
    ''' default overflow checking, and nothing reaches the packet.
    ''' </summary>
    Public Property [Switch]() As Integer
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSwitch).Switch
        End Get
        Set(ByVal Value As Integer)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSwitch).Switch = CType(Value, Short)
        End Set
    End Property
    Public Property State() As RRAutoLib.Loconet.SwitchState
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSwitch).State
        End Get
        Set(ByVal Value As RRAutoLib.Loconet.SwitchState)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSwitch).State = Value
        End Set
    End Property
    ''' <summary>
    ''' Like State, Key is passed straight to the library with no check in the wrapper.
    ''' </summary>
    Public Property Key() As RRAutoLib.Loconet.OnOff
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSwitch).Key
        End Get
        Set(ByVal Value As RRAutoLib.Loconet.OnOff)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkSetSwitch).Key = Value
        End Set

    End Property

End Class
End Namespace
