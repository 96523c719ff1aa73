Imports System.Threading


Namespace Loconet

    <Serializable()>
    Partial Public Class PkDccProgram : Inherits PkRdWrSlotData


#Region "Public Methods"

        ''' <summary>
        ''' Writes a specified value to a configuration variable on the locomotive.
        ''' </summary>
        ''' <param name="intCV">The CV number to be written</param>
        ''' <param name="bytValue">The value to be written into the CV</param>
        Public Shared Async Function WriteDccCv(intCV As Integer, bytValue As Byte) As Task
            ' One programmer task writes the value into the CV.
            Await _AgentServiceReference.TxPacket(New PkDccProgram(True, _AddressSchema, intCV, bytValue), CancellationToken.None)
        End Function

#End Region

    End Class

End Namespace
