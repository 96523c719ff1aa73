' Defines the signal and label objects that a switchboard or the CTC can press and release. The
' namespace, the base class, the state handling and the operate methods are compiled only in the
' SERVER build; otherwise Signal keeps only the ISwBrdOperable declaration. Both operate paths
' build ScriptEventArgs carrying the event name and traffic lock and await the script handlers
' through ScriptEventBinder. A signal release then advances the signal to the state manager's next
' aspect unless a script cancelled it, while a label only runs its scripts. Signal state changes
' follow the same validate-then-perform order as other state-holding objects.
Imports System.Threading.Tasks
Imports RRAutoLib.Scripting

#If SERVER Then
Namespace CTC
#End If

    ''' <summary>
    ''' Outside the SERVER build this class has no base type, and ISwBrdOperable is its only
    ''' implemented interface.
    ''' </summary>
    <Serializable()> _
    Public NotInheritable Class Signal
#If SERVER Then
        Inherits CtcObjectBase
        Implements IPkStates, ITopLayer, ISupportsScriptEvents
#End If
        Implements ISwBrdOperable

        Public Sub New()
        End Sub

#If SERVER Then
        Friend Sub New(ByVal cfg As SignalConfig, ByVal ctc As CtcMain)
            Me.InitializeObject(SignalConfig.SignalsTableName, cfg, ctc)
        End Sub


        ''' <summary>
        ''' Not serialized; it stays Nothing until something assigns it after deserialization, so
        ''' States and SetState depend on that step.
        ''' </summary>
        <NonSerialized()> _
        Private _objStates As PkStateManager

        Public ReadOnly Property States() As PkStateManager Implements IPkStates.States
            Get
                Return Me._objStates
            End Get
        End Property

        Public Async Function SetState( _
                                        ByVal strAspect As String, _
                                        ByVal dctScriptAccessory As Scripting.ScriptAccessoryList, _
                                        ByVal tl As TrafficLocks.TrafficLock _
                                        ) As Task(Of Boolean) Implements IPkStates.SetState

            Dim res = Await Me._objStates.SetStateValidate(strAspect, tl, dctScriptAccessory)

            ' The aspect is applied only if validation against the lock and script accessories
            ' succeeds; otherwise False is returned and nothing changes.
            If res Then
                res = Await Me._objStates.SetStatePerform(strAspect, False, dctScriptAccessory)
            End If

            Return res

        End Function
#End If

#If SERVER Then

        Event BeforeOperatePress As BeforeOperatePress Implements ITopLayer.BeforeOperatePress

        Event BeforeOperateRelease As BeforeOperateRelease Implements ITopLayer.BeforeOperateRelease

        Public Async Function OperatePressOnCtc( _
                                            ByVal tl As TrafficLocks.TrafficLock _
                                       ) As Task(Of Boolean) Implements ITopLayer.OperatePressOnCtc, ISwBrdOperable.OperatePressOnCtc

            ' Press only notifies scripts: any cancel request they set is ignored and the result
            ' is always True.
            Dim args As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, tl)
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(args)

            Return True

        End Function

        Public Async Function OperateReleaseOnCtc( _
                                             ByVal tl As TrafficLocks.TrafficLock _
                                            ) As Task(Of Boolean) Implements ITopLayer.OperateReleaseOnCtc, ISwBrdOperable.OperateReleaseOnCtc

            Dim args As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, tl)
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(args)

            ' ReqCancel is read after every handler has finished, so any handler can stop the
            ' native step; a cancel is reported as a message but still returns True.
            If args.ReqCancel.Value Then
                PostMessage(MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", Me.ToString))
            Else
                ' If the state manager has no next aspect, the release does nothing further and
                ' returns True; otherwise the caller gets the result of SetAspectOnCtc.
                Dim objNextState = Me.States.NextState
                If objNextState IsNot Nothing Then
                    Return Await Me.SetAspectOnCtc(objNextState, objNextState.Name, tl)
                End If
            End If

            Return True

        End Function
#End If


    End Class


    <Serializable()> _
    Public NotInheritable Class Label
        Inherits CtcObjectBase
        Implements ITopLayer, ISupportsScriptEvents, ISwBrdOperable

        Public Sub New()

        End Sub

#If SERVER Then

        Friend Sub New(ByVal cfg As SwitchBoards.LabelConfig, ByVal ctc As CtcMain)
            Me.InitializeObject(SwitchBoards.LabelConfig.LabelTableName, cfg, ctc)
        End Sub

        Event BeforeOperatePress As BeforeOperatePress Implements ITopLayer.BeforeOperatePress

        Event BeforeOperateRelease As BeforeOperateRelease Implements ITopLayer.BeforeOperateRelease

        Public Async Function OperatePressOnCtc( _
                                            ByVal tl As RRAutoLib.CTC.TrafficLocks.TrafficLock _
                                       ) As Task(Of Boolean) Implements ITopLayer.OperatePressOnCtc, ISwBrdOperable.OperatePressOnCtc

            ' Labels have no states, so both press and release just run the script handlers and
            ' return True.
            Dim args As New RRAutoLib.Scripting.ScriptEventArgs(Me, "BeforeOperatePress", Nothing, tl)
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(args)

            Return True

        End Function

        Public Async Function OperateReleaseOnCtc(ByVal tl As RRAutoLib.CTC.TrafficLocks.TrafficLock) As System.Threading.Tasks.Task(Of Boolean) Implements ITopLayer.OperateReleaseOnCtc, ISwBrdOperable.OperateReleaseOnCtc

            Dim args As New RRAutoLib.Scripting.ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, tl)
            ' Unlike Signal, ReqCancel is not examined here, because there is no native action to
            ' cancel.
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(args)

            Return True

        End Function
#End If

    End Class

#If SERVER Then
End Namespace

#End If
