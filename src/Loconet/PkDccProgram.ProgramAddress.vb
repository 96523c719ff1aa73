
' Writes a DCC address to a decoder as three program packets sent through the given
' LoconetService, each awaited before the next, with the optional programming mode passed
' unchanged to all three.
Namespace Loconet

    <Serializable()>
    Partial Public Class PkDccProgram
        Inherits PkRdWrSlotData

#Region "Overrides"

#End Region

#Region "Methods"

        Public Shared Async Function ProgramAddress(ByVal in_objLocoNet As LoconetService,
                                                    ByVal in_objAddress As PkSetLocoAdr,
                                                    ByVal in_usAddress As UShort,
                                                    Optional ByVal in_enuProgMode As DccProgMode? = Nothing) As Task
            ' The high byte plus &HC0 goes to register 17, then the low byte to 18, then 38 to 29.
            ' For address 1234 (&H04D2), 17 gets &HC4 and 18 gets &HD2. A high byte of &H40 or
            ' more pushes the sum past what CByte can hold.
            Await in_objLocoNet.TxPacket(New PkDccProgram(True, in_objAddress, 17,
                                                  CByte(((in_usAddress >> 8) + &HC0)), in_enuProgMode))
            Await in_objLocoNet.TxPacket(New PkDccProgram(True, in_objAddress, 18,
                                                  CByte((in_usAddress And &HFF)), in_enuProgMode))
            Await in_objLocoNet.TxPacket(New PkDccProgram(True, in_objAddress, 29,
                                                  38, in_enuProgMode))
        End Function

#End Region

    End Class

End Namespace
