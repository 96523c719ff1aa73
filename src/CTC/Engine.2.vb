' Binds and releases a Loconet slot for a DCC decoder. AutoBindSlot binds only when the engine is
' unbound and auto-binding is enabled. UnbindSlot stops any speed ramp and then, outside
' simulation mode, sends zero speed, marks the slot idle and requests a move to slot 0,
' classifying the reply. Every outcome is passed through the UnbindSlot overload that takes a
' result, and that call's value is returned.
Option Explicit On
Option Strict On
Imports RRAutoLib.Loconet
Imports RRAutoLib.Scripting

Namespace CTC
''' <summary>
'''  Represents a single DCC decoder, an entity with no direct analog in real-world
'''  railroads but representing all the components (decoders, blocks, locomotive
'''  functions, etc.) carried by a railroad car.
''' </summary>
<Serializable>
Partial Public NotInheritable Class Engine
    Inherits CtcObjectBase
    Implements Scripting.ISupportsScriptEvents

#Region " Loconet/slot-related enumerations and methods "

    Private Async Function AutoBindSlot() As Task
        If Not IsBound And _blnAutoBindInOpr Then
            Await BindSlot(True)
        End If
    End Function

    ''' <summary>
    ''' When the engine is not bound, nothing is sent and the function ends without a Return, so it
    ''' yields the result enum's default value.
    ''' </summary>
    Public Async Function UnbindSlot(blnDetailedResult As Boolean) As Task(Of UnbindSlotResult)
        If IsBound Then
            StopSpeedRamp()
            ' Simulation mode reports success without any Loconet traffic.
            If CtcService.SimulationMode Then
                Return UnbindSlot(UnbindSlotResult.Success)
            End If

            ' Each packet is sent only after the previous send succeeds, and a failed send is
            ' treated as no response.
            If Await CtcService.LoconetService.TxPacket(New PkSetSlotSpeed(_bytSlot, 0, Nothing), Nothing) Then
                If Await CtcService.LoconetService.TxPacket(New PkStatus(_bytSlot, SlotActivity.Idle, ConsistType.NoConsist, SpeedSteps.Steps128), Nothing) Then
                    Dim pkMove As New PkSlotMove(_bytSlot, 0)
                    Await CtcService.LoconetService.TxPacket(pkMove, Nothing)
                    ' With blnDetailedResult False, NoResponse and Rejected both collapse to
                    ' Failed. For example, a PkLongAck reply gives Rejected when detailed results
                    ' are requested and Failed otherwise. Only a PkRdWrSlotData reply counts as
                    ' success.
                    Select Case True
                        Case pkMove.RxPacket Is Nothing
                            If blnDetailedResult Then
                                Return UnbindSlot(UnbindSlotResult.NoResponse)
                            Else
                                Return UnbindSlot(UnbindSlotResult.Failed)
                            End If
                        Case TypeOf pkMove.RxPacket Is PkRdWrSlotData
                            Return UnbindSlot(UnbindSlotResult.Success)
                        Case TypeOf pkMove.RxPacket Is PkLongAck
                            If blnDetailedResult Then
                                Return UnbindSlot(UnbindSlotResult.Rejected)
                            Else
                                Return UnbindSlot(UnbindSlotResult.Failed)
                            End If
                        Case Else
                            If blnDetailedResult Then
                                Return UnbindSlot(UnbindSlotResult.Rejected)
                            Else
                                Return UnbindSlot(UnbindSlotResult.Failed)
                            End If
                    End Select
                Else
                    If blnDetailedResult Then
                        Return UnbindSlot(UnbindSlotResult.NoResponse)
                    Else
                        Return UnbindSlot(UnbindSlotResult.Failed)
                    End If
                End If
            Else
                If blnDetailedResult Then
                    Return UnbindSlot(UnbindSlotResult.NoResponse)
                Else
                    Return UnbindSlot(UnbindSlotResult.Failed)
                End If
            End If
        End If
    End Function

#End Region ' Loconet/slot-related enumerations and methods

End Class ' Engine
End Namespace
