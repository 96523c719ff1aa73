' Each method builds a LocoIO request for a board address, awaits TxPacket on it, then returns the
' reply found in the request's RxPacket, cast to PkLocoIO.
Imports System.Threading.Tasks
Imports System.Runtime.CompilerServices

Imports RRAutoLib.Loconet.Packet
Imports Microsoft.VisualBasic.CompilerServices

Namespace Loconet
<Serializable()> Partial Public Class PkLocoIO
    Inherits PkPeerXfer

    Public Shadows Async Function GetAddress(address As Byte, subAddress As Byte) As Task(Of PkLocoIO)
        Dim req As New PkLocoIO
        req.Address = address
        req.SubAddress = subAddress
        req.Command = CommandType.CvRead
        req.Register = 0
        Await TxPacket(req)
        ' CType returns Nothing when RxPacket is Nothing and throws InvalidCastException when the
        ' reply is another packet type.
        Return CType(req.RxPacket, PkLocoIO)
    End Function

    Public Async Function GetPortConfig(address As Byte, subAddress As Byte, port As Integer) As Task(Of PkLocoIO)
        Dim req As New PkLocoIO
        req.Address = address
        req.SubAddress = subAddress
        req.Command = CommandType.CvRead
        ' Each port takes three registers, so port 4 reads register 12; a port above 85 or below 0
        ' makes CByte throw OverflowException.
        req.Register = CByte(port * 3)
        Await TxPacket(req)
        Return CType(req.RxPacket, PkLocoIO)
    End Function

    Public Async Function GetMultiPortState(address As Byte) As Task(Of PkLocoIO)
        Dim req As New PkLocoIO
        req.Address = address
        req.Command = CommandType.MultiPortRead
        Await TxPacket(req)
        Return CType(req.RxPacket, PkLocoIO)
    End Function

End Class
End Namespace
