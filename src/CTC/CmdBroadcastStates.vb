Imports RRAutoLib.Loconet
Imports RRAutoLib.Framework

Namespace CTC
''' <summary>
''' Resends the current state packets of every turnout, signal and accessory. The transaction
''' completes once every sent packet's callback has fired, then reports a single confirmation.
''' </summary>
Friend NotInheritable Class CmdBroadcastStates
    Inherits CmdTransaction
    Implements ICmdExecute

    Friend Sub Execute()

        For Each objTrack As Track In CtcService.Tracks
            If objTrack.IsTurnout Then

                ' Broadcast the state of the track.

                If objTrack.States.Disposition = StatesList.StateDisposition.Pending Then

                    ' Do not broadcast a pending state.

                    CtcService.RaiseMessageEvent(String.Format("Could not broadcast the state for [{0}] because it is in a pending disposition.", objTrack.ToString()))

                Else

                    ' Objects in a pending disposition are skipped, so their packets are neither
                    ' sent nor awaited.
                    For Each objPacket As Packet In objTrack.States(objTrack.States.CurrentState)

                        ' Note that a clone of the packet being sent is stored in the Tx array.

                        Dim objTxPacket As Packet = objPacket.Clone
                        ' The callback is posted through the CTC command queue, so
                        ' PacketTransmitted runs on the CTC thread.
                        objTxPacket.CallBackOnRequest = New Packet.CallBack(AddressOf Me.PacketTransmitted, New CtcSyncContext)
                        ' Added before transmission, so the item is already tracked whenever its
                        ' callback runs.
                        _objTransItems.Add(objTxPacket)
                        CtcService.LoconetService().TxPacket(objTxPacket)

                    Next

                End If
            End If
        Next

        For Each objSignal As Signal In CtcService.Signals

            ' Broadcast the state of the signal.

            If objSignal.States.Disposition = StatesList.StateDisposition.Pending Then

                ' Do not broadcast a pending state.

                CtcService.RaiseMessageEvent(String.Format("Could not broadcast the state for [{0}] because it is in a pending disposition.", objSignal.ToString()))

            Else

                For Each objPacket As Packet In objSignal.States(objSignal.States.CurrentState)

                    ' Note that a clone of the packet being sent is stored in the Tx array.

                    Dim objTxPacket As Packet = objPacket.Clone
                    objTxPacket.CallBackOnRequest = New Packet.CallBack(AddressOf Me.PacketTransmitted, New CtcSyncContext)
                    _objTransItems.Add(objTxPacket)
                    CtcService.LoconetService().TxPacket(objTxPacket)

                Next

            End If
        Next

        For Each objAcc As Accessory In CtcService.Accessories

            ' Broadcast the state of the accessory.

            If objAcc.States.Count > 0 Then

                If objAcc.States.Disposition = StatesList.StateDisposition.Pending Then

                    ' Do not broadcast a pending state.

                    CtcService.RaiseMessageEvent(String.Format("Could not broadcast the state for [{0}] because it is in a pending disposition.", objAcc.ToString()))

                Else

                    For Each objPacket As Packet In objAcc.States(objAcc.States.CurrentState)

                        ' Note that a clone of the packet being sent is stored in the Tx array.

                        Dim objTxPacket As Packet = objPacket.Clone
                        objTxPacket.CallBackOnRequest = New Packet.CallBack(AddressOf Me.PacketTransmitted, New CtcSyncContext)
                        _objTransItems.Add(objTxPacket)
                        CtcService.LoconetService().TxPacket(objTxPacket)

                    Next

                End If
            End If
        Next

        ' With nothing sent, because every object was pending or none exist, the confirmation is
        ' raised at once.
        If _objTransItems.Count = 0 Then

            ' No packets get set, so transaction complete.

            Me.TransactionCompleted()

        End If

    End Sub

    Private Sub ICommand_Execute() Implements ICmdExecute.Execute

        Me.Execute()

    End Sub

    Friend Sub PacketTransmitted(ByVal objPacket As Packet)

        Me.RemoveTransItem(objPacket)

    End Sub

    Friend Overrides Sub TransItemCompleted(ByVal objItem As Object)

        ' Nothing specifically to do here on the base class.
        ' See TransactionCompleted() for notifications.

    End Sub

    Friend Overrides Sub TransactionCompleted()

        CtcService.RaiseMessageEvent("Object states broadcast confirmed.")

    End Sub

End Class
End Namespace
