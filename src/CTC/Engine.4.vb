' Releases an engine's LocoNet slot and, when the engine is operated, binds the slot on demand.
' Unbinding stops any speed ramp, then sends a zero speed, an idle status and a slot move in that
' order, stopping at the first failed send. Every path past the bound check hands its outcome to
' UnbindSlot. In simulation mode no packets are sent and the release counts as success.
#Region " Imports "

Imports RRAutoLib.Loconet
Imports RRAutoLib.Scripting

#End Region


Namespace CTC


    <Serializable>
    Partial Public NotInheritable Class Engine
        Inherits CtcObjectBase
        Implements ISupportsScriptEvents


#Region " Methods "

        ''' <summary>
        ''' Binds only when the engine is unbound and auto-binding on operation is enabled.
        ''' </summary>
        Private Async Function OperateOnCtc(blnDirForward As Boolean, Optional blnBindIfNecessary As Boolean = False) As Task

            ' Bind the slot if necessary.
            If Not Me.IsBound And _blnAutoBindInOpr Then
                Await BindSlot(True)
            End If

        End Function

        ''' <summary>
        ''' On a failure, a True blnHaveSleptThisUnbind selects a specific result (forced cleanup or
        ''' rejected packet) instead of plain False.
        ''' </summary>
        Public Async Function UnbindSlotAsync(blnHaveSleptThisUnbind As Boolean) As Task(Of UnbindSlotResult)

            If Not Me.IsBound Then Exit Function

            StopSpeedRamp()

            ' No packets are sent when simulating.
            If CtcService.SimulationMode Then
                Return UnbindSlot(UnbindSlotResult.True)
            Else
                ' Set the slot speed to stop.
                Dim res As Boolean = Await CtcService.LoconetService.TxPacket(New PkSetSlotSpeed(_bytSlot, 0, Nothing))
                If Not res Then Return UnbindSlot(If(blnHaveSleptThisUnbind, UnbindSlotResult.FalseCleanupForced, UnbindSlotResult.False))

                ' Set the slot status as idle, so the command station frees the slot.
                res = Await CtcService.LoconetService.TxPacket(New PkStatus(_bytSlot, SlotActivity.Idle, ConsistType.Normal, SpeedSteps.SpeedSteps128))
                If Not res Then Return UnbindSlot(If(blnHaveSleptThisUnbind, UnbindSlotResult.FalseCleanupForced, UnbindSlotResult.False))

                Dim pkMoveSlots As New PkSlotMove(_bytSlot, 0)

                ' The send result is not checked here. The outcome is judged from the reply stored
                ' in pkMoveSlots.RxPacket.
                Await CtcService.LoconetService.TxPacket(pkMoveSlots)

                ' Check the reply to the Move Slots packet.
                Select Case True
                    ' No reply at all is treated like a failed send.
                    Case pkMoveSlots.RxPacket Is Nothing
                        Return UnbindSlot(If(blnHaveSleptThisUnbind, UnbindSlotResult.FalseCleanupForced, UnbindSlotResult.False))
                    Case TypeOf pkMoveSlots.RxPacket Is PkRdWrSlotData
                        ' A slot data reply is accepted as a successful release.
                        Return UnbindSlot(UnbindSlotResult.True)
                    ' A long acknowledge and any other reply type both count as a rejection.
                    Case TypeOf pkMoveSlots.RxPacket Is PkLongAck
                        Return UnbindSlot(If(blnHaveSleptThisUnbind, UnbindSlotResult.FalsePacketRejected, UnbindSlotResult.False))
                    Case Else
                        Return UnbindSlot(If(blnHaveSleptThisUnbind, UnbindSlotResult.FalsePacketRejected, UnbindSlotResult.False))
                End Select

            End If

        End Function


#End Region


    End Class

End Namespace
