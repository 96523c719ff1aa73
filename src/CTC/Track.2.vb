' Gives the CTC track object awaitable entry points for setting its state and for pressing and
' releasing its switchboard button, plus the hooks that run before each button action. Each public
' method wraps a private Async call in a TaskCompletionSource, so the result or any exception
' reaches the caller through the returned task. Every state change goes through SetStateOnCtc,
' which validates the target on the shared states object before performing it. The before-release
' hook runs user script handlers first, and then moves a turnout to its next state unless a
' handler cancelled.
Imports System.Security.Permissions
Imports RRAutoLib.Scripting


Namespace CTC
#Region "Track"
''' <summary>Represents a CTC track view object.</summary>
<Serializable()>
Partial Public NotInheritable Class Track
    Inherits CtcObjectBase
    Implements IPkStates
    Implements ILocation
    Implements ISupportsScriptEvents
    Implements ISwBrdOperable

#Region "Public Methods"

    ''' <summary>Sets this object state to the target value and waits for completion.</summary>
    Public Function SetStateAsync(objTarget As CtcState, strBy As String, strStateName As String) As Task(Of Boolean)
        ' Calling TrySet rather than Set means a second completion attempt is ignored instead of
        ' throwing.
        Dim tcs As New TaskCompletionSource(Of Boolean)
        ' An Async Sub cannot be awaited and its exceptions would otherwise go unobserved, so the
        ' Catch routes them into the task.
        Dim doSet As Action = Async Sub()
                                     Try
                                         tcs.TrySetResult(Await Me.SetStateOnCtc(objTarget, strStateName, strBy))
                                     Catch ex As Exception
                                         tcs.TrySetException(ex)
                                     End Try
                                 End Sub
        ' This runs synchronously up to the first incomplete Await and then returns, so the caller
        ' receives a task that may finish later.
        doSet()
        Return tcs.Task
    End Function

    ''' <summary>Presses the button in.</summary>
    Public Function OperatePress(strBy As String) As Task(Of Boolean) Implements ISwBrdOperable.OperatePress
        Dim tcs As New TaskCompletionSource(Of Boolean)
        Dim doPress As Action = Async Sub()
                                     Try
                                         tcs.TrySetResult(Await Me.OperatePressOnCtc(strBy))
                                     Catch ex As Exception
                                         tcs.TrySetException(ex)
                                     End Try
                                 End Sub
        doPress()
        Return tcs.Task
    End Function

    ''' <summary>Pulls the button back out.</summary>
    Public Function OperateRelease(strBy As String) As Task(Of Boolean) Implements ISwBrdOperable.OperateRelease
        Dim tcs As New TaskCompletionSource(Of Boolean)
        Dim doRelease As Action = Async Sub()
                                     Try
                                         tcs.TrySetResult(Await Me.OperateReleaseOnCtc(strBy))
                                     Catch ex As Exception
                                         tcs.TrySetException(ex)
                                     End Try
                                 End Sub
        doRelease()
        Return tcs.Task
    End Function

#End Region

#Region "Private Methods"

    ''' <summary>Validates the target state and, if valid, applies it.</summary>
    Private Async Function SetStateOnCtc(objTarget As CtcState, strStateName As String, strBy As String) As Task(Of Boolean)
        ' Perform is reached only when validation returns True. Otherwise the state is left
        ' unchanged and the result is False.
        If Await Me._objStates.SetStateValidate(objTarget, strBy, strStateName) Then
            Return Await Me._objStates.SetStatePerform(objTarget, False, strStateName)
        End If
        Return False
    End Function

    ''' <summary>Called before the push button is pressed.</summary>
    Private Async Function doBeforePress(strBy As String) As Task(Of Boolean) Implements ISwBrdOperable.BeforePress
        Dim evtArgs As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, strBy)
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(evtArgs)
        ' This always succeeds. Unlike release, it does not check whether a script requested
        ' cancellation.
        Return True
    End Function


    ''' <summary>Called before the push button is pulled out.</summary>
    Private Async Function doBeforeRelease(strBy As String) As Task(Of Boolean) Implements ISwBrdOperable.BeforeRelease
        Dim evtArgs As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, strBy)
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(evtArgs)

        ' A script handler can set ReqCancel. The method then reports the cancellation and returns
        ' True without doing the native turnout step.
        If evtArgs.ReqCancel.Value Then
            CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", Me.ToString))
            Return True
        End If

        ' For a turnout, a release advances it to States.Next, and the result is whatever
        ' validation and perform return. If there is no next state, it falls through and returns
        ' True.
        If Me.IsTurnout Then
            Dim objStates As CtcState = Me.States.Next
            If objStates IsNot Nothing Then
                ' Pass in the next state.
                Return Await Me.SetStateOnCtc(objStates, objStates.Name, strBy)
            End If
        End If

        ' A release of a non-turnout, or of a turnout with no next state, always reports success.
        Return True
    End Function

#End Region

End Class
#End Region

End Namespace
