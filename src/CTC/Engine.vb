' Script-callable slot binding and unbinding for a Loconet engine. Unbinding stops any speed ramp,
' then sends a zero-speed packet, an idle slot-status packet and a slot-move packet in that order.
' Each step runs only if the previous TxPacket returned True, and the reply, or its absence, is
' mapped to an UnbindSlotResult. Every outcome is handed to the UnbindSlot overload taking an
' UnbindSlotResult. Simulation mode skips the Loconet traffic entirely.
Imports RRAutoLib.Scripting
Imports RRAutoLib.Loconet

Namespace CTC

    ''' <summary>
    ''' Loconet CAB or throttle device
    ''' </summary>
    <Serializable()> Partial Public NotInheritable Class Engine : Inherits CtcObjectBase : Implements ISupportsScriptEvents

#Region " Methods "

#Region " Script Method Wrappers "

        ''' <summary>
        ''' Bind the slot stored in this engine object when it is not bound
        ''' and auto-binding in operation is enabled.
        ''' </summary>
        <ScriptMethod()> _
        Public Async Function BindSlot() As Task

            ' Nothing happens when the engine is already bound or when _blnAutoBindInOpr is False;
            ' otherwise the overload taking True does the binding.
            If Not IsBound And _blnAutoBindInOpr Then Await BindSlot(True)

        End Function ' BindSlot

        ''' <summary>
        ''' Unbind a Loconet device from the slot number stored in this engine
        ''' object.  
        ''' </summary>
        <ScriptMethod()> _
        Public Async Function UnbindSlot(blnForce As Boolean) As Task(Of UnbindSlotResult)

            If IsBound Then
                ' The ramp is stopped before any packets go out.
                Call StopSpeedRamp()

                ' In simulation mode no packets are sent and the result is reported as Unbound.
                If CtcService.SimulationMode Then
                    Return UnbindSlot(UnbindSlotResult.Unbound)
                End If

                ' Sets the slot speed to 0 first. A False from TxPacket here drops to the outer
                ' Else, which reports ForcedNoResponse when forced and Failed otherwise.
                If Await CtcService.LoconetService.TxPacket(New PkSetSlotSpeed(_bytSlot, 0, Nothing)) Then
                    If Await CtcService.LoconetService.TxPacket(New PkSlotStatus(_bytSlot, SlotActivity.Idle, ConsistType.NoConsist, SpeedSteps.Dcc128)) Then
                        ' The reply to the move is read from RxPacket after the send, and only a
                        ' PkRdWrSlotData reply counts as Unbound.
                        Dim objPacket As New PkSlotMove(_bytSlot, 0)
                        Await CtcService.LoconetService.TxPacket(objPacket)
                        Select Case True
                            Case objPacket.RxPacket Is Nothing
                                If blnForce Then
                                    Return UnbindSlot(UnbindSlotResult.ForcedNoResponse)
                                Else
                                    Return UnbindSlot(UnbindSlotResult.Failed)
                                End If
                            Case TypeOf objPacket.RxPacket Is PkRdWrSlotData
                                Return UnbindSlot(UnbindSlotResult.Unbound)
                            ' A PkLongAck and any other unexpected reply are treated alike:
                            ' ForcedRejected when forced, Failed otherwise. For example, blnForce
                            ' True with a PkLongAck reply gives ForcedRejected.
                            Case TypeOf objPacket.RxPacket Is PkLongAck
                                If blnForce Then
                                    Return UnbindSlot(UnbindSlotResult.ForcedRejected)
                                Else
                                    Return UnbindSlot(UnbindSlotResult.Failed)
                                End If
                            Case Else
                                If blnForce Then
                                    Return UnbindSlot(UnbindSlotResult.ForcedRejected)
                                Else
                                    Return UnbindSlot(UnbindSlotResult.Failed)
                                End If
                        End Select
                    Else
                        ' The slot status was not sent successfully, so the move is never
                        ' attempted.
                        If blnForce Then
                            Return UnbindSlot(UnbindSlotResult.ForcedNoResponse)
                        Else
                            Return UnbindSlot(UnbindSlotResult.Failed)
                        End If
                    End If
                Else
                    If blnForce Then
                        Return UnbindSlot(UnbindSlotResult.ForcedNoResponse)
                    Else
                        Return UnbindSlot(UnbindSlotResult.Failed)
                    End If
                End If
            End If

        End Function ' UnbindSlot

#End Region ' Script Method Wrappers

#End Region ' Methods

    End Class ' Engine

End Namespace ' RRAutoLib.CTC
