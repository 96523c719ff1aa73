' Label is a switchboard-operable CTC object whose press and release actions do nothing on their
' own except raise script events. Each action has a direct "OnCtc" version that awaits the script
' handlers, plus a wrapper that runs that version on the thread pool and returns a
' TaskCompletionSource task. Its identity string ends in ".LBL" and drives Equals, and Control
' exposes the CTC control assigned to ctr.
Imports RRAutoLib.Scripting
Imports System.Threading.Tasks

Namespace CTC
    <Serializable>
    Public NotInheritable Class Label
        Inherits CtcObjectBase
        Implements Scripting.ISupportsScriptEvents
        Implements ITopLayer
        Implements ISwBrdOperable


        Property ScriptEventBinder As ScriptEventBinder = New Scripting.ScriptEventBinder(Me) Implements Scripting.ISupportsScriptEvents.ScriptEventBinder

        ''' <summary>
        ''' Returned as-is by Control, and Nothing until assigned.
        ''' </summary>
        Friend ctr As CtcControl

        Public ReadOnly Property Control As CtcControl Implements ITopLayer.Control
            Get
                Return ctr
            End Get
        End Property

        Public Overloads Overrides Function Equals(obj As Object) As Boolean
            Dim rhs As Label = TryCast(obj, Label)
            If rhs Is Nothing Then Return False

            Return Me.ToString = rhs.ToString
        End Function

        Public Overloads Overrides Function ToString() As String
            Return String.Format("{0}.LBL", MyBase.ToString)
        End Function


#Region "ISwBrdOperable"

        ''' <summary>
        ''' Runs OperatePressOnCtc on the thread pool and completes tcs with its result.
        ''' </summary>
        Public Function OperatePress(requester As Object) As Task(Of Boolean) Implements ISwBrdOperable.OperatePress
            Dim tcs As New TaskCompletionSource(Of Boolean)
            Task.Run(Async Sub() tcs.TrySetResult(Await OperatePressOnCtc(requester)))
            Return tcs.Task
        End Function

        ''' <summary>
        ''' Raises "BeforeOperatePress" with no extra payload and then reports True, whatever the
        ''' handlers did. A label has no native press action.
        ''' </summary>
        Public Async Function OperatePressOnCtc(requester As Object) As Task(Of Boolean) Implements ISwBrdOperable.OperatePressOnCtc
            Dim args As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, requester)
            Await ScriptEventBinder.InvokeHandlersOnCtc(args)
            Return True
        End Function

        Public Function OperateRelease(requester As Object) As Task(Of Boolean) Implements ISwBrdOperable.OperateRelease
            Dim tcs As New TaskCompletionSource(Of Boolean)
            Task.Run(Async Sub() tcs.TrySetResult(Await OperateReleaseOnCtc(requester)))
            Return tcs.Task
        End Function

        ''' <summary>
        ''' Same as the press path, but with "BeforeOperateRelease" and likewise always True.
        ''' </summary>
        Public Async Function OperateReleaseOnCtc(requester As Object) As Task(Of Boolean) Implements ISwBrdOperable.OperateReleaseOnCtc
            Dim args As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, requester)
            Await ScriptEventBinder.InvokeHandlersOnCtc(args)
            Return True
        End Function

#End Region

    End Class

End Namespace
