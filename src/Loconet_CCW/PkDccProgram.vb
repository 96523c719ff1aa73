' Wraps the library's DCC programming packet for COM clients. Setters write straight into the one
' held library packet, so a client fills in fields and reads them back from the same object. The
' slot and status members cast that packet to PkRdWrSlotData, and the programming members cast it
' to the library PkDccProgram. SetDcc4DigitAddress stands apart: it ignores the held packet and
' calls the library's shared address routine through a LoconetService wrapper.
Option Strict Off
Option Explicit On

Imports RRAutoLib.Loconet

Namespace Loconet_CCW

''' <summary>
''' The three GUIDs fix the COM class, interface and event identities, in that order; changing any
''' of them breaks clients built against the old values.
''' </summary>
<ComClass("87F33E8E-B744-4ea4-B568-03DA27AA2A8C", "04F18CE3-6630-4d71-BF38-9F79819C3B15", "F233E135-3285-4bcf-93B9-406D864ED458")>
Public NotInheritable Class PkDccProgram
    Implements IPacket

    ''' <summary>
    ''' Set by whichever constructor runs; every member below reads or writes through this one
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
        ' The hex choice is passed to the library unchanged; formatting is done entirely there.
        Return _objWrappedClass.BytesToString(blnInHex)
    End Function
    Public Function Clone() As Object Implements IPacket.Clone
        ' Returns the library's clone as a plain Object, not wrapped in a new PkDccProgram.
        Return _objWrappedClass.Clone
    End Function
    Public Property Slot() As Byte
        Get
            ' A runtime CType cast that throws InvalidCastException unless the held packet is a
            ' PkRdWrSlotData or a type derived from it; ServTrackIsBusy, IsLoconet11,
            ' TrackIsPaused and TrackPowerIsOn use the same cast.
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
        ' COM can create the class only through a public parameterless constructor, so this one
        ' builds a fresh library packet for the wrapper to hold.
        _objWrappedClass = New RRAutoLib.Loconet.PkDccProgram
    End Sub
    Friend Sub New(ByVal objPacket As RRAutoLib.Loconet.PkDccProgram)
        ' Wraps a packet built elsewhere in this assembly without copying it, so later writes here
        ' change the caller's packet too.
        _objWrappedClass = objPacket
    End Sub
    Public Property ProgWrite() As Boolean
        Get
            Return CType(_objWrappedClass, Loconet.PkDccProgram).ProgWrite
        End Get
        Set(ByVal Value As Boolean)
            CType(_objWrappedClass, Loconet.PkDccProgram).ProgWrite = Value
        End Set
    End Property
    Public Property ProgMode() As RRAutoLib.Loconet.DccProgMode
        Get
            Return CType(_objWrappedClass, Loconet.PkDccProgram).ProgMode
        End Get
        Set(ByVal Value As RRAutoLib.Loconet.DccProgMode)
            CType(_objWrappedClass, Loconet.PkDccProgram).ProgMode = Value
        End Set
    End Property
    ''' <summary>
    ''' Only a getter is exposed, so COM clients can read the reply code but cannot assign it.
    ''' </summary>
    Public ReadOnly Property ReplyCode() As Byte
        Get
            Return CType(_objWrappedClass, Loconet.PkDccProgram).ReplyCode
        End Get
    End Property
    ''' <summary>
    ''' The Short is passed to the library unchanged; this wrapper applies no range check of its
    ''' own, and the same holds for CvNumber and CvValue.
    ''' </summary>
    Public Property OpAddress() As Short
        Get
            Return CType(_objWrappedClass, Loconet.PkDccProgram).OpAddress
        End Get
        Set(ByVal Value As Short)
            CType(_objWrappedClass, Loconet.PkDccProgram).OpAddress = Value
        End Set
    End Property
    Public Property CvNumber() As Short
        Get
            Return CType(_objWrappedClass, Loconet.PkDccProgram).CvNumber
        End Get
        Set(ByVal Value As Short)
            CType(_objWrappedClass, Loconet.PkDccProgram).CvNumber = Value
        End Set
    End Property
    Public Property CvValue() As Byte
        Get
            Return CType(_objWrappedClass, Loconet.PkDccProgram).CvValue
        End Get
        Set(ByVal Value As Byte)
            CType(_objWrappedClass, Loconet.PkDccProgram).CvValue = Value
        End Set
    End Property

    ''' <summary>
    ''' Does not use this instance's packet. The call passes the inner service held in the wrapper's
    ''' _objLoconetService field, Nothing as the second argument, then the address, and the mode
    ''' last, so the argument order differs from this method's parameter order.
    ''' </summary>
    Public Sub SetDcc4DigitAddress(objLoconetService As LoconetService, enuProgMode As DccProgMode, srtAddress As Short)
        Call RRAutoLib.Loconet.PkDccProgram.ProgramAddress(objLoconetService._objLoconetService, Nothing, srtAddress, enuProgMode)
    End Sub

End Class
End Namespace
