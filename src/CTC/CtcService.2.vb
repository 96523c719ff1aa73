' Partial CtcService helpers for shutting down and starting up the railroad link over LocoNet. One
' helper unbinds every engine's slot and stops every sequence. Another sends the stored packets
' for the current state of each turnout track, signal and accessory. A third sends a fixed series
' of switch packets to query sensors. All three work on the class's shared collections and send
' through the shared _objLoconetService, awaiting each call in turn.
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Threading
Imports Agent = RRAutoLib.Loconet.CommandStationSlotManagementAgent


Namespace CTC
''' <summary>
''' This class is a wrapper around the railroad.
''' </summary>
''' <remarks>
''' </remarks>
Partial Public NotInheritable Class CtcService

#Region "Constants"
#End Region

#Region "Events"
#End Region

#Region "Structures"
#End Region

#Region "Classes"
#End Region

#Region "Variables"
#End Region

#Region "Properties"
#End Region

#Region "Constructor & Destructor"
#End Region

#Region "Private Methods"

    Private Shared Async Function ReleaseEnginesAndStopSequences() As Task
        'Release the Engines under control of the IPO.
        For Each Eng As Engine In Engines
            ' Unbinds are awaited one at a time, so each engine's slot release finishes before the
            ' next engine starts.
            Await Eng.UnbindSlot(False)
        Next

        'Stop all of the sequences that may be running
        For Each Seq As Sequence In Sequences
            Seq.Stop()
        Next
    End Function

    Private Shared Async Function BroadcastInitialState() As Task
        For Each Trk As Track In Tracks
            If Trk.IsTurnout = True Then
                ' Items whose state list is pending are reported as errors and skipped rather than
                ' broadcast, and the loop goes on with the remaining items.
                If Trk.States._enuDisposition = PkStatesList.StateDisposition.Pending Then
                    PostMessage(MessageCat.Error, String.Format("Could not broadcast the state for [{0}] because it is in a pending disposition.", Trk.ToString))
                Else
                    ' Every packet stored for the current state index is sent in list order. A
                    ' clone is passed to TxPacket, not the stored packet itself.
                    For Each objPacket As Loconet.Packet In Trk.States(Trk.States._bytCurrentState)
                        ' CancellationToken.None means a send cannot be cancelled from here. A
                        ' failing send ends the whole broadcast.
                        Await _objLoconetService.TxPacket(CType(objPacket.Clone, Loconet.Packet), CancellationToken.None)
                    Next
                End If
            End If
        Next

        ' Signals are not filtered by type the way tracks are filtered by IsTurnout, so every
        ' signal goes through the pending check.
        For Each Sgl As Signal In Signals
            If Sgl.States._enuDisposition = PkStatesList.StateDisposition.Pending Then
                PostMessage(MessageCat.Error, String.Format("Could not broadcast the state for [{0}] because it is in a pending disposition.", Sgl.ToString))
            Else
                For Each objPacket As Loconet.Packet In Sgl.States(Sgl.States._bytCurrentState)
                    Await _objLoconetService.TxPacket(CType(objPacket.Clone, Loconet.Packet), CancellationToken.None)
                Next
            End If
        Next

        For Each Acc As Accessory In Accessories
            ' Accessories with no states are skipped, so the list is never indexed by
            ' _bytCurrentState when it is empty.
            If Acc.States.Count > 0 Then
                If Acc.States._enuDisposition = PkStatesList.StateDisposition.Pending Then
                    PostMessage(MessageCat.Error, String.Format("Could not broadcast the state for [{0}] because it is in a pending disposition.", Acc.ToString))
                Else
                    For Each objPacket As Loconet.Packet In Acc.States(Acc.States._bytCurrentState)
                        Await _objLoconetService.TxPacket(CType(objPacket.Clone, Loconet.Packet), CancellationToken.None)
                    Next
                End If
            End If
        Next

        ' This message is posted even when some items were skipped as pending.
        PostMessage(MessageCat.Native, "Broadcast states completed.")
    End Function

    ''' <summary>
    ''' This sub broadcasts the queries for the sensors on the railway that this CTC machine uses.
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Async Function BroadcastQueries() As Task
        ' The stopped check comes first, so nothing is posted or sent if it throws.
        CtcIsStoppedException.Check()

        PostMessage(MessageCat.Native, "Query sensors started.")

        Dim pkt As Loconet.Packet
        ' Switch addresses 1017 to 1020 are each sent with a second argument of 1. The same four
        ' addresses are then sent with 0. Awaiting each call keeps this order.
        pkt = New Loconet.PkSetSwitch(1017, 1, 0)
        Await _objLoconetService.TxPacket(pkt, CancellationToken.None)
        pkt = New Loconet.PkSetSwitch(1018, 1, 0)
        Await _objLoconetService.TxPacket(pkt, CancellationToken.None)
        pkt = New Loconet.PkSetSwitch(1019, 1, 0)
        Await _objLoconetService.TxPacket(pkt, CancellationToken.None)
        pkt = New Loconet.PkSetSwitch(1020, 1, 0)
        Await _objLoconetService.TxPacket(pkt, CancellationToken.None)

        pkt = New Loconet.PkSetSwitch(1017, 0, 0)
        Await _objLoconetService.TxPacket(pkt, CancellationToken.None)
        pkt = New Loconet.PkSetSwitch(1018, 0, 0)
        Await _objLoconetService.TxPacket(pkt, CancellationToken.None)
        pkt = New Loconet.PkSetSwitch(1019, 0, 0)
        Await _objLoconetService.TxPacket(pkt, CancellationToken.None)
        pkt = New Loconet.PkSetSwitch(1020, 0, 0)
        Await _objLoconetService.TxPacket(pkt, CancellationToken.None)

        PostMessage(MessageCat.Native, "Query sensors completed.")
    End Function


#End Region

#Region "Public Methods"
#End Region

End Class

End Namespace
