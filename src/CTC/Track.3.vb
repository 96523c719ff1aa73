' Exposes a track element's turnout states by passing each call to the held states object, and
' carries out operate presses and releases from the CTC. Setting a state validates first and
' performs only when validation succeeds. A press just raises the BeforeOperatePress script event.
' A release raises BeforeOperateRelease and, unless a script asks to cancel, steps a turnout to
' its next state through the same validate-then-perform path.
Option Strict On
Option Explicit On

Imports System.Threading.Tasks

Imports System.Xml.Serialization

Imports System.ComponentModel

Imports RRAutoLib.Loconet
Imports RRAutoLib.Scripting
Imports RRAutoLib.Plugin


Namespace CTC

    ''' <summary>
    ''' CTC track element; used for most track infrastructure (sidings, main tracks, borders, turnouts...)
    ''' </summary>
    <Serializable>
    Partial Public NotInheritable Class Track
        Inherits CtcObjectBase
        Implements IPkStates, ILocation
        Implements RRAutoLib.Scripting.ISupportsScriptEvents
        Implements ISwBrdOperable

        'Implements interface methods which simply pass call to the states object.

        Public ReadOnly Property States As TurnoutStates Implements IPkStates.States
            Get
                Return _objStates.States
            End Get
        End Property


        Public ReadOnly Property GetStatesTotal() As Integer Implements IPkStates.GetStatesTotal
            Get
                Return _objStates.GetStatesTotal()
            End Get
        End Property

        Public Function GetStateByName(ByVal name As String) As TurnoutState Implements IPkStates.GetStateByName
            Return _objStates.GetStateByName(name)
        End Function

        Public ReadOnly Property HasExternalFireboard As Boolean Implements IPkStates.HasExternalFireboard
            Get
                Return _objStates.HasExternalFireboard
            End Get
        End Property

        Public Async Function SetStateOnCtc(ByVal newState As TurnoutState, ByVal busyName As String, ByVal evtSource As ITrafficEventSource) As Task(Of Boolean) _
            Implements IPkStates.SetStateOnCtc
            ' SetStatePerform runs only after SetStateValidate returns True; a failed validation
            ' returns False with no state change.
            If Await _objStates.SetStateValidate(newState, busyName, evtSource) Then
                Return Await _objStates.SetStatePerform(newState, False, evtSource)
            Else
                Return False
            End If
        End Function

        Public Async Function OperatePressOnCtc(ByVal evtSource As ITrafficEventSource) As Task(Of Boolean)
            Dim args As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, evtSource)
            ' Any cancel request from the press handlers is not checked, so a press always reports
            ' True.
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(args)
            Return True
        End Function

        Public Async Function OperateReleaseOnCtc(ByVal evtSource As ITrafficEventSource) As Task(Of Boolean)
            Dim args As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, evtSource)
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(args)
            ' A script cancel posts a notice and skips the native state change, but the method
            ' still returns True.
            If args.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", Me.ToString()))
            ElseIf Me.IsTurnout Then
                ' NextState can return Nothing, in which case nothing changes; otherwise the next
                ' state's name serves as the busy name and the state-set result is returned.
                Dim nextState As TurnoutState = Me.States.NextState()
                If nextState IsNot Nothing Then
                    Return Await Me.SetStateOnCtc(nextState, nextState.Name, evtSource)
                End If
            End If
            Return True
        End Function


    End Class

End Namespace
