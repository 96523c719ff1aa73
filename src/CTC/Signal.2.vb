' Signal is a CTC object that steps through aspects when its switchboard control is released, and
' lets scripts intercept the press and release actions. Each thread-pool wrapper catches
' exceptions from its "OnCtc" counterpart and faults the returned task with them. Release first
' runs the "BeforeOperateRelease" handlers. If a script asks to cancel, a native-category message
' is posted. Otherwise the signal moves to the next aspect from States through SetAspectOnCtc.
' Identity ends in ".SIG" and drives Equals.
Imports RRAutoLib.Scripting
Imports System.Threading.Tasks
Imports System.Runtime.CompilerServices

Namespace CTC

    <Serializable>
    Partial Public NotInheritable Class Signal
        Inherits CtcObjectBase
        Implements Scripting.ISupportsScriptEvents
        Implements ITopLayer
        Implements ISwBrdOperable

        ''' <summary>
        ''' Backs the States property and every IPkStates member declared in the other part of this
        ''' class.
        ''' </summary>
        Private _objStates As ObjStates

        ''' <summary>
        ''' User returns Nothing while this is unset, and so does Group while conSetter is unset.
        ''' </summary>
        Friend crMap As CtcResponseMap
        Friend conSetter As CtcSignalConditionSetter
        Friend ctr As CtcControl

        Public ReadOnly Property User As SignalUser
            Get
                Return crMap?.User
            End Get
        End Property

        Public ReadOnly Property Group As SignalGroup
            Get
                Return conSetter?.Group
            End Get
        End Property

        Public ReadOnly Property Control As CtcControl Implements ITopLayer.Control
            Get
                Return ctr
            End Get
        End Property

        Property ScriptEventBinder As ScriptEventBinder = New Scripting.ScriptEventBinder(Me) Implements Scripting.ISupportsScriptEvents.ScriptEventBinder


        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            Dim rhs As Signal = TryCast(obj, Signal)
            If rhs Is Nothing Then Return False

            Return Me.ToString = rhs.ToString
        End Function

        Public Overloads Overrides Function ToString() As String
            Return String.Format("{0}.SIG", MyBase.ToString)
        End Function


#Region "ISwBrdOperable"

        ''' <summary>
        ''' The Try/Catch is needed because an Async Sub cannot report failure to its caller.
        ''' Without it, an exception from the handlers would leave tcs unfinished.
        ''' </summary>
        Public Function OperatePress(requester As Object) As Task(Of Boolean) Implements ISwBrdOperable.OperatePress
            Dim tcs As New TaskCompletionSource(Of Boolean)
            Task.Run(Async Sub()
                         Try
                             tcs.TrySetResult(Await OperatePressOnCtc(requester))
                         Catch ex As Exception
                             tcs.TrySetException(ex)
                         End Try
                     End Sub)
            Return tcs.Task
        End Function

        ''' <summary>
        ''' Only raises the script event. Pressing never changes the aspect, and the result is
        ''' always True.
        ''' </summary>
        Public Async Function OperatePressOnCtc(requester As Object) As Task(Of Boolean) Implements ISwBrdOperable.OperatePressOnCtc
            Dim args As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, requester)
            Await ScriptEventBinder.InvokeHandlersOnCtc(args)
            Return True
        End Function

        Public Function OperateRelease(requester As Object) As Task(Of Boolean) Implements ISwBrdOperable.OperateRelease
            Dim tcs As New TaskCompletionSource(Of Boolean)
            Task.Run(Async Sub()
                         Try
                             tcs.TrySetResult(Await OperateReleaseOnCtc(requester))
                         Catch ex As Exception
                             tcs.TrySetException(ex)
                         End Try
                     End Sub)
            Return tcs.Task
        End Function

        ''' <summary>
        ''' Steps: handlers run first, then a cancel check, then a state advance. A cancel still
        ''' returns True, so the caller treats the operation as handled rather than failed.
        ''' </summary>
        Public Async Function OperateReleaseOnCtc(requester As Object) As Task(Of Boolean) Implements ISwBrdOperable.OperateReleaseOnCtc
            Dim args As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, requester)
            Await ScriptEventBinder.InvokeHandlersOnCtc(args)
            If args.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", Me.ToString))
                Return True
            End If

            ' A Nothing result means no next state is available. The release still succeeds, with
            ' no aspect change.
            Dim nextState = States.NextState()
            If nextState Is Nothing Then Return True

            ' The state object is passed together with its own Name, so the aspect and the name
            ' given to SetAspectOnCtc always match.
            Return Await SetAspectOnCtc(nextState, nextState.Name, requester)
        End Function

#End Region

        ''' <summary>
        ''' Thread-pool wrapper for SetAspectOnCtc, with the same exception forwarding as
        ''' OperatePress.
        ''' </summary>
        Public Function SetAspect(aspect As ObjState, aspectName As String, requester As Object) As Task(Of Boolean)
            Dim tcs As New TaskCompletionSource(Of Boolean)
            Task.Run(Async Sub()
                         Try
                             tcs.TrySetResult(Await SetAspectOnCtc(aspect, aspectName, requester))
                         Catch ex As Exception
                             tcs.TrySetException(ex)
                         End Try
                     End Sub)
            Return tcs.Task
        End Function

    End Class

End Namespace
