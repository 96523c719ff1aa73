Namespace CTC

    ''' <summary>
    ''' The alignment of a button in its cell (saved as a byte).
    ''' </summary>
    Public Enum Alignment As Byte
        MiddleCenter
    End Enum

End Namespace
