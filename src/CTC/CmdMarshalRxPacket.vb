' Command holding a received Loconet packet. When it is executed through ICmdExecute, CtcService
' raises the Rx packet event for that packet to all handlers.
Imports RRAutoLib.Loconet

Namespace CTC
Friend NotInheritable Class CmdMarshalRxPacket
    Implements ICmdExecute

    Private _objPacket As Packet

    Friend Sub New(ByVal objPacket As Packet)

        _objPacket = objPacket

    End Sub

    Friend Sub Execute()

        ' Call all Rx packet handlers.

        CtcService.RaiseRxPacketEvent(_objPacket)

    End Sub

    Private Sub ICmdExecute_Execute() Implements ICmdExecute.Execute

        Me.Execute()

    End Sub

End Class
End Namespace
