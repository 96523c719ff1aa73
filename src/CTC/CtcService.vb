' Housekeeping routines of the CTC service that drive the LocoNet. One releases every engine's
' slot and stops every sequence. One retransmits the stored current-state packets of turnouts,
' signals and accessories. One sends a fixed set of switch requests so that sensors report their
' states. All three read the shared collections and the shared _objLoconetService, and each
' transmission is awaited before the next, so packets go out one at a time in collection order.
Imports RRAutoLib.Loconet

Namespace CTC

    Partial Public NotInheritable Class CtcService


        ''' <summary>
        ''' Releases the slot of every engine and stops every sequence.
        ''' </summary>
        Private Shared Async Function ReleaseEnginesAndStopSequences() As Task
            ' All engines are unbound, each awaited in turn, before any sequence is stopped.
            For Each e As Engine In CtcService.Engines
                Await e.UnbindSlot(False)
            Next
            ' Stop is not awaited, so the sequences are stopped one after another in collection
            ' order.
            For Each s As Sequence In CtcService.Sequences
                s.Stop()
            Next
        End Function

        ''' <summary>
        ''' Transmits the current state of every turnout, signal and accessory.
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Async Function BroadcastStates() As Task
            ' Only turnouts are sent. A turnout or signal with no states yet, like an accessory, has
            ' no entry for its current state and is skipped.
            For Each t As Track In CtcService.Tracks
                ' A non-turnout track, or one with an empty state list, is skipped; the Count
                ' check also keeps the lookup by current state below from running on an empty
                ' list.
                If Not t.IsTurnout OrElse t.States.Count <= 0 Then
                    Continue For
                End If
                ' A pending disposition is reported as an error and only that item is skipped, so
                ' the broadcast carries on with the rest.
                If t.States._enuDisposition = PkStatesList.StateDisposition.Pending Then
                    PostMessage(MessageCat.Error, String.Format("Could not broadcast the state for [{0}] because " &
                                                      "it is in a pending disposition.",
                                                      t.ToString))
                    Continue For
                End If
                ' The current state index picks the list of packets stored for that state, and
                ' each packet is sent as a clone rather than as the stored instance. For example,
                ' with _bytCurrentState of 1, every packet in the entry for state 1 is sent in
                ' list order.
                For Each p As Loconet.Packet In t.States.Item(t.States._bytCurrentState)
                    Await CtcService._objLoconetService.TxPacket(DirectCast(p.Clone, Loconet.Packet))
                Next
            Next
            ' Signals follow the same skip rules as turnouts, without the turnout filter.
            For Each s As Signal In CtcService.Signals
                If s.States.Count <= 0 Then Continue For
                If s.States._enuDisposition = PkStatesList.StateDisposition.Pending Then
                    PostMessage(MessageCat.Error, String.Format("Could not broadcast the state for [{0}] because " &
                                                      "it is in a pending disposition.",
                                                      s.ToString))
                    Continue For
                End If
                For Each p As Loconet.Packet In s.States.Item(s.States._bytCurrentState)
                    Await CtcService._objLoconetService.TxPacket(DirectCast(p.Clone, Loconet.Packet))
                Next
            Next
            ' Accessories follow the same rules; one with no states is skipped.
            For Each a As Accessory In CtcService.Accessories
                If a.States.Count <= 0 Then
                    Continue For
                End If
                If a.States._enuDisposition = PkStatesList.StateDisposition.Pending Then
                    PostMessage(MessageCat.Error, String.Format("Could not broadcast the state for [{0}] because " &
                                                      "it is in a pending disposition.",
                                                      a.ToString))
                    Continue For
                End If
                For Each p As Loconet.Packet In a.States.Item(a.States._bytCurrentState)
                    Await CtcService._objLoconetService.TxPacket(DirectCast(p.Clone, Loconet.Packet))
                Next
            Next
            ' Posted after all three loops, even when some items were skipped with an error.
            PostMessage(MessageCat.Native, "Broadcast states completed.")
        End Function

        ''' <summary>
        ''' Sends switch requests to the addresses 1017 to 1020 in both positions so the
        ''' sensors report their states.
        ''' </summary>
        ''' <remarks></remarks>
        Private Shared Async Function QuerySensors() As Task
            ' Check runs before anything is posted or sent, so if it throws, no query packet goes
            ' out.
            CtcIsStoppedException.Check()
            PostMessage(MessageCat.Native, "Query sensors started.")

            ' First pass: the four addresses in ascending order, each set to Straight with
            ' OnOff.Off.
            Await CtcService._objLoconetService.TxPacket(New PkSetSwitch(1017,
                                                                 SwitchState.Straight,
                                                                 OnOff.Off))
            Await CtcService._objLoconetService.TxPacket(New PkSetSwitch(1018,
                                                                 SwitchState.Straight,
                                                                 OnOff.Off))
            Await CtcService._objLoconetService.TxPacket(New PkSetSwitch(1019,
                                                                 SwitchState.Straight,
                                                                 OnOff.Off))
            Await CtcService._objLoconetService.TxPacket(New PkSetSwitch(1020,
                                                                 SwitchState.Straight,
                                                                 OnOff.Off))
            ' Second pass: the same four addresses set to Thrown, sent only after every Straight
            ' request, for eight requests in total.
            Await CtcService._objLoconetService.TxPacket(New PkSetSwitch(1017,
                                                                 SwitchState.Thrown,
                                                                 OnOff.Off))
            Await CtcService._objLoconetService.TxPacket(New PkSetSwitch(1018,
                                                                 SwitchState.Thrown,
                                                                 OnOff.Off))
            Await CtcService._objLoconetService.TxPacket(New PkSetSwitch(1019,
                                                                 SwitchState.Thrown,
                                                                 OnOff.Off))
            Await CtcService._objLoconetService.TxPacket(New PkSetSwitch(1020,
                                                                 SwitchState.Thrown,
                                                                 OnOff.Off))
            ' Reached only if none of the eight awaited transmissions threw.
            PostMessage(MessageCat.Native, "Query sensors completed.")
        End Function

    End Class

End Namespace
