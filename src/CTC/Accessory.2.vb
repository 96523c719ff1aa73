Imports RRAutoLib.Scripting

Namespace CTC
''' <summary>
''' Models a simple accessory in a CTC system (often a relay).
''' </summary>
<Serializable()>
Partial Public NotInheritable Class Accessory
    Inherits CtcObjectBase
    Implements _
        CTC.IPkStates, _
        Scripting.ISupportsScriptEvents

    ''' <summary>
    ''' Sets the operating state of the control on the CTC computer.
    ''' </summary>
    ''' <remarks>The value for ctcValue is packaged up and sent to the CTC 
    ''' service for implementation of state on the CTC computer (logical or
    ''' native).</remarks>
    Friend Overrides Async Function SetStateOnCtc(ctcValue As Object, args As ScriptArguments, thrdSource As Threading.Thread) As Task(Of Boolean)
        ' set the state for our local objects implementation...
        ' this operation validates state for the value asserted by ctcValue, if the change
        ' is valid, we put the state change into effect...
        If Await _objStates.SetStateValidate(ctcValue, args, thrdSource) Then
            ' The change is made only after validation accepts ctcValue, and the result of making
            ' it is returned.
            Return Await _objStates.SetStatePerform(ctcValue, False, thrdSource)
        End If
        ' A rejected value leaves the state untouched and reports False.
        Return False
    End Function

End Class
End Namespace
