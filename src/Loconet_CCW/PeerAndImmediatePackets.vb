' Exposes four LocoNet packet types to COM clients as thin wrappers around the matching
' RRAutoLib.Loconet packet objects. Each wrapper keeps one library packet in a private field and
' forwards the shared IPacket members to it unchanged. For its type-specific fields, each wrapper
' casts that packet back to its concrete type and reads or writes through it. The public
' parameterless constructor creates a fresh library packet. The Friend constructor wraps an
' existing one, so code in this assembly can hand library packets to COM callers. WrappedClass
' lets the rest of the assembly reach the underlying packet.
Option Strict On
Option Explicit On 

Imports System.Media
Imports System.ComponentModel.Design
Imports System.Runtime.InteropServices

#Region "CCW compatibility classes"
Namespace Loconet_CCW
''' <summary>
''' The three GUIDs fix the COM class, interface and event identities, so changing any of them
''' breaks clients already built against the registered class.
''' </summary>
<ComClass("97738072-3EB2-4003-BCA8-AA3B2E922D31", "C9A6BAAC-6FC3-46ff-82C4-54DAE43FAAD8", "304188AE-1575-4a91-AFEB-51B68AD4064B")> _
<Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1709")> _
Public NotInheritable Class PkPeerXfer

    Implements IPacket
    ''' <summary>
    ''' Typed as the base Packet so the IPacket members need no cast. It only ever holds a
    ''' PkPeerXfer, because both constructors assign nothing else.
    ''' </summary>
    Private _objWrappedClass As RRAutoLib.Loconet.Packet

    ''' <summary>
    ''' Friend, so code inside this assembly can reach the library packet, while COM clients, which
    ''' see only public members, cannot.
    ''' </summary>
    Friend ReadOnly Property WrappedClass() As RRAutoLib.Loconet.Packet Implements IPacket.WrappedClass
        Get
            Return _objWrappedClass
        End Get
    End Property

#Region "IPacket implementation"
    Public ReadOnly Property ID() As String Implements IPacket.ID
        Get
            ' ID and ReqID pass through ToString so COM clients always get a string, whatever the
            ' library's own type for them.
            Return _objWrappedClass.ID.ToString
        End Get
    End Property

    Public ReadOnly Property ReqID() As String Implements IPacket.ReqID
        Get
            Return _objWrappedClass.ReqID.ToString
        End Get
    End Property

    Public ReadOnly Property OpCode() As RRAutoLib.Loconet.OpCodes Implements IPacket.OpCode
        Get
            Return _objWrappedClass.OpCode
        End Get
    End Property

    ''' <summary>
    ''' Description and ParmsDesc are read from the library packet on every call; nothing is cached
    ''' here.
    ''' </summary>
    Public ReadOnly Property Description() As String Implements IPacket.Description
        Get
            Return _objWrappedClass.Description
        End Get
    End Property

    Public ReadOnly Property ParmsDesc() As String Implements IPacket.ParmsDesc
        Get
            Return _objWrappedClass.ParmsDesc
        End Get
    End Property

    Public ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
        Get
            ' Passed through without copying at this level.
            Return _objWrappedClass.Bytes
        End Get
    End Property

    Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
        Return _objWrappedClass.BytesToString(blnInHex)
    End Function

    ''' <summary>
    ''' Returns whatever the wrapped packet's Clone produces, not a new wrapper of this class.
    ''' </summary>
    Public Function Clone() As Object Implements IPacket.Clone
        Return _objWrappedClass.Clone
    End Function
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Creates a new library packet so that a plain COM create yields a usable object.
    ''' </summary>
    Public Sub New()
        _objWrappedClass = New RRAutoLib.Loconet.PkPeerXfer
    End Sub
    ''' <summary>
    ''' Stores the given packet by reference instead of copying it. Changes made through this
    ''' wrapper or through the library object therefore show up in both.
    ''' </summary>
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkPeerXfer)
        _objWrappedClass = objPacket
    End Sub
#End Region

    ''' <summary>
    ''' Each typed property casts the field back to PkPeerXfer. The cast cannot fail, because the
    ''' constructors store only that type.
    ''' </summary>
    Public Property SourceID() As Byte
        Get
            Return CType(_objWrappedClass, RRAutoLib.Loconet.PkPeerXfer).SourceID
        End Get
        Set(ByVal Value As Byte)
            CType(_objWrappedClass, RRAutoLib.Loconet.PkPeerXfer).SourceID = Value
        End Set
    End Property

    Public Property TargetLowAdr() As Byte
        Get
            Return CType(_objWrappedClass, RRAutoLib.Loconet.PkPeerXfer).TargetLowAdr
        End Get
        Set(ByVal Value As Byte)
            CType(_objWrappedClass, RRAutoLib.Loconet.PkPeerXfer).TargetLowAdr = Value
        End Set
    End Property

    Public Property TargetHighAdr() As Byte
        Get
            Return CType(_objWrappedClass, RRAutoLib.Loconet.PkPeerXfer).TargetHighAdr
        End Get
        Set(ByVal Value As Byte)
            CType(_objWrappedClass, RRAutoLib.Loconet.PkPeerXfer).TargetHighAdr = Value
        End Set
    End Property

    ''' <summary>
    ''' No range check is done here. bytIdx goes straight to the library type's default indexer for
    ''' both reading and writing.
    ''' </summary>
    Public Property Data(ByVal bytIdx As Byte) As Byte
        Get
            Return CType(_objWrappedClass, RRAutoLib.Loconet.PkPeerXfer)(bytIdx)
        End Get
        Set(ByVal Value As Byte)
            CType(_objWrappedClass, RRAutoLib.Loconet.PkPeerXfer)(bytIdx) = Value
        End Set
    End Property

End Class

''' <summary>
''' Same wrapping scheme as PkPeerXfer, with its own fixed COM identities. Here the field only ever
''' holds a PkFind.
''' </summary>
<ComClass("669033FC-8B9C-48f2-A9F7-07A98D7F36FF", "6A3A1260-7E84-4c71-ADEA-502B46F9163E", "453D5EF9-90CE-40c2-84FE-0D855A73C30B")> _
<Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1709")> _
Public NotInheritable Class PkFind
    Implements IPacket
    Private _objWrappedClass As RRAutoLib.Loconet.Packet

    Friend ReadOnly Property WrappedClass() As RRAutoLib.Loconet.Packet Implements IPacket.WrappedClass
        Get
            Return _objWrappedClass
        End Get
    End Property

#Region "IPacket implementation"
    Public ReadOnly Property ID() As String Implements IPacket.ID
        Get
            Return _objWrappedClass.ID.ToString
        End Get
    End Property

    Public ReadOnly Property ReqID() As String Implements IPacket.ReqID
        Get
            Return _objWrappedClass.ReqID.ToString
        End Get
    End Property

    Public ReadOnly Property OpCode() As RRAutoLib.Loconet.OpCodes Implements IPacket.OpCode
        Get
            Return _objWrappedClass.OpCode
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IPacket.Description
        Get
            Return _objWrappedClass.Description
        End Get
    End Property

    Public ReadOnly Property ParmsDesc() As String Implements IPacket.ParmsDesc
        Get
            Return _objWrappedClass.ParmsDesc
        End Get
    End Property

    Public ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
        Get
            Return _objWrappedClass.Bytes
        End Get
    End Property

    Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
        Return _objWrappedClass.BytesToString(blnInHex)
    End Function

    Public Function Clone() As Object Implements IPacket.Clone
        Return _objWrappedClass.Clone
    End Function
#End Region

#Region "Constructors"
    Public Sub New()
        _objWrappedClass = New RRAutoLib.Loconet.PkFind
    End Sub
    ''' <summary>
    ''' Shares the caller's PkFind rather than copying it, so later changes to either object are
    ''' seen through both.
    ''' </summary>
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkFind)
        _objWrappedClass = objPacket
    End Sub
#End Region

    ''' <summary>
    ''' Reads and writes the flag directly on the shared library packet, so the change is visible to
    ''' any other holder of that packet.
    ''' </summary>
    Public Property IsRequest() As Boolean
        Get
            Return CType(_objWrappedClass, RRAutoLib.Loconet.PkFind).IsRequest
        End Get
        Set(ByVal Value As Boolean)
            CType(_objWrappedClass, RRAutoLib.Loconet.PkFind).IsRequest = Value
        End Set
    End Property

End Class

''' <summary>
''' Same wrapping scheme again; both constructors store only a PkSecurityElem, which is what the
''' Address casts rely on.
''' </summary>
<ComClass("2A309359-8EA3-4810-9EA5-AA82275F300B", "C660817C-12DC-4d43-90A0-63E6E89CB428", "284F93BB-C567-4c66-A2D5-75A96863DAA6")> _
<Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1709")> _
Public NotInheritable Class PkSecurityElem
    Implements IPacket
    Private _objWrappedClass As RRAutoLib.Loconet.Packet


    Friend ReadOnly Property WrappedClass() As RRAutoLib.Loconet.Packet Implements IPacket.WrappedClass
        Get
            Return _objWrappedClass
        End Get
    End Property

#Region "IPacket implementation"
    Public ReadOnly Property ID() As String Implements IPacket.ID
        Get
            Return _objWrappedClass.ID.ToString
        End Get
    End Property

    Public ReadOnly Property ReqID() As String Implements IPacket.ReqID
        Get
            Return _objWrappedClass.ReqID.ToString
        End Get
    End Property

    Public ReadOnly Property OpCode() As RRAutoLib.Loconet.OpCodes Implements IPacket.OpCode
        Get
            Return _objWrappedClass.OpCode
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IPacket.Description
        Get
            Return _objWrappedClass.Description
        End Get
    End Property

    Public ReadOnly Property ParmsDesc() As String Implements IPacket.ParmsDesc
        Get
            Return _objWrappedClass.ParmsDesc
        End Get
    End Property

    Public ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
        Get
            Return _objWrappedClass.Bytes
        End Get
    End Property

    Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
        Return _objWrappedClass.BytesToString(blnInHex)
    End Function

    Public Function Clone() As Object Implements IPacket.Clone
        Return _objWrappedClass.Clone
    End Function
#End Region

#Region "Constructors"
    Public Sub New()
        _objWrappedClass = New RRAutoLib.Loconet.PkSecurityElem
    End Sub
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkSecurityElem)
        _objWrappedClass = objPacket
    End Sub
#End Region

    ''' <summary>
    ''' Addresses cross COM as Short and are converted each way with CShort and CUShort. Only values
    ''' 0 through 32767 therefore map unchanged in both directions.
    ''' </summary>
    Public Property Address() As Short
        Get
            Return CShort(CType(_objWrappedClass, RRAutoLib.Loconet.PkSecurityElem).Address)
        End Get
        Set(ByVal Value As Short)
            CType(_objWrappedClass, RRAutoLib.Loconet.PkSecurityElem).Address = CUShort(Value)
        End Set
    End Property

End Class

''' <summary>
''' Same wrapping scheme, for the immediate packet. It adds a byte count, a repeat count and indexed
''' immediate bytes on top of the IPacket members.
''' </summary>
<ComClass("AF22CC62-40B4-42fa-AABD-CCCF42575AA4", "28755605-3810-4b75-BD7F-EB3DBA891EA8", "79E8534D-5521-4261-9AC9-C8CD10E73864")> _
<Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Naming", "CA1709")> _
Public NotInheritable Class PkImmediate
    Implements IPacket
    Private _objWrappedClass As RRAutoLib.Loconet.Packet


    Friend ReadOnly Property WrappedClass() As RRAutoLib.Loconet.Packet Implements IPacket.WrappedClass
        Get
            Return _objWrappedClass
        End Get
    End Property

#Region "IPacket implementation"
    Public ReadOnly Property ID() As String Implements IPacket.ID
        Get
            Return _objWrappedClass.ID.ToString
        End Get
    End Property

    Public ReadOnly Property ReqID() As String Implements IPacket.ReqID
        Get
            Return _objWrappedClass.ReqID.ToString
        End Get
    End Property

    Public ReadOnly Property OpCode() As RRAutoLib.Loconet.OpCodes Implements IPacket.OpCode
        Get
            Return _objWrappedClass.OpCode
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IPacket.Description
        Get
            Return _objWrappedClass.Description
        End Get
    End Property

    Public ReadOnly Property ParmsDesc() As String Implements IPacket.ParmsDesc
        Get
            Return _objWrappedClass.ParmsDesc
        End Get
    End Property

    Public ReadOnly Property Bytes() As Byte() Implements IPacket.Bytes
        Get
            Return _objWrappedClass.Bytes
        End Get
    End Property

    Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
        Return _objWrappedClass.BytesToString(blnInHex)
    End Function

    Public Function Clone() As Object Implements IPacket.Clone
        Return _objWrappedClass.Clone
    End Function
#End Region

#Region "Constructors"
    Public Sub New()
        _objWrappedClass = New RRAutoLib.Loconet.PkImmediate
    End Sub
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkImmediate)
        _objWrappedClass = objPacket
    End Sub
#End Region

    ''' <summary>
    ''' Stored as given; nothing here ties ByteCount to how many ImBytes entries have been set.
    ''' </summary>
    Public Property ByteCount() As Byte
        Get
            Return CType(_objWrappedClass, RRAutoLib.Loconet.PkImmediate).ByteCount
        End Get
        Set(ByVal Value As Byte)
            CType(_objWrappedClass, RRAutoLib.Loconet.PkImmediate).ByteCount = Value
        End Set
    End Property

    Public Property RepeatCount() As Byte
        Get
            Return CType(_objWrappedClass, RRAutoLib.Loconet.PkImmediate).RepeatCount
        End Get
        Set(ByVal Value As Byte)
            CType(_objWrappedClass, RRAutoLib.Loconet.PkImmediate).RepeatCount = Value
        End Set
    End Property

    ''' <summary>
    ''' bytImBytNum is handed unchecked to the library packet's default indexer, which decides what
    ''' an out-of-range number does.
    ''' </summary>
    Public Property ImBytes(ByVal bytImBytNum As Byte) As Byte
        Get
            Return CType(_objWrappedClass, RRAutoLib.Loconet.PkImmediate)(bytImBytNum)
        End Get
        Set(ByVal Value As Byte)
            CType(_objWrappedClass, RRAutoLib.Loconet.PkImmediate)(bytImBytNum) = Value
        End Set
    End Property

End Class

End Namespace
#End Region
