' Models a panel button whose on/off state is changed by press and release operations, depending
' on its behavior setting, or set directly. Press, Release and SetState run at once when called on
' the CTC thread; from any other thread they queue the work with CtcService.Execute and return a
' task that a TaskCompletionSource completes. Each operation raises script events through the
' binder: BeforeOperatePress or BeforeOperateRelease can cancel an operation, BeforeStateChange
' can cancel a change, and StateChanged follows a change that went through. Serialization writes
' either the definition fields or the runtime state, as CtcService.SerializationContent selects.
Imports System.Threading
Imports System.Runtime.Serialization
Imports RRAutoLib.Loconet
Imports RRAutoLib.Scripting

Namespace CTC
<Serializable()>
Public NotInheritable Class Button
    Inherits CtcObjectBase
    Implements ITopLayer, ISupportsScriptEvents, ISwBrdOperable

#Region "Type Definitions"
    ' ========================================================================
    ' Type Definitions
    ' ========================================================================

    Public Enum ButtonBehavior As Byte
        ''' <summary>
        ''' Press and release leave the state alone; only SetState changes it.
        ''' </summary>
        ManualState
        ''' <summary>
        ''' State goes On on press and Off on release.
        ''' </summary>
        PushState
        ''' <summary>
        ''' Press is ignored and each release flips the state.
        ''' </summary>
        ToggleState
    End Enum

    Public Enum ButtonLook As Byte
        PushGreen
        PushBlue
        PushRed
        PushYellow
    End Enum

#End Region ' Type Definitions

#Region "Member Variables"
    ' ========================================================================
    ' Member Variables
    ' ========================================================================

    Private _sctLocation As Location
    ''' <summary>
    ''' Default behavior, so a new button ignores press and release until configured.
    ''' </summary>
    Private _enuBehavior As ButtonBehavior = ButtonBehavior.ManualState
    Private _enuLook As ButtonLook = ButtonLook.PushGreen
    Private _sinDrawScale As Single = 1.0
    Private _enuCellAlign As Alignment = Alignment.MiddleCenter
    Private _sinAlignOffsetX As Single = 0.0
    Private _sinAlignOffsetY As Single = 0.0

    ''' <summary>
    ''' Runtime state; it is serialized only in State content and is cleared by Reset.
    ''' </summary>
    Private _enuState As OnOff = OnOff.Off

    ''' <summary>
    ''' The four names given here are the events that the operation methods below raise.
    ''' </summary>
    Private _objScriptEventBinder As New ScriptEventBinder(Me,
        New String() {"BeforeOperatePress", "BeforeOperateRelease",
            "BeforeStateChange", "StateChanged"})

#End Region ' Member Variables

#Region "Construction"
    ' ========================================================================
    ' Construction
    ' ========================================================================

    Public Sub New()
        ' A new button starts at location (1, 1).
        Me._sctLocation = New Location(1, 1)
    End Sub


    ''' <summary>
    ''' Serialization Constructor
    ''' </summary>
    Protected Sub New(info As SerializationInfo, context As StreamingContext)
        MyBase.New(info, context)


        ' One stream holds either the layout definition or the runtime state, never both, so
        ' reading follows the same switch as GetObjectData.
        Select Case CtcService.SerializationContent
            Case SerializationContent.Definition
                Me._sctLocation = CType(info.GetValue("Location", GetType(Object)), Location)
                ' GetValue throws when a key is absent, so a missing "Behavior" falls back to the
                ' "Type" key and sets CtcService.CompatibilityMode.
                Try
                    Me._enuBehavior = CType(info.GetValue("Behavior", GetType(Object)), ButtonBehavior)
                Catch
                    Me._enuBehavior = CType(info.GetValue("Type", GetType(Object)), ButtonBehavior)
                    CtcService.CompatibilityMode = True
                End Try
                ' A missing "Look" keeps the PushGreen default and also sets compatibility mode.
                Try
                    Me._enuLook = CType(info.GetValue("Look", GetType(Object)), ButtonLook)
                Catch
                    CtcService.CompatibilityMode = True
                End Try
                Me._sinDrawScale = CType(info.GetValue("DrawScale", GetType(Object)), Single)
                Me._enuCellAlign = CType(info.GetValue("CellAlign", GetType(Object)), Alignment)
                Me._sinAlignOffsetX = CType(info.GetValue("AlignOffsetX", GetType(Object)), Single)
                Me._sinAlignOffsetY = CType(info.GetValue("AlignOffsetY", GetType(Object)), Single)
            Case SerializationContent.State
                ' State is copied onto the already registered button with the same ID, not onto
                ' this new instance; if the lookup gives Nothing, the stored state is dropped.
                Dim objButton As Button = CtcService.Buttons(Me.ID)
                If objButton IsNot Nothing Then
                    objButton._enuState = CType(info.GetValue("State", GetType(Object)), OnOff)
                End If
        End Select

    End Sub

    Friend Overrides Sub Initialize()
        MyBase.Initialize()
        Me.InitStoredState()
    End Sub

    ''' <summary>
    ''' Link demand for the serialization formatter permission, so only callers holding it can call
    ''' this override directly.
    ''' </summary>
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
    Protected Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
        MyBase.GetObjectData(info, context)

        Select Case CtcService.SerializationContent
            Case SerializationContent.Definition
                info.AddValue("Location", Me._sctLocation)
                ' Enums are written as bytes; the constructor converts them back with CType.
                info.AddValue("Behavior", CByte(Me._enuBehavior))
                info.AddValue("Look", CByte(Me._enuLook))
                info.AddValue("DrawScale", Me._sinDrawScale)
                info.AddValue("CellAlign", CByte(Me._enuCellAlign))
                info.AddValue("AlignOffsetX", Me._sinAlignOffsetX)
                info.AddValue("AlignOffsetY", Me._sinAlignOffsetY)
            Case SerializationContent.State
                info.AddValue("State", CByte(Me._enuState))
        End Select
    End Sub

    ''' <summary>
    ''' Base cleanup runs first, then the button's event scripts and its registry entry are removed.
    ''' </summary>
    Public Overrides Sub DeleteSelf()
        MyBase.DeleteSelf()

        CtcService.EventScripts.RemoveEventsAssoc(Me)
        CtcService.Buttons.Remove(Me)
    End Sub


    ''' <summary>
    ''' This text names the button in every message that the state and operation methods post.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return "Button." & Me.Name
    End Function

#End Region ' Construction

#Region "Public Properties"
    ' ========================================================================
    ' Public Properties
    ' ========================================================================

    Public Property Location As Location
        Get
            Return Me._sctLocation
        End Get
        Set
            ' The check runs only for a button already in CtcService.Buttons, so a button not yet
            ' registered can be set up freely.
            If CtcService.Buttons.Contains(Me) Then
                CtcIsStartedException.Check()
            End If
            Me._sctLocation = value
        End Set
    End Property

    Public Property Behavior As ButtonBehavior
        Get
            Return Me._enuBehavior
        End Get
        Set
            If CtcService.Buttons.Contains(Me) Then
                CtcIsStartedException.Check()
            End If
            Me._enuBehavior = value
        End Set
    End Property

    Public Property Look As ButtonLook
        Get
            Return Me._enuLook
        End Get
        Set
            If CtcService.Buttons.Contains(Me) Then
                CtcIsStartedException.Check()
            End If
            Me._enuLook = value
        End Set
    End Property

    Public Property DrawScale As Single
        Get
            Return Me._sinDrawScale
        End Get
        Set(value As Single)
            If CtcService.Buttons.Contains(Me) Then
                CtcIsStartedException.Check()
            End If
            ' The value is clamped to 0.1 through 10 and rounded to six decimals: 0.05 becomes
            ' 0.1, 12 becomes 10, and 1.23456789 becomes 1.234568.
            Me._sinDrawScale = CSng(Math.Round(Math.Min(Math.Max(value, 0.1), 10.0), 6))
        End Set
    End Property

    Public Property CellAlign As Alignment
        Get
            Return Me._enuCellAlign
        End Get
        Set
            If CtcService.Buttons.Contains(Me) Then
                CtcIsStartedException.Check()
            End If
            Me._enuCellAlign = value
        End Set
    End Property

    Public Property AlignOffsetX As Single
        Get
            Return Me._sinAlignOffsetX
        End Get
        Set
            If CtcService.Buttons.Contains(Me) Then
                CtcIsStartedException.Check()
            End If
            Me._sinAlignOffsetX = value
        End Set
    End Property

    Public Property AlignOffsetY As Single
        Get
            Return Me._sinAlignOffsetY
        End Get
        Set
            If CtcService.Buttons.Contains(Me) Then
                CtcIsStartedException.Check()
            End If
            Me._sinAlignOffsetY = value
        End Set
    End Property


    ''' <summary>
    ''' Sets the state directly, without script events, a change notification or a message.
    ''' </summary>
    Public Sub Reset()
        If CtcService.Buttons.Contains(Me) Then
            CtcIsStartedException.Check()
        End If
        Me._enuState = OnOff.Off
    End Sub

#End Region ' Public Properties

#Region "Public Methods"
    ' ========================================================================
    ' Public Methods
    ' ========================================================================

    Public Function Press(Optional sctCancelToken As CancellationToken = Nothing) As Task(Of Boolean) _
            Implements ISwBrdOperable.Press

        ' On the CTC thread the operation's own task is returned, so the caller awaits it
        ' directly.
        If CtcService.IsCurrentThread Then

            Return Me.OperatePressOnCtc(sctCancelToken)

        Else

            ' Off the CTC thread, the Async Sub catches every exception and passes it into the
            ' returned task, so failures reach the caller instead of being lost inside the lambda.
            CtcIsStoppedException.Check()
            Dim nativeTaskSource As New TaskCompletionSource(Of Boolean)
            CtcService.Execute(
                Async Sub()
                    Try
                        nativeTaskSource.TrySetResult(Await Me.OperatePressOnCtc(sctCancelToken))
                    Catch ex As Exception
                        nativeTaskSource.TrySetException(ex)
                    End Try
                End Sub)
            Return nativeTaskSource.Task

        End If

    End Function

    Public Function Release(Optional sctCancelToken As CancellationToken = Nothing) As Task(Of Boolean) _
            Implements ISwBrdOperable.Release

        If CtcService.IsCurrentThread Then

            Return Me.OperateReleaseOnCtc(sctCancelToken)

        Else

            ' Same marshalling as Press, only the release operation is queued.
            CtcIsStoppedException.Check()
            Dim nativeTaskSource As New TaskCompletionSource(Of Boolean)
            CtcService.Execute(
                Async Sub()
                    Try
                        nativeTaskSource.TrySetResult(Await Me.OperateReleaseOnCtc(sctCancelToken))
                    Catch ex As Exception
                        nativeTaskSource.TrySetException(ex)
                    End Try
                End Sub)
            Return nativeTaskSource.Task

        End If

    End Function

    ''' <summary>
    ''' Maps a press or release to a state change according to the behavior setting. With
    ''' ToggleState and state On, a press returns a completed task, and the release calls
    ''' SetStateOnCtc(Off).
    ''' </summary>
    Private Function OperateOnCtc(blnPress As Boolean, sctCancelToken As CancellationToken) As Task

        Select Case _enuBehavior
            Case ButtonBehavior.PushState
                Return Me.SetStateOnCtc(If(blnPress, OnOff.[On], OnOff.Off), sctCancelToken)
            Case ButtonBehavior.ToggleState
                ' With ToggleState a press falls through to the completed task.
                If Not blnPress Then Return Me.SetStateOnCtc(If(Me._enuState = OnOff.On, OnOff.Off, OnOff.On), sctCancelToken)
            Case Else
        End Select
        ' Already completed task for every case that does not change the state.
        Return Task.FromResult(0)
    End Function

    Public ReadOnly Property State As OnOff
        Get
            Return Me._enuState
        End Get
    End Property

    ''' <summary>
    ''' Bypasses the behavior setting and the BeforeOperate events, but still raises
    ''' BeforeStateChange and StateChanged through SetStateOnCtc.
    ''' </summary>
    Public Function SetState(enuState As OnOff, Optional sctCancelToken As CancellationToken = Nothing) As Task

        If CtcService.IsCurrentThread Then

            Return Me.SetStateOnCtc(enuState, sctCancelToken)

        Else

            CtcIsStoppedException.Check()
            ' The Boolean result only completes the task; the returned Task carries no value.
            Dim nativeTaskSource As New TaskCompletionSource(Of Boolean)
            CtcService.Execute(
                Async Sub()
                    Try
                        Await Me.SetStateOnCtc(enuState, sctCancelToken)
                        nativeTaskSource.TrySetResult(True)
                    Catch ex As Exception
                        nativeTaskSource.TrySetException(ex)
                    End Try
                End Sub)
            Return nativeTaskSource.Task

        End If

    End Function

#End Region ' Public Methods

#Region "ISwBrdOperable Implementation"
    ' ========================================================================
    ' ISwBrdOperable Implementation
    ' ========================================================================

    Private Async Function OperatePressOnCtc(sctCancelToken As CancellationToken) As Task(Of Boolean)
        ' Handlers may set ReqCancel on these args to stop the press before the behavior is
        ' applied.
        Dim sctEventArgs As New ScriptEventArgs(Me, "BeforeOperatePress", Nothing, sctCancelToken)
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(sctEventArgs)
        If sctEventArgs.ReqCancel.Value Then
            CtcService.PostMessage(CtcService.MessageCat.Native, "Native operation for [" & Me.ToString & "] was " &
                "canceled by user script.")
            ' Every path returns True, canceled or not, so the result does not report whether the
            ' state changed.
            Return True
        End If

        Await Me.OperateOnCtc(True, sctCancelToken)

        Return True
    End Function

    Private Async Function OperateReleaseOnCtc(sctCancelToken As CancellationToken) As Task(Of Boolean)
        ' Release counterpart of the press path, with the same cancel rule and the same True
        ' result.
        Dim sctEventArgs As New ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, sctCancelToken)
        Await Me.ScriptEventBinder.InvokeHandlersOnCtc(sctEventArgs)
        If sctEventArgs.ReqCancel.Value Then
            CtcService.PostMessage(CtcService.MessageCat.Native, "Native operation for [" & Me.ToString & "] was " &
                "canceled by user script.")
            Return True
        End If

        Await Me.OperateOnCtc(False, sctCancelToken)

        Return True
    End Function

    Private Async Function SetStateOnCtc(enuState As OnOff, sctCancelToken As CancellationToken) As Task
        ' Setting the current state raises no events and only posts an "already set" message.
        If enuState <> Me._enuState Then

            ' The requested state goes into the event args, so handlers can inspect it before it
            ' is applied.
            Dim sctEventArgs As New ScriptEventArgs(Me, "BeforeStateChange", enuState, sctCancelToken)
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(sctEventArgs)
            If sctEventArgs.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, "[" & Me.ToString & "] state change was " &
                    "canceled by user script.")
                Return
            End If

            ' State is stored before the notification, the message and StateChanged, so all of
            ' them see the new value.
            Me._enuState = enuState
            Me.NotifyObjectChanged(Me)

            CtcService.PostMessage(CtcService.MessageCat.Native, "[" & Me.ToString & "] has been set to " &
                "[" & Me._enuState.ToString & "].")

            ' ReqCancel on these args is never read, so a StateChanged handler cannot undo the
            ' change.
            Await Me.ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "StateChanged", Nothing, sctCancelToken))

        Else
            CtcService.PostMessage(CtcService.MessageCat.Native, "[" & Me.ToString & "] already " &
                "set to [" & Me._enuState.ToString & "].")
        End If

    End Function

#End Region ' ISwBrdOperable Implementation

#Region "ISupportsScriptEvents Implementation"
    ' ========================================================================
    ' ISupportsScriptEvents Implementation
    ' ========================================================================

    Public ReadOnly Property ScriptEventBinder As ScriptEventBinder Implements ISupportsScriptEvents.ScriptEventBinder
        Get
            ' The same binder instance serves the whole life of the button.
            Return Me._objScriptEventBinder
        End Get
    End Property

#End Region ' ISupportsScriptEvents Implementation

End Class
End Namespace
