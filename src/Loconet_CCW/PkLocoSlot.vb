' Wraps the library's locomotive slot packet so COM clients can read and set a slot's address,
' speed, direction, functions, activity, consist, speed steps and throttle ID. Each property casts
' the one held packet, to PkRdWrSlotData for the slot and status members or to the library
' PkLocoSlot for the locomotive fields, and forwards the read or write. Nothing is cached, so a
' value set here is visible at once through Bytes, ParmsDesc or any other wrapper sharing the same
' packet.
Option Strict Off
Option Explicit On

Imports RRAutoLib.Loconet

Namespace Loconet_CCW

''' <summary>
''' The GUIDs give the COM class, interface and event identities in that order; registered clients
''' depend on them staying fixed.
''' </summary>
<ComClass("C1622291-394B-4f88-BBDE-0AE94B0DA2EB", "94DC9C6C-1159-4fc7-94D6-5642BD643A60", "93C6387E-C3A7-40d3-B542-C1D1D4B1AF5A")>
Public NotInheritable Class PkLocoSlot
    Implements IPacket
    ''' <summary>
    ''' Set once by a constructor; all members read and write the library packet through this
    ''' reference.
    ''' </summary>
    Private _objWrappedClass As RRAutoLib.Loconet.Packet

    Friend ReadOnly Property WrappedClass() As RRAutoLib.Loconet.Packet Implements IPacket.WrappedClass
        Get
            Return _objWrappedClass
        End Get
    End Property
    Public ReadOnly Property ID() As String Implements IPacket.ID
        Get
            ' ToString converts the library ID into text so COM clients get a String.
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
        ' Hands back the library's clone as an Object, not a PkLocoSlot wrapper.
        Return _objWrappedClass.Clone
    End Function
    Public Property Slot() As Byte
        Get
            ' CType is checked at run time and throws InvalidCastException if the held packet is
            ' not a PkRdWrSlotData or derived from it; the status properties that follow use the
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
        ' Required for COM creation; the wrapper starts with its own fresh library PkLocoSlot.
        _objWrappedClass = New RRAutoLib.Loconet.PkLocoSlot
    End Sub
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkLocoSlot)
        ' Wraps an existing packet from this assembly by reference, so edits here change that
        ' packet.
        _objWrappedClass = objPacket
    End Sub
    ''' <summary>
    ''' Short is passed to the library as is; this wrapper adds no range check.
    ''' </summary>
    Public Property Address() As Short
        Get
            Return CType(_objWrappedClass, Loconet.PkLocoSlot).Address
        End Get
        Set(ByVal Value As Short)
            CType(_objWrappedClass, Loconet.PkLocoSlot).Address = Value
        End Set
    End Property
    ''' <summary>
    ''' The raw Byte goes to the library unchanged; how it relates to SpeedSteps is handled there,
    ''' not here.
    ''' </summary>
    Public Property Speed() As Byte
        Get
            Return CType(_objWrappedClass, Loconet.PkLocoSlot).Speed
        End Get
        Set(ByVal Value As Byte)
            CType(_objWrappedClass, Loconet.PkLocoSlot).Speed = Value
        End Set
    End Property
    Public Property Direction() As Loconet.LocoDirection
        Get
            Return CType(_objWrappedClass, Loconet.PkLocoSlot).Direction
        End Get
        Set(ByVal Value As Loconet.LocoDirection)
            CType(_objWrappedClass, Loconet.PkLocoSlot).Direction = Value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the library's array and the setter passes the caller's array straight in,
    ''' so array length and element order are whatever the library expects.
    ''' </summary>
    Public Property Functions0to4() As Loconet.OnOff()
        Get
            Return CType(_objWrappedClass, Loconet.PkLocoSlot).Functions0to4
        End Get
        Set(ByVal Value As Loconet.OnOff())
            CType(_objWrappedClass, Loconet.PkLocoSlot).Functions0to4 = Value
        End Set
    End Property
    ''' <summary>
    ''' Works the same way as Functions0to4 for the second group of functions: the arrays pass
    ''' through without copying or checks.
    ''' </summary>
    Public Property Functions5to8() As Loconet.OnOff()
        Get
            Return CType(_objWrappedClass, Loconet.PkLocoSlot).Functions5to8
        End Get
        Set(ByVal Value As Loconet.OnOff())
            CType(_objWrappedClass, Loconet.PkLocoSlot).Functions5to8 = Value
        End Set
    End Property
    ''' <summary>
    ''' Activity, ConsistType and SpeedSteps all take library enum types, and each is forwarded
    ''' unchanged in both directions.
    ''' </summary>
    Public Property Activity() As Loconet.SlotActivity
        Get
            Return CType(_objWrappedClass, Loconet.PkLocoSlot).Activity
        End Get
        Set(ByVal Value As Loconet.SlotActivity)
            CType(_objWrappedClass, Loconet.PkLocoSlot).Activity = Value
        End Set
    End Property
    Public Property ConsistType() As Loconet.ConsistType
        Get
            Return CType(_objWrappedClass, Loconet.PkLocoSlot).ConsistType
        End Get
        Set(ByVal Value As Loconet.ConsistType)
            CType(_objWrappedClass, Loconet.PkLocoSlot).ConsistType = Value
        End Set
    End Property
    Public Property SpeedSteps() As Loconet.SpeedSteps
        Get
            Return CType(_objWrappedClass, Loconet.PkLocoSlot).SpeedSteps
        End Get
        Set(ByVal Value As Loconet.SpeedSteps)
            CType(_objWrappedClass, Loconet.PkLocoSlot).SpeedSteps = Value
        End Set
    End Property
    ''' <summary>
    ''' Short is forwarded unchanged in both directions, with no range check in this wrapper.
    ''' </summary>
    Public Property ThrottleID() As Short
        Get
            Return CType(_objWrappedClass, Loconet.PkLocoSlot).ThrottleID
        End Get
        Set(ByVal Value As Short)
            CType(_objWrappedClass, Loconet.PkLocoSlot).ThrottleID = Value
        End Set
    End Property
End Class
End Namespace
