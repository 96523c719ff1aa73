' Manages an engine's link to a LocoNet slot, with an auto-bind helper and a release sequence that
' stops the engine and gives its slot back. Binding happens only when the engine is not already
' bound and its auto-bind-in-operation flag is set. Unbinding stops the speed ramp and, outside
' simulation, sends zero speed, an idle status and a slot move to slot 0, in that order, awaiting
' each step. The outcome is classified into an UnbindSlotResult, where blnStrict chooses between
' reporting a failure and forcing the release, and it is passed to the single-argument UnbindSlot
' overload.
Option Strict On
Option Explicit On

Imports RRAutoLib.Loconet
Imports RRAutoLib.CTC
Imports RRAutoLib.Scripting

Namespace CTC
<Serializable()>
Partial Public NotInheritable Class Engine
	Inherits CtcObjectBase
	Implements ISupportsScriptEvents

#Region "Method OperateOnCtc"

#Region "BindSlot"
        ' === [ PRIVATE ] ================================================================================
        '  Function BindSlot()
        ' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Binds the engine to a LocoNet slot if auto binding is enabled.
        ''' </summary>
        ''' <remarks></remarks>
        Private Async Function BindSlot() As Task

            ' --------------------------------------------------------------------------------
            '  BEGIN: Bind if specified.
            ' --------------------------------------------------------------------------------
            '	-	Bind to a LocoNet slot if requested and needed.
            ' --------------------------------------------------------------------------------
            If Not Me.IsBound And Me._blnAutoBindInOpr Then
                ' Delegates to the Boolean overload of BindSlot. The guard above keeps an already
                ' bound engine from being bound again and skips binding when auto-binding is off.
                Await BindSlot(True)
            End If
            ' --------------------------------------------------------------------------------
            '  END: Bind if specified.
            ' --------------------------------------------------------------------------------


        End Function

#End Region

#End Region

#Region "Method UnbindSlot"
        ' === [ PUBLIC ] ================================================================================
        '  Function UnbindSlot()
        ' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Stops the engine and releases its LocoNet slot.
        ''' </summary>
        ''' <remarks></remarks>
        Public Async Function UnbindSlot(ByVal blnStrict As Boolean) As Task(Of UnbindSlotResult)
            If Me.IsBound Then
                ' The ramp is stopped before any packet goes out, so it cannot keep changing speed
                ' on a slot that is being released.
                Me.StopSpeedRamp()
                If CtcService.SimulationMode Then
                    ' In simulation mode no LocoNet traffic is sent, and the unbind is reported as
                    ' Success.
                    Return Me.UnbindSlot(UnbindSlotResult.Success)
                Else
                    ' Speed is set to zero first so the locomotive halts before the slot is idled.
                    ' If this send fails, the remaining packets are skipped.
                    If Await CtcService.LoconetService.TxPacket(New PkSetSlotSpeed(_bytSlot, 0, Nothing), Nothing) Then
                        If Await CtcService.LoconetService.TxPacket(New PkStatus(_bytSlot, SlotActivity.Idle, ConsistType.NoConsist, SpeedSteps.Steps128), Nothing) Then
                            ' Moving the slot to 0 is the step that frees it. Its reply is kept on
                            ' the packet in RxPacket and decides the result below.
                            Dim objPkSlotMove As New PkSlotMove(_bytSlot, 0)
                            Await CtcService.LoconetService.TxPacket(objPkSlotMove, Nothing)
                            ' Select Case True takes the first matching branch: no reply, a
                            ' slot-data reply (Success), a long acknowledge, or any other packet.
                            Select Case True
                                Case objPkSlotMove.RxPacket Is Nothing
                                    ' When blnStrict is False, every failure in this method
                                    ' becomes Forced. For example, a silent command station yields
                                    ' NoResponse when strict but Forced otherwise.
                                    If blnStrict Then
                                        Return Me.UnbindSlot(UnbindSlotResult.NoResponse)
                                    Else
                                        Return Me.UnbindSlot(UnbindSlotResult.Forced)
                                    End If
                                Case TypeOf objPkSlotMove.RxPacket Is PkRdWrSlotData
                                    Return Me.UnbindSlot(UnbindSlotResult.Success)
                                ' A long acknowledge is treated as a refusal and is handled the
                                ' same way as an unrecognised reply.
                                Case TypeOf objPkSlotMove.RxPacket Is PkLongAck
                                    If blnStrict Then
                                        Return Me.UnbindSlot(UnbindSlotResult.Rejected)
                                    Else
                                        Return Me.UnbindSlot(UnbindSlotResult.Forced)
                                    End If
                                Case Else
                                    If blnStrict Then
                                        Return Me.UnbindSlot(UnbindSlotResult.Rejected)
                                    Else
                                        Return Me.UnbindSlot(UnbindSlotResult.Forced)
                                    End If
                            End Select
                        Else
                            ' Here the idle status send did not succeed after the speed had
                            ' already been zeroed, so the slot move is never attempted.
                            If blnStrict Then
                                Return Me.UnbindSlot(UnbindSlotResult.NoResponse)
                            Else
                                Return Me.UnbindSlot(UnbindSlotResult.Forced)
                            End If
                        End If
                    Else
                        If blnStrict Then
                            Return Me.UnbindSlot(UnbindSlotResult.NoResponse)
                        Else
                            Return Me.UnbindSlot(UnbindSlotResult.Forced)
                        End If
                    End If
                End If
            End If
        End Function
#End Region

End Class
End Namespace
