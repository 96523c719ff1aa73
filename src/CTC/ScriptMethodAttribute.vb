Namespace CTC

    ''' <summary>
    ''' Marks a method as one that scripts call.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Method)>
    Public NotInheritable Class ScriptMethodAttribute
        Inherits Attribute
    End Class

End Namespace
