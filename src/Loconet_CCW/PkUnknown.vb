Option Explicit On 
Option Strict On

Imports RRAutoLib.Loconet

Namespace Loconet_CCW
''' <summary>
''' Receive-only wrapper. It has no public constructor, so COM clients cannot create it, and
''' instances come only from LoconetService.RxPacket.
''' </summary>
<ComClass(PkUnknown.ClassId, PkUnknown.InterfaceId, PkUnknown.EventsId)> _
Public NotInheritable Class PkUnknown
  Implements IPacket

#Region " COM GUIDs "
  ' These  GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "16C9AC30-A2DA-4a08-9DFD-23FE21138E9B"
  Public Const InterfaceId As String = "19822287-B4BB-4df9-A304-0FF0877FCFB4"
  Public Const EventsId As String = "0B8DAAA0-DB7E-4508-BB54-2AC3C7A08B19"
#End Region

#Region " Local Variables "

  ''' <summary>
  ''' Typed as the base Packet so that WrappedClass can satisfy IPacket the same way in every packet
  ''' class.
  ''' </summary>
  Private _objWrappedClass As Packet

#End Region

#Region " Construction Code "
#End Region

#Region " Local Properties and Methods "

  ' ID of this packet.
  Public ReadOnly Property ID() As String Implements IPacket.ID
    Get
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
    ' Returns the clone made by the wrapped packet, not a new PkUnknown wrapper.
    Return _objWrappedClass.Clone
  End Function

#End Region

#Region " Generic Methods "

  ' Property: WrappedClass. Gets access to the Loconet class wrapped with this CCW-Safe interface.
  Friend ReadOnly Property WrappedClass() As Packet Implements IPacket.WrappedClass
    Get
      Return _objWrappedClass
    End Get
  End Property

  ''' <summary>
  ''' Shares the received packet rather than copying it, so every property reads from that same
  ''' object.
  ''' </summary>
  Friend Sub New(ByVal objPacket As Loconet.PkUnknown)
    _objWrappedClass = objPacket
  End Sub

#End Region

End Class
End Namespace
