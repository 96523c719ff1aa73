Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports System

Namespace Loconet
''' <summary>An abstract class at the base of the Loconet packet hierarchy</summary>
''' 
''' <remarks>Loconet words are 8-bit (except Write Slot Data where bytes3-12 are 7bit data and bit8
''' a checksum) Bit 8 of byte 1 always set, bits 5-6 indicate the packet length, bits 0-3 opcode
''' bytes following have bit 8 always cleared.
''' Loconet checksum calculated by xoring all bytes and inverting. Last byt is the checksum and noramlly
''' xors all the bytes to 255.
''' For packets not familliar with, use class RawPacket because...
''' Low order bit first - byte two is lower order bits and byt3 the higher order bits of a 12-bit number
''' eg.
''' Locowords are transmitted low order bits first
''' To determine the length of a packet, read the byte, mask 6:5 (opcode length). If zero, read the next
''' byte and use this value for length(extra bytes are mostly for future use, or the Digitrax UP).
''' NOTE!! bit 5-6 is a byt count not word count. A word is 2 bytes. first byte is opcode, so
''' words are always represented in 2 bytes for comands minus 1.
''' Only two commands have different lengths - the write slot data and buffered long ascii message
''' which is ignored on the uP cards.
''' ie Device Class serial number req is 1 word. The response is 2 words.    
'''  
''' Xoring of all bytes gives 11111111 ( D2X11 =-1).
''' For most packets this is all you need to do to calculate the checksum byte.
''' For the few variable length packets, the checksum is placed in the last byte of the packet.
''' The few variable ones dont have any uncertanty in reading without a checksum.
''' itens with a * have an explicit checksum requirement.
''' 
''' The following table shows the op codes( reply by bit 3 of opcode set ) 
''' th = thrown c= closed ( use Direction enum )
''' ON is on OFF is off
''' Element 0 = Form name
''' Element 1 = Hex opcode value
''' Element 2 = [ Decimal Loconet Word number : Decimal Slot Number or Decimal address ]
''' The decimal Loconet Word is translated to hex a byt offset 1 byt = decimal Word * 2 -1
''' So for a set direction/func it is 161-160=2; 3*2-1=5 Decimal words  * 2 - 1= Decimal byte
''' Element 3 - Loconet message description
''' Element 4 - Example 
''' Element 5 - Packet Action Analysis 
''' Element 6 - Reverse Direction Analysis 
''' 
'''   PKT_BUSY,               0x81, 0, 0,                                        LNCMD_BUSY1,  0, , _
'''                                   Loconet detected a collision: LocoNet priority slot busy                                                                                                          
'''   PKT_GPOFF,              0x82, 0, 0,                                        LNCMD_OFF,    0, , _   
'''                                   Operations Mode:Global power off. Global power on vs off  etc also set via command station utility in Digitrax throttle software                                 
'''                                   PKT_GPOFF - to normal operation following UHLIM                                                                                                                  
'''   PKT_GPON,               0x83, 0, 0,                                        LNCMD_ON ,    0, , _   
'''                                   Operations Mode:Global power on Centrals go to previous
'''                                   PKT_GPOFF - to normal operation following UHLIM
'''   PKT_IDLE,               0x85, 0, 0,                                        LNCMD_IDLE,   0 , , _    
'''                                   Operations Mode:Emergency stop Centrals go to previous
'''                                   PKT_GPOFF - to normal operation following UHLIM                                                                                                             
'''   PKT_LOCO_SPD,           0xA0, 1, &H2,                                      LNCMD_SPD,    0, , _  
'''   PKT_LOCO_DIRF,          0xA1, 2, &H4,                                      LNCMD_DIR,    0, &H20S, &HDFS _
'''   PKT_LOCO_SND,           0xA2, 2, &H4,                                      LNCMD_FUN ,   0, , _   
'''                                           
'''   PKT_SW_ACK,             0xBD, 0, 0,                                        LNCMD_NAK,    2, , _  
''' 	                            Requsted switch function @b3/b13 modes only Output feedback   
''' 	     -  of peer transfer not used  so far unless it affects your layout
''' 	     the master sends it back it seems. Also so are Other ACKnoleges
''' 	PKT_SW_STATE,           0xBC, 0, 0,                                        LNCMD_SW_STATE, 7,, _    
''' 	                            Sensor Input Request. Accessory Input CMD_SW_STATE_REQ = &HBC. 
''' 	                            Same as PKT_SW_ACK but in response to a Request state.  
''' 	PKT_LOCO_ADR,           0xBF, 0, 0,                                        LNCMD_ADR_REQ ,   LR_LOCOADR_SWREQ,, _
''' 	                            Last command at startup to free up powered address of the begining  
''' 	                            Request loconet address for a locomotive - returns loco slot in SL_RD_DATA packet      
''' 	                            or GPF full for a duplicate address request 
''' 	PKT_SW_REQ,             0xB0, 0, 0,                                        LNCMD_SW_REQ,LR_SW1AC_OR_SW2BC,  **Closed or thrown. do not intermix.**  _
'''                                   Used primarily on peer xfers. (**** See note below) but may cause missing data on layout   **** 
'''                                   Also the SW Info on uP custom PW AIU does not work after this is used on a peer xfer    
'''      Byt 1 &7F - low address part 8 byt word 1 will set Byt 2= &B less the top edge in byts 1-4
'''         I do not set any other values here. Shift right by 7 and remove edge on Byt 1 and or with bytes 3 low 4 bits     
'''        - low is same on Byte 1 and is shifted right 7bits & or'd with low 4 bits of byt 2.   
<Serializable()> Public MustInherit Class Packet : Implements System.Runtime.Serialization.ISerializable, ICloneable

#Region " Members"

    Protected _bytaBytes() As Byte
    ''' <summary>
    ''' Each instance, clones included, gets its own Guid at construction.
    ''' </summary>
    Protected _sctID As Guid = Guid.NewGuid
    Protected _objRxPacket As Packet
    Protected _sctReqID As Guid
    Protected _objTag As Object
    Protected _blnIsEchoe As Boolean
    Protected _dblTimeStamp As Double

#End Region

#Region " Constructors"
    Protected Sub New()

    End Sub
    '-------------------------------------------------------------------------------------------------------
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Only an exact match of File or All restores anything. A combined state such as File Or
        ' Persistence falls to Case Else and leaves _bytaBytes Nothing. Tag is never restored in
        ' either branch.
        Select Case context.State
            Case StreamingContextStates.File
                ' With File only the bytes come back. ID gets a fresh Guid from the field
                ' initializer, and the reply link, echo flag and time stamp start at their
                ' defaults.
                Try
                    _bytaBytes = DirectCast(info.GetValue("Bytes", GetType(Object)), Byte())
                Catch
                    ' When no "Bytes" entry exists, GetValue throws and the bytes are read from
                    ' the "_bytaPacket" entry instead, and CtcService.CompatibilityMode is then
                    ' set. The Catch takes any exception, not only the missing-entry case.
                    _bytaBytes = DirectCast(info.GetValue("_bytaPacket", GetType(Object)), Byte())
                    CTC.CtcService.CompatibilityMode = True
                End Try
            Case StreamingContextStates.All
                _bytaBytes = DirectCast(info.GetValue("Bytes", GetType(Object)), Byte())
                _sctID = CType(info.GetValue("ID", GetType(Object)), Guid)
                _objRxPacket = DirectCast(info.GetValue("RxPacket", GetType(Object)), Packet)
                _blnIsEchoe = info.GetBoolean("IsEchoe")
                _dblTimeStamp = info.GetDouble("TimeStamp")
            Case Else
        End Select
    End Sub

    '-------------------------------------------------------------------------------------------------------
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
    Protected Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' Keys and handled states must stay in step with the deserialization constructor; any
        ' other state writes nothing.
        Select Case context.State
            Case StreamingContextStates.File
                info.AddValue("Bytes", _bytaBytes)
            Case StreamingContextStates.All
                info.AddValue("Bytes", _bytaBytes)
                info.AddValue("ID", _sctID)
                info.AddValue("RxPacket", _objRxPacket)
                info.AddValue("IsEchoe", _blnIsEchoe)
                info.AddValue("TimeStamp", _dblTimeStamp)
        End Select
    End Sub
#End Region

#Region " Properties"

    Public MustOverride ReadOnly Property OpCode As OpCodes

    Public MustOverride ReadOnly Property Description As String

    Public MustOverride ReadOnly Property ParmsDesc As String

    Public ReadOnly Property ID As Guid
        Get
            Return _sctID
        End Get
    End Property

    ''' <summary>Gets/sets a link to the reply packet for this packet</summary>
    Public Property RxPacket As Packet
        Get
            Return Me._objRxPacket
        End Get
        Friend Set(ByVal Value As Packet)
            ' Set only from within the library; links the reply matched to this packet.
            _objRxPacket = Value
        End Set
    End Property

    '''<summary>Gets the ID of the packet whose reply this packet is</summary>
    Public Property ReqID As Guid
        Get
            Return _sctReqID
        End Get
        Friend Set(ByVal Value As Guid)
            _sctReqID = Value
        End Set
    End Property

    ''' <summary>Gets/sets user's tag associated with this packet</summary>
    Public Property Tag As Object
        Get
            Return Me._objTag
        End Get
        Set(ByVal Value As Object)
            Me._objTag = Value
        End Set
    End Property

    ''' <summary>Gets/sets if packet was transmitted by this application</summary>
    Public Property IsEchoe As Boolean
        Get
            Return _blnIsEchoe
        End Get
        Friend Set(ByVal Value As Boolean)
            _blnIsEchoe = Value
        End Set
    End Property

    Public Property TimeStamp As Double
        Get
            Return _dblTimeStamp
        End Get
        Friend Set(ByVal Value As Double)
            _dblTimeStamp = Value
        End Set
    End Property

    ''' <summary>Gets the raw bytes of the packet</summary>
    Public ReadOnly Property Bytes As Byte()
        Get
            ' Returns the internal array itself, so a caller's changes alter this packet and can
            ' break its checksum.
            Return _bytaBytes
        End Get
    End Property

    Public Function BytesToString(Optional ByVal blnInHex As Boolean = True) As String
        Dim sbdBytes As New System.Text.StringBuilder
        For Each bytbyte As Byte In _bytaBytes
            ' Produces space-separated two-digit uppercase hex, e.g. "83 7C", or decimal, e.g. "131 124".
            Call sbdBytes.Append(String.Format(If(blnInHex, "{0}{1:X2}", "{0}{1}"), If(sbdBytes.Length > 0, " ", ""), bytbyte))
        Next
        Return sbdBytes.ToString
    End Function

    Friend ReadOnly Property ParityIsOK As Boolean
        Get
            ' XOR over every byte, checksum included, must give &HFF. Example: {&H83, &H7C}
            ' passes. An empty array gives 0 and fails.
            Dim bytParity As Byte = 0
            For Each bytbyte As Byte In _bytaBytes
                bytParity = bytParity Xor bytbyte
            Next
            Return bytParity = &HFFS
        End Get
    End Property

    Friend Sub SetParityByte()
        Dim bytParity As Byte = 0
        For bytLoop As Byte = 0 To _bytaBytes.Length - 2
            bytParity = bytParity Xor _bytaBytes(bytLoop)
        Next
        ' Overwrites the last byte, so call it after every other byte is final. Example: for
        ' {&H83, x} it stores Not &H83 = &H7C.
        _bytaBytes(_bytaBytes.Length - 1) = Not bytParity
    End Sub

  ''' <summary>
  ''' An overload, not an override of Object.Equals; it compares only the bytes, ignoring ID and
  ''' Tag. The length check runs first so the loop never reads past the end of either list.
  ''' </summary>
  Friend Function Equals(ByVal bytes As System.Collections.IList) As Boolean
    If Me._bytaBytes.Length <> bytes.Count Then Return False
    For bytLoop As Byte = 0 To _bytaBytes.GetUpperBound(0)
      If _bytaBytes(bytLoop) <> bytes(bytLoop) Then Return False
    Next
    Return True
  End Function

#End Region

#Region " Events"

  Friend OnTxComplete As Action

#End Region

#Region " Methods"

  Public Overridable ReadOnly Property NeedsPacketResponse As Boolean
    Get
      ' Bit 3 of the opcode marks commands that expect a reply. Example: &HBF and &HBC have it,
      ' &HA0 and &H85 do not.
      Return _bytaBytes(0) And &H8S
    End Get
  End Property
  Public Overridable Function ValidPacketResponse(ByVal objResponsePacket As Packet) As Boolean
    ' By default any packet is accepted as the reply.
    Return True
  End Function

#End Region

#Region " ICloneable"

  Public Overridable Function Clone() As Object Implements ICloneable.Clone
    ' Needs a public parameterless constructor on the concrete type. The copy gets a new ID and no
    ' reply link, echo flag or time stamp; Tag is shared by reference.
    Dim objTmpPacket As Packet = DirectCast(Activator.CreateInstance(Me.GetType), Packet)
    ' CopyTo needs the new instance's array to be at least as long as this one. The parameterless
    ' constructors of the fixed-size packets build arrays of the same length.
    Me._bytaBytes.CopyTo(objTmpPacket._bytaBytes, 0)
    objTmpPacket._objTag = Me._objTag
    Return objTmpPacket
  End Function

#End Region

End Class
End Namespace
