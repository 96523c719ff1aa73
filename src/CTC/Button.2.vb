' Push-button CTC object whose script-facing operate and set-state calls are queued onto the CTC
' thread through CtcService.ExecuteOnCtc. Each of those calls returns a task tied to a
' TaskCompletionSource that the queued work completes. On the CTC thread, press and release first
' raise a Before script event whose handlers can cancel the native operation through ReqCancel;
' otherwise they hand off to OperateOnCtc with True for press and False for release. State changes
' go through SetStateOnCtc, which raises BeforeStateChange before assigning _enuState and
' StateChanged after it. ArmPauseMs holds a press-to-release delay in a serialized field.
Imports System.Threading
Imports System.Xml.Serialization
Imports RRAutoLib.Scripting

Namespace CTC

    ''' <summary>
    ''' Push button
    ''' </summary>
    <Serializable()> Partial Public NotInheritable Class Button : Inherits CtcObjectBase : Implements ITopLayer, ISwBrdOperable, ISupportsScriptEvents

#Region " Fields "

        Public Event PressOperated() Implements ISwBrdOperable.PressOperated

        Public Event ReleaseOperated() Implements ISwBrdOperable.ReleaseOperated

        ' Serialized
        <XmlAttribute> Private _intArmPauseMs As Integer

#End Region ' Fields

#Region " Constructors "

        Public Sub New()
            Call MyBase.New()
        End Sub

#End Region ' Constructors

#Region " Run-Time Properties "

#Region " Custom Serialization "

        ''' <summary>
        ''' Serialization proxy for the state machine: the getter and setter delegate to the
        ''' base-class helpers, and the setter passes EnuButtonState.Idle to the helper along with
        ''' the incoming value.
        ''' </summary>
        <XmlAttribute()> _
        Public Property XmlStateMachine As CtcObjectState(Of Button, EnuButtonState)
            Get
                Return GetStateMachineCustomSerialization(Of Button, EnuButtonState)()
            End Get
            Set(value As CtcObjectState(Of Button, EnuButtonState))
                SetStateMachineCustomSerialization(Of Button, EnuButtonState)(value, EnuButtonState.Idle)
            End Set
        End Property

#End Region ' Custom Serialization

#End Region ' Run-Time Properties

#Region " Design-Time Properties "

        ''' <summary>
        ''' Time in mS to delay between pressing and releasing
        ''' </summary>
        Public Property ArmPauseMs As Integer
            Get
                Return _intArmPauseMs
            End Get
            Set(value As Integer)
                ' Zero is accepted. A value such as -1 falls into the first case and throws before
                ' anything is stored, so the previous value is kept.
                Select Case value
                    Case Is < 0
                        Throw New ArgumentOutOfRangeException( _
                            paramName:="ArmPauseMs", _
                            message:="Cannot be less than zero")
                    Case Else
                        _intArmPauseMs = value
                End Select
            End Set
        End Property

#End Region ' Design-Time Properties

#Region " Methods "

#Region " Script Method Wrappers "

        ''' <summary>
        ''' Operate button (push/pull switch or push-button)
        ''' </summary>
        <ScriptMethod()> _
        Public Function [Operate](enuPos As EnuButtonState) As Boolean Implements ISwBrdOperable.Operate
            ' Synchronous script entry point; its result is the OperateAsync result obtained
            ' through ForAwait.
            Return OperateAsync(enuPos). _
                ForAwait()
        End Function

        ''' <summary>
        ''' Operate button to pressed position
        ''' </summary>
        <ScriptMethod()> _
        Public Function OperatePress() As Boolean Implements ISwBrdOperable.OperatePress
            Return OperatePressAsync(). _
                ForAwait()
        End Function

        ''' <summary>
        ''' Operate button to released position
        ''' </summary>
        <ScriptMethod()> _
        Public Function OperateRelease() As Boolean Implements ISwBrdOperable.OperateRelease
            Return OperateReleaseAsync(). _
                ForAwait()
        End Function

        ''' <summary>
        ''' The calling thread only creates the completion source and queues work. The Boolean
        ''' result is set from the CTC thread once OperatePressOnCtc finishes, so the returned task
        ''' covers the whole script-event and operate sequence.
        ''' </summary>
        <ScriptMethod()> _
        Private Function OperatePressAsync(Optional objCaller As Object = Nothing) As Task(Of Boolean) Implements ISwBrdOperable.OperatePressAsync

            Dim objTcs As New TaskCompletionSource(Of Boolean)
            CtcService.ExecuteOnCtc(Async Sub() objTcs.TrySetResult(Await OperatePressOnCtc(objCaller)))
            Return objTcs.Task

        End Function

        <ScriptMethod()> _
        Private Function OperateReleaseAsync(Optional objCaller As Object = Nothing) As Task(Of Boolean) Implements ISwBrdOperable.OperateReleaseAsync

            Dim objTcs As New TaskCompletionSource(Of Boolean)
            ' Same pattern as the press path, routed to OperateReleaseOnCtc.
            CtcService.ExecuteOnCtc(Async Sub() objTcs.TrySetResult(Await OperateReleaseOnCtc(objCaller)))
            Return objTcs.Task

        End Function

        ''' <summary>
        ''' Set button state
        ''' </summary>
        Public Function SetStateAsync(enuState As EnuButtonState, objCaller As Object) As Task

            Dim objTcs As New TaskCompletionSource()
            ' The completion source is signaled only after SetStateOnCtc, including its script
            ' handlers, has finished on the CTC thread.
            CtcService.ExecuteOnCtc(Async Sub()
                                        Await SetStateOnCtc(enuState, objCaller)
                                        objTcs.TrySetResult()
                                    End Sub)
            Return objTcs.Task

        End Function

#End Region ' Script Method Wrappers

#Region " CTC Thread Methods "

        Private Async Function OperatePressOnCtc(objCaller As Object) As Task(Of Boolean)

            ' Handlers bound to BeforeOperatePress run first and may set ReqCancel. A cancel skips
            ' OperateOnCtc and posts a native message instead.
            Dim objArgs As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, objCaller)
            Await ScriptEventBinder.InvokeHandlersOnCtc(objArgs)
            If objArgs.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", Me.ToString()))
            Else
                Await OperateOnCtc(True, objCaller)
            End If
            ' True is returned whether or not a script canceled the press, so the result does not
            ' report cancellation.
            Return True

        End Function

        Private Async Function OperateReleaseOnCtc(objCaller As Object) As Task(Of Boolean)

            Dim objArgs As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, objCaller)
            Await ScriptEventBinder.InvokeHandlersOnCtc(objArgs)
            If objArgs.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", Me.ToString()))
            Else
                ' False selects the release direction in OperateOnCtc, mirroring True for press.
                Await OperateOnCtc(False, objCaller)
            End If
            Return True

        End Function

        Private Async Function SetStateOnCtc(enuState As EnuButtonState, objCaller As Object) As Task

            ' Requesting the current state only posts a message; no BeforeStateChange or
            ' StateChanged events are raised.
            If enuState <> _enuState Then
                ' The requested state is passed as the event argument, so BeforeStateChange
                ' handlers can inspect it before deciding whether to cancel.
                Dim objArgs As New ScriptEventArgs(Me, "BeforeStateChange", enuState, objCaller)
                Await ScriptEventBinder.InvokeHandlersOnCtc(objArgs)
                If objArgs.ReqCancel.Value Then
                    CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("[{0}] state change was canceled by user script.", Me.ToString()))
                Else
                    ' The field is updated before NotifyObjectChanged and StateChanged, so
                    ' listeners and script handlers see the new state. For example, a change from
                    ' Idle sets the field, notifies, posts the message and then raises
                    ' StateChanged.
                    _enuState = enuState
                    NotifyObjectChanged(Me)
                    CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("[{0}] has been set to [{1}].", Me.ToString(), _enuState.ToString()))
                    Await ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateChanged", Nothing, objCaller))
                End If
            Else
                CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("[{0}] already set to [{1}].", Me.ToString(), _enuState.ToString()))
            End If

        End Function

#End Region ' CTC Thread Methods

#End Region ' Methods

    End Class ' Button

End Namespace ' RRAutoLib.CTC
