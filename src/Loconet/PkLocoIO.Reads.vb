Imports System.Reflection

Namespace Loconet

    <Serializable()>
    Partial Public Class PkLocoIO
        Inherits PkPeerXfer

#Region "Methods"

        ''' <summary>Reads program entries from LNCV memory.</summary>
        ''' <param name="in_objCtcService">Required.</param>
        ''' <param name="in_bytAddress">Required. Module address.</param>
        ''' <param name="in_bytSubAddress">Required. Module seq.</param>
        ''' <returns>A populated PkLocoIO object if no errors, else returns nothing.</returns>
        Public Shared Async Function GetProgramEntries(ByVal in_objCtcService As LoconetService,
                                                   ByVal in_bytAddress As Byte,
                                                   ByVal in_bytSubAddress As Byte) As Task(Of PkLocoIO)
            ' Register 0 is requested. The result is whatever RxPacket holds once the transmit
            ' completes.
            Dim objLocoIO As New PkLocoIO
            With objLocoIO
                .Address = in_bytAddress
                .SubAddress = in_bytSubAddress
                .Command = PkLocoIO.CommandType.CvRead
                .Register = 0
                Await in_objCtcService.TxPacket(objLocoIO)
                ' DirectCast yields Nothing when no reply is held, and throws InvalidCastException
                ' if the reply is not a PkLocoIO.
                Return DirectCast(objLocoIO.RxPacket, PkLocoIO)
            End With
        End Function

        ''' <summary>Reads a program entry from LNCV memory.</summary>
        ''' <param name="in_objCtcService">Required.</param>
        ''' <param name="in_bytAddress">Required. Module address.</param>
        ''' <param name="in_bytSubAddress">Required. Module seq.</param>
        ''' <param name="in_bytRegister">Required. Zero based reference to the register you want
        ''' to read.</param>
        ''' <returns>Populated PkLocoIO object if no errors or nothing.</returns>
        ''' <remarks>Does not check to see if the module is supplying to many replies. Many 
        ''' replies could interfere with the running of the railroad and it is up to the 
        ''' caller to mange the traffic correctly.
        ''' </remarks>
        Public Overloads Shared Async Function GetProgramEntry(ByVal in_objCtcService As LoconetService,
                                                           ByVal in_bytAddress As Byte,
                                                           ByVal in_bytSubAddress As Byte,
                                                           ByVal in_bytRegister As Byte) As Task(Of PkLocoIO)
            Dim objLocoIO As New PkLocoIO
            With objLocoIO
                .Address = in_bytAddress
                .SubAddress = in_bytSubAddress
                .Command = PkLocoIO.CommandType.CvRead
                ' Entries are three registers apart: entry 2 reads register 6. The product must
                ' fit a byte, so an entry above 85 throws OverflowException before anything is
                ' sent.
                .Register = CByte((in_bytRegister * 3))
                Await in_objCtcService.TxPacket(objLocoIO)
                Return DirectCast(objLocoIO.RxPacket, PkLocoIO)
            End With
        End Function    'GetProgramEntry

        ''' <summary>Reads Loco io inputs. Please see the Evaluate() method to understand
        ''' how to interpreter each byte.</summary>
        ''' <param name="in_objCtcService">Required.</param>
        ''' <param name="in_bytAddress">Required. Module address.</param>
        ''' <returns>The read sate of the Loco io inputs.</returns>
        ''' <remarks>The state will tell you which input is currently
        ''' high or low. It is really more useful to get a packet whenever an input goes
        ''' from high to low and use the PkInputRep to get info.</remarks>
        Public Overloads Shared Async Function GetInputs(ByVal in_objCtcService As LoconetService,
                                                     ByVal in_bytAddress As Byte) As Task(Of PkLocoIO)
            Dim objLoco As New PkLocoIO
            With objLoco
                ' SubAddress is not set, so it keeps the value a new PkLocoIO starts with.
                .Address = in_bytAddress
                .Command = PkLocoIO.CommandType.MultiPortRead
                Await in_objCtcService.TxPacket(objLoco)
                Return DirectCast(objLoco.RxPacket, PkLocoIO)
            End With
        End Function    'GetInputs

#End Region

    End Class

End Namespace
