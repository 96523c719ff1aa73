Option Explicit On 
Option Strict On

Imports RRAutoLib.Loconet

Namespace Loconet_CCW
''' <summary>
''' Creatable from COM for sending, and also built by LoconetService around each received power-on
''' packet.
''' </summary>
<ComClass(PkSetPowerOn.ClassId, PkSetPowerOn.InterfaceId, PkSetPowerOn.EventsId)> _
Public NotInheritable Class PkSetPowerOn
  Implements IPacket

#Region " COM GUIDs "
  ' These  GUIDs provide the COM identity for this class 
  ' and its COM interfaces. If you change them, existing 
  ' clients will no longer be able to access the class.
  Public Const ClassId As String = "A02B34FD-7271-4e7c-82E5-0891B05AD829"
  Public Const InterfaceId As String = "CA402120-FF58-40ba-ADBB-ADE1997FD7AC"
  Public Const EventsId As String = "860E1725-F1E4-44a8-BF4F-205CA8FA09AD"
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
      ' Returned as a string, so the COM client sees plain text whatever the type of ID.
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
    ' The public parameterless constructor is what lets COM create this class. It wraps a new
    ' packet ready for TxPacket.
    _objWrappedClass = New Loconet.PkSetPowerOn
  End Sub

  ' Property: WrappedClass. Gets access to the Loconet class wrapped with this CCW-Safe interface.
  Friend ReadOnly Property WrappedClass() As Packet Implements IPacket.WrappedClass
    Get
      ' Friend so that COM never sees the Loconet type. TxPacket and TxPriorityPacket send this
      ' object.
      Return _objWrappedClass
    End Get
  End Property

  ' Constructs a CCW-safe wrapper class, given an existing Loconet class.
Friend Sub New(ByVal objPacket As Loconet.PkSetPowerOn)
    ' Called by LoconetService for a received packet. It keeps that same object rather than a
    ' copy.
    _objWrappedClass = objPacket
  End Sub

#End Region

End Class
End Namespace
