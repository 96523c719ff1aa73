' Accessory is a CTC object that holds a set of named states and can be bound to script events.
' Every IPkStates member forwards to the ObjStates instance in _objStates. The three-argument
' SetState runs a validate-then-perform sequence on the thread pool and hands back its result
' through a TaskCompletionSource. User and Group are read through the response map and the
' condition setter, and each returns Nothing while its link is unset. Two accessories are equal
' when their identifier strings, built by ToString with an ".ACC" suffix, match.
Imports RRAutoLib.Scripting
Imports System.Threading.Tasks

Namespace CTC

    <Serializable>
    Public NotInheritable Class Accessory
        Inherits CtcObjectBase
        Implements IPkStates
        Implements Scripting.ISupportsScriptEvents

        ''' <summary>
        ''' Every state member reads this field directly, so it has to be assigned before any of
        ''' them is called, or the call throws a NullReferenceException.
        ''' </summary>
        Private WithEvents _objStates As ObjStates
        Friend crMap As CtcResponseMap
        Friend conditionerSetter As CtcSignalConditionSetter

        Property ScriptEventBinder As ScriptEventBinder = New ScriptEventBinder(Me) Implements ISupportsScriptEvents.ScriptEventBinder

        Public ReadOnly Property User As SignalUser
            Get
                Return crMap?.User
            End Get
        End Property

        Public ReadOnly Property Group As SignalGroup
            Get
                Return conditionerSetter?.Group
            End Get
        End Property

        ''' <summary>
        ''' Equality depends only on the formatted identifier. Two distinct instances whose base
        ''' ToString values match compare as equal.
        ''' </summary>
        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            Dim rhs As Accessory = TryCast(obj, Accessory)
            If rhs Is Nothing Then Return False

            Return Me.ToString = rhs.ToString
        End Function

        Public Overloads Overrides Function ToString() As String
            Return String.Format("{0}.ACC", MyBase.ToString)
        End Function


#Region "IPkStates"

        Public ReadOnly Property States As ObjStates Implements IPkStates.States
            Get
                Return _objStates
            End Get
        End Property

        ''' <summary>
        ''' Validates with ignore set to True and notify set to False.
        ''' </summary>
        Public Function SetStateValidate(stateName As String) As Task(Of Boolean) Implements IPkStates.SetStateValidate
            Return _objStates.SetStateValidate(stateName, True, False)
        End Function

        ''' <summary>
        ''' Always passes True for notify, whatever the caller supplies for ignore.
        ''' </summary>
        Public Function SetStatePerform(stateName As String, ignore As Boolean) As Task(Of Boolean) Implements IPkStates.SetStatePerform
            Return _objStates.SetStatePerform(stateName, ignore, True)
        End Function

        ''' <summary>
        ''' This and SetStateOnCtc differ only in the flag passed to ObjStates.SetState: False here
        ''' and True there.
        ''' </summary>
        Public Function SetState(stateName As String) As Task(Of Boolean) Implements IPkStates.SetState
            Return _objStates.SetState(stateName, False)
        End Function

        Public Function SetStateOnCtc(stateName As String) As Task(Of Boolean) Implements IPkStates.SetStateOnCtc
            Return _objStates.SetState(stateName, True)
        End Function

        ''' <summary>
        ''' Starts SetStateOnCtc on the thread pool and relays its Boolean through tcs, so the
        ''' caller's context never resumes the state work.
        ''' </summary>
        Public Function SetState(stateName As String, ignore As Boolean, notify As Boolean) As Task(Of Boolean)
            Dim tcs As New TaskCompletionSource(Of Boolean)
            Task.Run(Async Sub() tcs.TrySetResult(Await SetStateOnCtc(stateName, ignore, notify)))
            Return tcs.Task
        End Function

        ''' <summary>
        ''' Validates with the caller's ignore and notify flags. Perform then always gets ignore set
        ''' to False. If validation fails, perform is skipped and the result is False.
        ''' </summary>
        Public Async Function SetStateOnCtc(stateName As String, ignore As Boolean, notify As Boolean) As Task(Of Boolean)
            If Await _objStates.SetStateValidate(stateName, ignore, notify) Then
                Return Await _objStates.SetStatePerform(stateName, False, notify)
            End If
            Return False
        End Function

#End Region

    End Class

End Namespace
