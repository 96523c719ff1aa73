''' <summary>
''' Implemented by every CCW packet wrapper. Loconet_CCW.LoconetService sends the WrappedClass of an
''' object that implements it; Friend keeps the wrapped packet from COM clients.
''' </summary>
Friend Interface IPacket
  ReadOnly Property WrappedClass() As Loconet.Packet
  ReadOnly Property ID() As String
  ReadOnly Property ReqID() As String
  ReadOnly Property OpCode() As Loconet.OpCodes
  ReadOnly Property Description() As String
  ReadOnly Property ParmsDesc() As String
  ReadOnly Property Bytes() As Byte()
  Function BytesToString(ByVal blnInHex As Boolean) As String
  Function Clone() As Object
End Interface
