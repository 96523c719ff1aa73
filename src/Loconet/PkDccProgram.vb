Option Strict On
Option Explicit On

Imports System
Imports System.Threading
Imports System.Threading.Tasks

Namespace Loconet

    <Serializable>
    Partial Public Class PkDccProgram
        Inherits PkRdWrSlotData


        ''' <summary>
        ''' Three packets go out in order, each awaited first: address high part, low part, then the
        ''' write. Example: cv 300 sends 193, then 44. A cv above 16383 overflows CByte.
        ''' </summary>
        Public Overloads Shared Async Function WrCV(ByVal nodeid As NodeAddress, ByVal slot As Byte, ByVal cv As UInt16, ByVal data8 As Byte) As Task
            Dim ctoken As CancellationToken
            'Set MSB/LSB of CV address
            Await nodeid.TxPacket(New PkDccProgram(True, slot, &H11, CByte((cv >> 8) + &HC0)), ctoken)
            Await nodeid.TxPacket(New PkDccProgram(True, slot, &H12S, CByte(cv And &HFF)), ctoken)
            'Now write the CV data
            Await nodeid.TxPacket(New PkDccProgram(True, slot, &H1D, &H26), ctoken)

            'AA	R/W BYTE MODE	PROGTASKMOD	
            'BB	PCMD (0 to 127)	PROGTASKARG	
            'CC	REG (0 to 127)	PROGTASKVAL	
            'DD	DATA7 (0 to 127)	
            'EE	DATA (0 to 255)	
        End Function

    End Class

End Namespace
