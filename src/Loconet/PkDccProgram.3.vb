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
            ' The CV number goes out in two packets: the bits above the low eight plus 192, then
            ' the low eight bits. For CV 300 the packets carry 193, then 44.
            Await _AgentServiceReference.TxPacket(New PkDccProgram(True, _AddressSchema, 17, (intCV >> 8) + 192), CancellationToken.None)
            Await _AgentServiceReference.TxPacket(New PkDccProgram(True, _AddressSchema, 18, intCV And 255), CancellationToken.None)
            'write mode
            Await _AgentServiceReference.TxPacket(New PkDccProgram(True, _AddressSchema, 29, 38), CancellationToken.None)
        End Function

#End Region

    End Class

End Namespace
