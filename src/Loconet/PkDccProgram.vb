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
        ''' One programmer task writes data8 into CV cv.
        ''' </summary>
        Public Overloads Shared Async Function WrCV(ByVal nodeid As NodeAddress, ByVal slot As Byte, ByVal cv As UInt16, ByVal data8 As Byte) As Task
            Dim ctoken As CancellationToken
            'Write the CV data
            Await nodeid.TxPacket(New PkDccProgram(True, slot, cv, data8), ctoken)

            'AA	R/W BYTE MODE	PROGTASKMOD	
            'BB	PCMD (0 to 127)	PROGTASKARG	
            'CC	REG (0 to 127)	PROGTASKVAL	
            'DD	DATA7 (0 to 127)	
            'EE	DATA (0 to 255)	
        End Function

    End Class

End Namespace
