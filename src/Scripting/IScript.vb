Namespace Scripting

    ''' <summary>
    ''' A user script whose text CompilerService compiles.
    ''' </summary>
    Public Interface IScript

        Property Script As String

    End Interface

End Namespace
