Option Explicit On 
Option Strict On

Imports RRAutoLib.Loconet

Namespace Loconet_CCW
''' <summary>
''' COM clients can create this to send it, and LoconetService also builds one around each received
''' emergency-stop packet.
''' </summary>
<ComClass(PkSetEmergStop.ClassId, PkSetEmergStop.InterfaceId, PkSetEmergStop.EventsId)> _
Public NotInheritable Class PkSetEmergStop
  Implements IPacket

#Region " COM GUIDs "
  ' These  GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "731E437F-AF8B-4b07-A8EF-B91C51A071A8"
  Public Const InterfaceId As String = "C92F16B2-C1B8-4a7b-B39C-8657DF578A96"
  Public Const EventsId As String = "22642B96-F021-40ca-B3F7-B1DA38293601"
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
      ' Returned as text, so COM clients get a plain string whatever type ID has.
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
    Return _objWrappedClass.Clone
  End Function

#End Region

#Region " Generic Methods "

  ' Default constructor.
Public Sub New()
    ' COM creation needs a public parameterless constructor. This one starts with a fresh packet
    ' that can be passed to TxPacket.
    _objWrappedClass = New Loconet.PkSetEmergStop
  End Sub

  ' Property: WrappedClass. Gets access to the Loconet class wrapped with this CCW-Safe interface.
  Friend ReadOnly Property WrappedClass() As Packet Implements IPacket.WrappedClass
    Get
      ' Friend keeps the Loconet type hidden from COM. LoconetService reads it to send the
      ' underlying packet.
      Return _objWrappedClass
    End Get
  End Property

  ' Constructs a CCW-safe wrapper class, given an existing Loconet class.
  Friend Sub New(ByVal objPacket As Loconet.PkSetEmergStop)
    ' Used when a packet arrives. The received object is shared, not copied.
    _objWrappedClass = objPacket
  End Sub

#End Region

End Class
End Namespace
