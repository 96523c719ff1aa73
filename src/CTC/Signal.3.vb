' Implements IPkStates for Signal by forwarding to the same ObjStates in _objStates, adding only
' fixed flag choices. The single-argument SetState runs validation only, and the single-argument
' SetStateOnCtc runs perform only. The three-argument SetStateOnCtc chains the two steps.
Imports System.Threading.Tasks

Namespace CTC
    Partial Public NotInheritable Class Signal
        Implements IPkStates


        Public ReadOnly Property States As ObjStates Implements IPkStates.States
            Get
                Return _objStates
            End Get
        End Property

        ''' <summary>
        ''' Validation uses ignore True and notify False.
        ''' </summary>
        Public Function SetStateValidate(stateName As String) As Task(Of Boolean) Implements IPkStates.SetStateValidate
            Return _objStates.SetStateValidate(stateName, True, False)
        End Function

        Public Function SetStatePerform(stateName As String, ignore As Boolean) As Task(Of Boolean) Implements IPkStates.SetStatePerform
            Return _objStates.SetStatePerform(stateName, ignore, True)
        End Function


        ''' <summary>
        ''' Returns only the validation result from SetStateValidate. No perform step follows.
        ''' </summary>
        Public Function SetState(stateName As String) As Task(Of Boolean) Implements IPkStates.SetState
            Return SetStateValidate(stateName)
        End Function

        ''' <summary>
        ''' Performs directly with ignore False and, through SetStatePerform, notify True, skipping
        ''' validation.
        ''' </summary>
        Public Function SetStateOnCtc(stateName As String) As Task(Of Boolean) Implements IPkStates.SetStateOnCtc
            Return SetStatePerform(stateName, False)
        End Function

        ''' <summary>
        ''' Perform runs only after validation succeeds, always with ignore False. A failed
        ''' validation returns False.
        ''' </summary>
        Public Async Function SetStateOnCtc(stateName As String, ignore As Boolean, notify As Boolean) As Task(Of Boolean)
            If Await _objStates.SetStateValidate(stateName, ignore, notify) Then
                Return Await _objStates.SetStatePerform(stateName, False, notify)
            End If
            Return False
        End Function

    End Class
End Namespace
