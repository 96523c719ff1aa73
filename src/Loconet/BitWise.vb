Imports System.Collections.Specialized

Namespace Loconet
''' <summary>Performs bit-wise operations</summary>
''' <remarks>Loconet long messages are always 8 bits data, EXCEPT for the
''' "Write Slot Data" command. Here, bytes 3-12 contain a 7-bit quantity
''' and the 8th bit is used as a checksum.
''' What they should have done is set the 8th bit always on so it can't be confused with
''' end of packet once address (usually track address) is reached (which can happen after
''' any number of preceeding byts between 2-10).  </remarks>
Public Module BitWise

#Region " Internal Methods"

    '-----------------------------------------------------------------------------------------------
    'bytHighByte bit 0-6, LowByte bit 0-6
    Friend Function GetAddress(ByVal bytHighByte As Byte, ByVal bytLowByte As Byte) As UShort
        ' The high byte supplies address bits 7-13; both bytes are expected to hold 7-bit values,
        ' as SetAddress writes them.
        Return (CUShort(bytHighByte) << 7) Or bytLowByte
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetAddress(ByRef bytHighByte As Byte, ByRef bytLowByte As Byte, ByVal Value As UShort)
        ' 14 bits across two 7-bit bytes. Example: 1000 gives high 7 and low 104 (7 * 128 + 104).
        If Value > &H3FFFS Then Throw New ArgumentOutOfRangeException("Value", "Invalid address. Valid values are 0-16383.")
        bytHighByte = (Value >> 7) And &H7FS
        bytLowByte = Value And &H7FS
    End Sub
    '-----------------------------------------------------------------------------------------------
    'bytDataByte bit 5=Direction
    Friend Function GetDirection(ByVal bytDataByte As Byte) As LocoDirection
        Return (bytDataByte And &H20S) >> 5
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetDirection(ByRef bytDataByte As Byte, ByVal Value As LocoDirection)
        If Value = LocoDirection.Reverse Then
            bytDataByte = bytDataByte Or &H20S
        Else
            ' Clears only bit 5, leaving the function bits in the same byte unchanged.
            bytDataByte = bytDataByte And &HDFS
        End If
    End Sub
    '-----------------------------------------------------------------------------------------------
    'bytDataByte bit 4=F0, 0=F1, 1=F2, 2=F3, 3=F4 
    Friend Function GetFunctions0to4(ByVal bytDataByte As Byte) As OnOff()
        ' Rotates so array index 0 is F0 and indexes 1-4 are F1-F4: wire bit 4 moves to bit 0 and
        ' bits 0-3 move up one. And binds tighter than Or, so only the bit-4 term is masked. Bits
        ' pushed above bit 4, including direction, are ignored by the five-element read below.
        ' Example: &H11 (F0 and F1 on) becomes &H23, giving On, On, Off, Off, Off.
        bytDataByte = (bytDataByte << 1) Or (bytDataByte >> 4) And 1
        Return BitFlagsToArray(bytDataByte, 5)
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetFunctions0to4(ByRef bytDataByte As Byte, ByVal enuaFuncs() As OnOff)
        ' Exactly five elements, F0 to F4; an empty array has upper bound -1 and is rejected here.
        If enuaFuncs.GetUpperBound(0) <> 4 Then Throw New IndexOutOfRangeException("The upper bound of given array must be 4.")
        Dim bytNewFuncByte As Byte = ArrayToBitFlags(enuaFuncs)
        ' Inverse of the getter's rotation: array bit 0 (F0) goes to wire bit 4 and array bits 1-4
        ' drop to bits 0-3.
        bytNewFuncByte = (bytNewFuncByte >> 1) Or ((bytNewFuncByte And 1) << 4)
        ' Bits 5-7 are kept so the direction bit in the same byte survives.
        bytDataByte = bytNewFuncByte Or (bytDataByte And &HE0S)
    End Sub
    '-----------------------------------------------------------------------------------------------
    'bytDataByte bits 0-4 are F5-F8 or F9-12
    Friend Sub SetFunctions5to8or9to12(ByRef bytDataByte As Byte, ByVal enuaFuncs() As OnOff)
        If enuaFuncs.GetUpperBound(0) <> 3 Then Throw New IndexOutOfRangeException("The upper bound of given array must be 3.")
        Dim bytNewFuncByte As Byte = ArrayToBitFlags(enuaFuncs)
        bytDataByte = bytNewFuncByte Or (bytDataByte And &HF0S)
    End Sub
    '-----------------------------------------------------------------------------------------------
    'Notes: Switches are addressed ofsetted by 1.. eg. what is usually called switch #1 is actualy 0 
    'bytHighByte bit 0-2 =n bit 8-10, LowByte bit 0-6 = n bit 0-6
    Friend Function GetSwitch(ByVal bytHighByte As Byte, ByVal bytLowByte As Byte) As UShort
        ' Four bits of the high byte supply address bits 7-10, and the +1 turns the zero-based
        ' wire number into a switch number, so the result is 1-2048. Example: high &H01, low &H05
        ' gives 128 + 5 + 1 = 134.
        Return ((((bytHighByte And &HFS) << 7) Or (bytLowByte And &H7FS)) + 1)
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetSwitch(ByRef bytHighByte As Byte, ByRef bytLowByte As Byte, ByVal Value As UShort)
        If Value < 1 Or Value > 2048 Then Throw New ArgumentOutOfRangeException("Value", "Invalid switch number. Valid values are 1-2048.")
        ' The wire field is zero-based: switch 1 is sent as 0.
        Value -= 1
        bytLowByte = Value And &H7FS
        ' The upper nibble of the high byte is kept because other flags share that byte, such as
        ' the state and key bits of a switch request.
        bytHighByte = ((Value >> 7) And &HFS) Or (bytHighByte And &HF0S)
    End Sub
    '-----------------------------------------------------------------------------------------------
    'bytDataByte bit 4=On/Off
    Friend Function GetOnOffState(ByVal bytDataByte As Byte) As OnOff
        Return CType((bytDataByte And &H10S) >> 4, OnOff)
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetOnOffState(ByRef bytDataByte As Byte, ByVal Value As OnOff)
        If Value = OnOff.On Then bytDataByte = bytDataByte Or &H10S Else bytDataByte = bytDataByte And &HEFS
    End Sub
    '-----------------------------------------------------------------------------------------------
    'bytDataByte bits 4-5 
    Friend Function GetActivity(ByVal bytDataByte As Byte) As SlotActivity
        Return CType((bytDataByte And &H30S) >> 4, SlotActivity)
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetActivity(ByRef bytDataByte As Byte, ByVal Value As SlotActivity)
        ' Bits 4-5 are cleared first; a value matched by none of the cases leaves them zero.
        bytDataByte = bytDataByte And &HCFS
        Select Case Value
            Case SlotActivity.Common
                bytDataByte = bytDataByte Or &H10S
            Case SlotActivity.Idle
                bytDataByte = bytDataByte Or &H20S
            Case SlotActivity.InUse
                bytDataByte = bytDataByte Or &H30S
        End Select
    End Sub
    '-----------------------------------------------------------------------------------------------
    Friend Function GetConsistType(ByVal bytDataByte As Byte) As ConsistType
        ' Wire bit 3 becomes bit 1 of the result and wire bit 6 becomes bit 0. Example: &H48 gives
        ' 3, &H08 gives 2. SetConsistType writes the same bits back, so the two round-trip.
        Return CType(((bytDataByte And 8) >> 2) Or ((bytDataByte And &H40S) >> 6), ConsistType)
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetConsistType(ByRef bytDataByte As Byte, ByVal Value As ConsistType)
        ' &HB7 clears only bits 3 and 6; only the two low bits of Value are used.
        bytDataByte = (bytDataByte And &HB7S) Or ((CByte(Value) And 1) << 6) Or ((CByte(Value) And 2) << 2)
    End Sub
    '-----------------------------------------------------------------------------------------------
    Friend Function GetSpeedSteps(ByVal bytDataByte As Byte) As SpeedSteps
        Return CType(bytDataByte And 7S, SpeedSteps)
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetSpeedSteps(ByRef bytDataByte As Byte, ByVal Value As SpeedSteps)
        ' Value must be 0-7; it is ORed in unmasked, so a larger value would also set bits 3 and
        ' up.
        bytDataByte = (bytDataByte And &HF8S) Or CByte(Value)
    End Sub
    '-----------------------------------------------------------------------------------------------
    Friend Function GetDS54Address(ByVal bytDataByte1 As Byte, ByVal bytDataByte2 As Byte) As UShort
        ' Byte 1 bits 2-6 give address bits 0-4 and byte 2 bits 0-3 give bits 5-8, plus one.
        ' Example: &H0C and &H01 give 3 + 32 + 1 = 36.
        Return (((bytDataByte1 And &H7CS) >> 2) Or ((bytDataByte2 And &HFS) << 5)) + 1
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetDS54Address(ByRef bytDataByte1 As Byte, ByRef bytDataByte2 As Byte, ByVal Value As UShort)
        If Value < 1 Or Value > 512 Then Throw New ArgumentOutOfRangeException("Value", "Invalid DS54 address. Valid values are 1-512.")
        Value -= 1
        ' &H83 keeps bits 0, 1 and 7 of byte 1, so the input pair field in bits 0-1 is not
        ' disturbed.
        bytDataByte1 = ((Value And &H1FS) << 2) Or (bytDataByte1 And &H83S)
        bytDataByte2 = ((Value And &H1E0S) >> 5) Or (bytDataByte2 And &HF0S)
    End Sub
    '-----------------------------------------------------------------------------------------------
    Friend Function GetDS54InputPair(ByVal bytDataByte As Byte) As Byte
        Return (bytDataByte And 3) + 1
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetDS54InputPair(ByRef bytDataByte As Byte, ByVal Value As Byte)
        If Value < 1 Or Value > 4 Then Throw New ArgumentOutOfRangeException("Value", "Invalid DS54 input pair. Valid values are 1-4.")
        ' Stored zero-based: pair 1 is written as 0.
        Value -= 1
        bytDataByte = (Value And 3) Or (bytDataByte And &HFCS)
    End Sub
    '-----------------------------------------------------------------------------------------------
    Friend Function GetDS54InputType(ByVal bytDataByte As Byte) As DS54InputType
        Return CType((bytDataByte And &H20S) >> 5, DS54InputType)
    End Function
    '-----------------------------------------------------------------------------------------------
    Friend Sub SetDS54InputType(ByRef bytDataByte As Byte, ByVal Value As DS54InputType)
        ' Value is expected to be 0 or 1; it is shifted into bit 5 unmasked.
        bytDataByte = (CByte(Value) << 5) Or (bytDataByte And &HDFS)
    End Sub

#End Region

#Region " Generic Functions and Subs"

    '-----------------------------------------------------------------------------------------------
    ''' <summary>Copies bits from one integer to adifferent location in another integer</summary>
    ''' <param name="intSource">Source integer to copy bits from</param>
    ''' <param name="bytSrcLoc">Location of first bit to copy from(zero based)</param>
    ''' <param name="bytSrcLen">Number of bits to copy</param>
    ''' <param name="intTarget">Target integer to copy bits to</param>
    ''' <param name="bytTrgLoc">Loocation in target to copy bits to(zero based)</param>
    ''' <returns>UInteger</returns>
    Public Function CopyBits(ByVal intSource As UInteger, ByVal bytSrcLoc As Byte, ByVal bytSrcLen As Byte, ByRef intTarget As UInteger, ByVal bytTrgLoc As Byte) As UInteger
        ' A mask of bytSrcLen low ones, e.g. 4 gives &HF. An Integer shift count is taken modulo
        ' 32, so a length of 32 yields an empty mask; lengths 0-31 behave as expected.
        Dim intBitMask As UInteger = CUInt(Not (-1 << bytSrcLen))
        Dim intSrcMask As UInteger = intBitMask << bytSrcLoc
        Dim intTrgMask As UInteger = intBitMask << bytTrgLoc
        ' The target field is cleared first so old bits there cannot survive the OR. Example:
        ' copying 4 bits from location 4 of &HB0 to location 0 puts &HB in bits 0-3 of the target.
        intTarget = intTarget And Not intTrgMask
        Select Case True
            Case bytTrgLoc > bytSrcLoc
                ' Byte subtraction cannot go negative without an overflow error, so the shift
                ' direction is chosen first and the difference is always the larger location minus
                ' the smaller.
                intTarget = intTarget Or (intSource And intSrcMask) << (bytTrgLoc - bytSrcLoc)
            Case bytTrgLoc < bytSrcLoc
                intTarget = intTarget Or (intSource And intSrcMask) >> (bytSrcLoc - bytTrgLoc)
            Case Else
                intTarget = intTarget Or (intSource And intSrcMask)
        End Select
        ' The result is both written back through intTarget and returned.
        Return intTarget
    End Function
    '-----------------------------------------------------------------------------------------------
    ''' <summary>Converts bits of an integer to an array of OnOff values</summary>
    ''' <param name="intSource">Integer holding the flags to convert to array</param>
    ''' <param name="bytLength">Length of array to be returned</param>
    ''' <returns>OnOff</returns>
    Public Function BitFlagsToArray(ByVal intSource As UInteger, ByVal bytLength As Byte) As OnOff()
        ' CInt fails with an overflow for values above Int32.MaxValue. Element i reflects bit i.
        Dim bv = New BitVector32(CInt(intSource))
        Dim enuaOnOffs(bytLength - 1) As OnOff
        For bytLoop As Byte = 0 To bytLength - 1
            enuaOnOffs(bytLoop) = If(bv(1 << bytLoop), OnOff.On, OnOff.Off)
        Next
        Return enuaOnOffs
    End Function
    '-----------------------------------------------------------------------------------------------
    ''' <summary>Converts an array of OnOffs to bits of an integer</summary>
    ''' <param name="enuArray">Array to be converted to flags</param>
    ''' <returns>UInteger</returns>
    Public Function ArrayToBitFlags(ByVal enuArray() As OnOff) As UInteger
        Dim bv = New BitVector32(0)
        For bytLoop As Byte = 0 To enuArray.GetUpperBound(0)
            ' Element i sets bit i; any nonzero element value counts as on.
            bv(1 << bytLoop) = CBool(enuArray(bytLoop))
        Next
        Return CUInt(bv.Data)
    End Function

#End Region

End Module
End Namespace
