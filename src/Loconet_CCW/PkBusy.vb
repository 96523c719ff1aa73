Option Explicit On 
Option Strict On

Imports RRAutoLib.Loconet

Namespace Loconet_CCW
''' <summary>
''' Creatable from COM for sending, and also built by LoconetService around each received busy
''' packet.
''' </summary>
<ComClass(PkBusy.ClassId, PkBusy.InterfaceId, PkBusy.EventsId)> _
Public NotInheritable Class PkBusy
  Implements IPacket

#Region " COM GUIDs "
  ' These  GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "E902F57D-09D4-4b2c-9B80-BC9FA5BDBDE4"
  Public Const InterfaceId As String = "929F0AB4-1AFD-427c-AA04-663C73A8B988"
  Public Const EventsId As String = "326642FE-F395-4172-847C-C1D0792CDEA6"
#End Region

#Region " Local Variables "

  Private _objWrappedClass As Packet

#End Region

#Region " Construction Code "
#End Region

#Region " Local Properties and Methods "

  ' ID of this packet.
  Public ReadOnly Property ID() As String Implements IPacket.ID
    Get
      ' Converted to a string, so COM clients get plain text whatever type ID has.
      Return _objWrappedClass.ID.ToString()
    End Get
  End Property

  ' ID of the packet that caused the LACK of this packet to be sent.
  Public ReadOnly Property ReqID() As String Implements IPacket.ReqID
    Get
      Return _objWrappedClass.ReqID.ToString
    End Get
  End Property

  ' OpCode of this packet.
  Public ReadOnly Property OpCode() As OpCodes Implements IPacket.OpCode
    Get
      Return _objWrappedClass.OpCode
    End Get
  End Property

  ' Read only Property: Description.
  Public ReadOnly Property Description() As String Implements IPacket.Description
    Get
      Return _objWrappedClass.Description
    End Get
  End Property

  ' Read only Property: ParmsDesc.
  Public ReadOnly Property ParmsDesc() As String Implements IPacket.ParmsDesc
    Get
      Return _objWrappedClass.ParmsDesc
    End Get
  End Property

  ' Returns the raw bytes of this packet.
  Public ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
    Get
      Return _objWrappedClass.Bytes
    End Get
  End Property

  ' Returns the bytes of this packet formatted as a string.
Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
    Return _objWrappedClass.BytesToString(blnInHex)
  End Function

  ' Creates a new object that is a copy of the current instance.
Public Function Clone() As Object Implements IPacket.Clone
    ' The result is the wrapped packet's own clone, not a PkBusy wrapper.
    Return _objWrappedClass.Clone
  End Function

#End Region

#Region " Generic Methods "

  ' Default constructor.
Public Sub New()
    ' A public parameterless constructor is required for COM creation. It wraps a new packet that
    ' TxPacket can send.
    _objWrappedClass = New Loconet.PkBusy
  End Sub

  ' Property: WrappedClass. Gets access to the Loconet class wrapped with this CCW-Safe interface.
  Friend ReadOnly Property WrappedClass() As Packet Implements IPacket.WrappedClass
    Get
      ' Friend hides the Loconet type from COM. The send methods in LoconetService transmit this
      ' object.
      Return _objWrappedClass
    End Get
  End Property

  ' Constructs a CCW-safe wrapper class, given an existing Loconet class.
Friend Sub New(ByVal objPacket As Loconet.PkBusy)
    ' Used for received packets. The wrapper shares the given object instead of copying it.
    _objWrappedClass = objPacket
  End Sub

#End Region

End Class
End Namespace
