' Exposes a command station OPS report packet to COM clients by holding one library packet and
' forwarding every member to it. The IPacket members read the held packet through the base Packet
' type, the slot and status members cast it to PkRdWrSlotData, and CommandStationOps casts it to
' the library PkComStatOps. One of the two constructors must run first so the field is set.
' Nothing is cached in the wrapper, so every read and write goes straight to the shared packet.
Option Strict Off
Option Explicit On

Imports RRAutoLib.Loconet

Namespace Loconet_CCW

''' <summary>Command station special OPS report.</summary>
<ComClass("C2C722E2-8E73-409e-BFEB-599CDF4058CF", "FA24C90D-0127-40f3-9748-ED3DE498E2A1", "086DD98B-3047-454d-903E-745BAD223AAF")>
Public NotInheritable Class PkComStatOps
    Implements IPacket

    ''' <summary>
    ''' The wrapper's only state. It is typed as the base Packet so the IPacket members need no
    ''' cast, while type-specific members cast it to the type they need.
    ''' </summary>
    Private _objWrappedClass As RRAutoLib.Loconet.Packet

    Friend ReadOnly Property WrappedClass() As RRAutoLib.Loconet.Packet Implements IPacket.WrappedClass
        Get
            Return _objWrappedClass
        End Get
    End Property
    Public ReadOnly Property ID() As String Implements IPacket.ID
        Get
            ' The library ID is converted with ToString, so COM clients receive a String rather
            ' than the library's ID type; ReqID below does the same.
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
        ' Returns the clone the library packet produces, not a new COM wrapper around it.
        Return _objWrappedClass.Clone
    End Function
    Public Property Slot() As Byte
        Get
            ' CType is a runtime cast, so it throws InvalidCastException unless the held packet is
            ' a PkRdWrSlotData or derives from it; the four status properties below depend on the
            ' same cast.
            Return CType(_objWrappedClass, Loconet.PkRdWrSlotData).Slot
        End Get
        Set(ByVal Value As Byte)
            CType(_objWrappedClass, Loconet.PkRdWrSlotData).Slot = Value
        End Set
    End Property

    Public ReadOnly Property ServTrackIsBusy() As Boolean
        Get
            Return CType(_objWrappedClass, Loconet.PkRdWrSlotData).ServTrackIsBusy
        End Get
    End Property

    Public ReadOnly Property IsLoconet11() As Boolean
        Get
            Return CType(_objWrappedClass, Loconet.PkRdWrSlotData).IsLoconet11
        End Get
    End Property

    Public ReadOnly Property TrackIsPaused() As Boolean
        Get
            Return CType(_objWrappedClass, Loconet.PkRdWrSlotData).TrackIsPaused
        End Get
    End Property

    Public ReadOnly Property TrackPowerIsOn() As Boolean
        Get
            Return CType(_objWrappedClass, Loconet.PkRdWrSlotData).TrackPowerIsOn
        End Get
    End Property


    Public Sub New()
        _objWrappedClass = New RRAutoLib.Loconet.PkComStatOps 'this is necessary for CCW to call
    End Sub
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkComStatOps)
        ' Lets code in this assembly wrap a packet the library already built; the wrapper and the
        ' caller then share that one object, so a change made through either is seen by both.
        _objWrappedClass = objPacket
    End Sub
    Public Property CommandStationOps() As Loconet.SwitchState()
        Get
            ' The array comes directly from the library packet, and the setter hands the caller's
            ' array to the library setter unchanged.
            Return CType(_objWrappedClass, Loconet.PkComStatOps).CommandStationOps
        End Get
        Set(ByVal Value As Loconet.SwitchState())
            CType(_objWrappedClass, Loconet.PkComStatOps).CommandStationOps = Value
        End Set
    End Property
End Class
End Namespace
