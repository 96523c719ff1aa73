' Reads configuration or multi-port data from a LocoIO node. Each method fills a new request
' packet, sends it with TxPacket using a default, never-canceled token, and returns the packet's
' RxPacket cast to PkLocoIO.
Option Strict On
Option Explicit On

Imports System.Threading
Imports System.Threading.Tasks

Namespace Loconet

    <Serializable>
    Partial Public Class PkLocoIO
        Inherits PkPeerXfer

        Public Overloads Async Function ReadBoardCfgByte(ByVal nodeid As NodeAddress, ByVal subaddress As Byte) As Task(Of PkLocoIO)
            Dim p As New PkLocoIO() With {.Address = nodeid, .SubAddress = subaddress, .Command = CommandType.CvRead, .Register = 0}
            Dim ctoken As CancellationToken
            Await Me.TxPacket(p, ctoken)
            Return CType(p.RxPacket, PkLocoIO)
        End Function

        Public Overloads Async Function ReadBoardCfgWord(ByVal nodeid As NodeAddress, ByVal subaddress As Byte, ByVal wordIndex As Byte) As Task(Of PkLocoIO)
            ' Each word spans three registers, so wordIndex 2 reads register 6; above 85 the
            ' product passes 255 and CByte throws OverflowException.
            Dim p As New PkLocoIO() With {.Address = nodeid, .SubAddress = subaddress, .Command = CommandType.CvRead, .Register = CByte(wordIndex * 3)}
            Dim ctoken As CancellationToken
            Await Me.TxPacket(p, ctoken)
            Return CType(p.RxPacket, PkLocoIO)
        End Function


        Public Overloads Async Function ReadMultiPortNextSequence(ByVal nodeid As NodeAddress) As Task(Of PkLocoIO)
            ' SubAddress and Register keep their default values here.
            Dim p As New PkLocoIO() With {.Address = nodeid, .Command = CommandType.MultiPortRead}
            Dim ctoken As CancellationToken
            Await Me.TxPacket(p, ctoken)
            Return CType(p.RxPacket, PkLocoIO)
        End Function


    End Class

End Namespace
