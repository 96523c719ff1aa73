' Exposes a Loconet input packet to COM clients by wrapping an RRAutoLib.Loconet.PkInput and
' forwarding every member to it. The wrapped packet is held as the base Packet type, so the shared
' IPacket members call it directly. The input-specific properties first cast it back to PkInput,
' and that cast holds because both constructors store a PkInput. The wrapper keeps no state of its
' own, so every read and write lands on the one library object.
Imports Microsoft.VisualBasic

Namespace Loconet_CCW
''' <summary>
''' The three GUIDs are the COM class, interface and event identifiers; changing them breaks COM
''' clients registered against the current values.
''' </summary>
<ComClass("8F54E64B-5B5F-465d-870B-7D066CB07432", "0A7856A9-57F2-4b39-97BF-DA33E05045F3", _
"7FCA0929-5948-4f13-9B1D-BCD8632B970F")> _
Public NotInheritable Class PkInput
    Implements IPacket

    ''' <summary>
    ''' Typed as the base Packet so the IPacket members need no cast; it is set once by a
    ''' constructor and never reassigned here.
    ''' </summary>
    Private _objWrappedClass As RRAutoLib.Loconet.Packet

#Region "  ComVisible False Region  "
    ''' <summary>
    ''' Friend, so code in this assembly can reach the library packet through IPacket while COM
    ''' clients never see it.
    ''' </summary>
    Friend ReadOnly Property WrappedClass() As RRAutoLib.Loconet.Packet Implements IPacket.WrappedClass
        Get
            Return Me._objWrappedClass
        End Get
    End Property
    ''' <summary>
    ''' Converted with ToString, so COM callers receive text rather than the library's own ID value;
    ''' ReqID below works the same way.
    ''' </summary>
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
    ''' Returns the library's clone of the wrapped packet, not a new PkInput wrapper, so the caller
    ''' gets an RRAutoLib object typed as Object.
    ''' </summary>
    Public Function Clone() As Object Implements IPacket.Clone
        Return Me.WrappedClass.Clone()
    End Function

#End Region

    ''' <summary>
    ''' The public parameterless constructor is what lets COM clients create the class; it starts
    ''' from a fresh library PkInput with that library's defaults.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Me._objWrappedClass = New RRAutoLib.Loconet.PkInput()

    End Sub

    ''' <summary>
    ''' Keeps the reference it is given rather than a copy, so changes made through this wrapper are
    ''' seen by every other holder of the same packet.
    ''' </summary>
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkInput)
        Me._objWrappedClass = objPacket

    End Sub

    ''' <summary>
    ''' Each setter writes straight into the library packet; the wrapper adds no range checks, so
    ''' any validation of these values happens there.
    ''' </summary>
    Public Property Address() As Short
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).Address
        End Get
        Set(ByVal Value As Short)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).Address = Value
        End Set
    End Property
    Public Property BDL16Address() As Short
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).BDL16Address
        End Get
        Set(ByVal Value As Short)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).BDL16Address = Value
        End Set
    End Property
    Public Property BDL16Port() As Byte
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).BDL16Port
        End Get
        Set(ByVal Value As Byte)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).BDL16Port = Value
        End Set
    End Property
    Public Property DS54Address() As Short
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).DS54Address
        End Get
        Set(ByVal Value As Short)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).DS54Address = Value
        End Set
    End Property
    Public Property DS54InputPair() As Byte
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).DS54InputPair
        End Get
        Set(ByVal Value As Byte)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).DS54InputPair = Value
        End Set
    End Property
    Public Property DS54InputType() As RRAutoLib.Loconet.DS54InputType
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).DS54InputType
        End Get
        Set(ByVal Value As RRAutoLib.Loconet.DS54InputType)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).DS54InputType = Value
        End Set
    End Property
    Public Property State() As RRAutoLib.Loconet.OnOff
        Get
            Return CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).State
        End Get
        Set(ByVal Value As RRAutoLib.Loconet.OnOff)
            CType(Me.WrappedClass(), RRAutoLib.Loconet.PkInput).State = Value
        End Set
    End Property


End Class
End Namespace
