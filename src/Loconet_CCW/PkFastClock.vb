' Wraps the library's fast clock packet for COM clients. It forwards the common IPacket members
' and the slot and status members to the one held library packet. It adds no clock fields of its
' own, so a COM client can reach clock data only through Bytes, BytesToString and ParmsDesc.
Option Strict Off
Option Explicit On


Namespace Loconet_CCW

''' <summary>Fast clock is used to pass the time of day around between throttles.</summary>
<ComClass("2B062D42-256E-45c8-A53E-EC59916EFB7B", "6113527D-31E7-49a8-BAD3-7E3F2BC8D41C", "816AC5BE-061C-4c6c-9A62-E12F2ADAE258")>
Public NotInheritable Class PkFastClock
    Implements IPacket
    ''' <summary>
    ''' Typed as the base Packet; the constructors store either a new or a supplied library
    ''' PkFastClock here.
    ''' </summary>
    Private _objWrappedClass As RRAutoLib.Loconet.Packet

    Friend ReadOnly Property WrappedClass() As RRAutoLib.Loconet.Packet Implements IPacket.WrappedClass
        Get
            Return _objWrappedClass
        End Get
    End Property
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
            ' Returns whatever array the library packet's Bytes gives back; this wrapper neither
            ' copies nor checks it.
            Return _objWrappedClass.Bytes
        End Get
    End Property
    Public Function BytesToString(ByVal blnInHex As Boolean) As String Implements IPacket.BytesToString
        Return _objWrappedClass.BytesToString(blnInHex)
    End Function
    Public Function Clone() As Object Implements IPacket.Clone
        ' The result is the library's clone, not a new COM wrapper.
        Return _objWrappedClass.Clone
    End Function
    Public Property Slot() As Byte
        Get
            ' The held packet is cast to PkRdWrSlotData at run time, so this and the four status
            ' properties below throw InvalidCastException unless the packet is that type or
            ' derives from it.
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
        ' The public parameterless constructor lets COM create the object; it gives the wrapper
        ' its own new library packet.
        _objWrappedClass = New RRAutoLib.Loconet.PkFastClock
    End Sub
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkFastClock)
        ' Shares the given packet instead of copying it, so both references see the same changes.
        _objWrappedClass = objPacket
    End Sub


End Class
End Namespace
