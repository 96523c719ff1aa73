#Region " Imports "
Imports RRAutoLib.Scripting
#End Region

Namespace CTC

#Region " Signal "
    ''' <summary>
    ''' Signals are CTC objects that are used for controlling train movements.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public NotInheritable Class Signal
        Inherits CtcObjectBase
        Implements IPkStates
        Implements ITopLayer
        Implements Scripting.ISupportsScriptEvents
        Implements ISwBrdOperable

        ''' <summary>
        ''' Every new signal starts at (1, 1) with an empty list of aspects; the host adds the aspects to States.
        ''' </summary>
        Public Sub New()
            _sctLocation = New Location(1, 1)
            _objStates = New PkStatesList With {._objParent = Me}
        End Sub

#Region " Custom Constructor "

        ''' <exclude />
        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)

            Select Case CtcService.SerializationContent

                Case SerializationContent.Definition
                    _sctLocation = DirectCast(info.GetValue("Location", GetType(Object)), Location)
                    _objStates = DirectCast(info.GetValue("States", GetType(Object)), PkStatesList)

                Case SerializationContent.State
                    ' As for a turnout, the saved aspect goes into the live signal with the same ID.
                    Dim objSignal As Signal = CtcService.Signals(ID)
                    If objSignal IsNot Nothing Then
                        objSignal.States._bytCurrentState = info.GetByte("CurrentState")
                        objSignal.States._enuDisposition = CType(info.GetValue("Disposition", GetType(Object)), PkStatesList.StateDisposition)
                    End If

            End Select

        End Sub

        ''' <exclude />
        <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
        Protected Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)

            Select Case CtcService.SerializationContent

                Case SerializationContent.Definition
                    info.AddValue("Location", _sctLocation)
                    info.AddValue("States", _objStates)

                Case SerializationContent.State
                    info.AddValue("CurrentState", _objStates._bytCurrentState)
                    info.AddValue("Disposition", CByte(If(_objStates._enuDisposition = PkStatesList.StateDisposition.Pending, PkStatesList.StateDisposition.Set, _objStates._enuDisposition)))

            End Select

        End Sub

#End Region

#Region " CtcObjectBase Implementation "

        ''' <exclude />
        Friend Overrides Sub PostDeserialize()
            MyBase.PostDeserialize()
            If CtcService.SerializationContent = SerializationContent.Definition Then _objStates.PostDeserialize()
        End Sub

        ''' <exclude />
        Friend Overrides Sub Initialize()
            MyBase.Initialize()
            If CtcService.SerializationContent = SerializationContent.Definition Then
                _objStates._objParent = Me
                _objStates.Initialize()
            End If
            InitStoredState()
        End Sub

        ''' <exclude />
        Public Overrides Sub DeleteSelf()
            MyBase.DeleteSelf()

            'Remove scripts bound to event on this object
            CtcService.EventScripts.RemoveEventsAssoc(Me)

            CtcService.Signals.Remove(Me)
        End Sub

        Public Overrides Function ToString() As String
            Return "Signal." & Name
        End Function

#End Region

#Region " Signal Properties "

        Private _sctLocation As Location

        Public Property Location As Location
            Get
                Return _sctLocation
            End Get
            Set(value As Location)
                'Throw exception if member of started association
                If CtcService.Signals.Contains(Me) Then CtcIsStartedException.Check()
                _sctLocation = value
            End Set
        End Property

        Private _objStates As PkStatesList

        ''' <inheritdoc />
        Public ReadOnly Property States As PkStatesList Implements IPkStates.States
            Get
                Return _objStates
            End Get
        End Property

        ''' <inheritdoc />
        Public ReadOnly Property State As PkStatesList.State Implements IPkStates.State
            Get
                Return States.Active
            End Get
        End Property

#End Region

#Region " Press, Release and Set Aspect "

        Private _objScriptEventBinder As New ScriptEventBinder(Me, "BeforeOperatePress", "BeforeOperateRelease")

        ''' <inheritdoc />
        Public ReadOnly Property ScriptEventBinder As ScriptEventBinder Implements ISupportsScriptEvents.ScriptEventBinder
            Get
                Return _objScriptEventBinder
            End Get
        End Property

        ''' <summary>
        ''' Marshals a request to Press the signal: its BeforeOperatePress scripts run.
        ''' </summary>
        Public Function Press(Optional sctCancelToken As Threading.CancellationToken = Nothing) As Task(Of Boolean) Implements ISwBrdOperable.Press
            If CtcService.IsCurrentThread Then Return OperatePressOnCtc(sctCancelToken)
            CtcIsStoppedException.Check()
            Dim sctTcs As New TaskCompletionSource(Of Boolean)()
            CtcService.Execute(Async Sub()
                                   Try
                                       sctTcs.TrySetResult(Await OperatePressOnCtc(sctCancelToken))
                                   Catch ex As Exception
                                       sctTcs.TrySetException(ex)
                                   End Try
                               End Sub)
            Return sctTcs.Task
        End Function

        ''' <summary>
        ''' Marshals a request to Release the signal: its BeforeOperateRelease scripts run, then it steps to its next aspect.
        ''' </summary>
        Public Function Release(Optional sctCancelToken As Threading.CancellationToken = Nothing) As Task(Of Boolean) Implements ISwBrdOperable.Release
            If CtcService.IsCurrentThread Then Return OperateReleaseOnCtc(sctCancelToken)
            CtcIsStoppedException.Check()
            Dim sctTcs As New TaskCompletionSource(Of Boolean)()
            CtcService.Execute(Async Sub()
                                   Try
                                       sctTcs.TrySetResult(Await OperateReleaseOnCtc(sctCancelToken))
                                   Catch ex As Exception
                                       sctTcs.TrySetException(ex)
                                   End Try
                               End Sub)
            Return sctTcs.Task
        End Function

        ''' <summary>
        ''' Marshals a request to set the signal to the named aspect.
        ''' </summary>
        ''' <returns>Returns <c>True</c> if the aspect was set, <c>False</c> if it was rejected or not sent.</returns>
        Public Function SetAspect(strAspectName As String, Optional sctCancelToken As Threading.CancellationToken = Nothing) As Task(Of Boolean)
            If CtcService.IsCurrentThread Then Return SetAspectOnCtc(_objStates(strAspectName), strAspectName, sctCancelToken)
            CtcIsStoppedException.Check()
            Dim sctTcs As New TaskCompletionSource(Of Boolean)()
            CtcService.Execute(Async Sub()
                                   Try
                                       sctTcs.TrySetResult(Await SetAspectOnCtc(_objStates(strAspectName), strAspectName, sctCancelToken))
                                   Catch ex As Exception
                                       sctTcs.TrySetException(ex)
                                   End Try
                               End Sub)
            Return sctTcs.Task
        End Function

#End Region


        ''' <summary>
        ''' Runs the BeforeOperatePress script handlers.
        ''' </summary>
        ''' <returns>Always True.</returns>
        ''' <remarks></remarks>
        Private Async Function OperatePressOnCtc(sctCancelToken As Threading.CancellationToken) As Task(Of Boolean)
            Dim sctEventArgs As New Scripting.ScriptEventArgs(Me, "BeforeOperatePress", Nothing, sctCancelToken)
            ' Press only runs the handlers. A cancel request set here is never read, and the
            ' result is always True.
            Await ScriptEventBinder.InvokeHandlersOnCtc(sctEventArgs)
            Return True
        End Function


        ''' <summary>
        ''' Runs the BeforeOperateRelease script handlers, then sets the next aspect unless a handler canceled the operation.
        ''' </summary>
        ''' <returns>The result of setting the next aspect, or True if there is none or the operation was canceled.</returns>
        ''' <remarks></remarks>
        Private Async Function OperateReleaseOnCtc(sctCancelToken As Threading.CancellationToken) As Task(Of Boolean)
            Dim sctEventArgs As New Scripting.ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, sctCancelToken)
            Await ScriptEventBinder.InvokeHandlersOnCtc(sctEventArgs)
            ' Cancellation is read only after all handlers have finished. A canceled release still
            ' returns True, so callers cannot tell it from a completed one. The posted message is
            ' the only trace of the cancel.
            If sctEventArgs.ReqCancel.Value Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"Native operation for [{ToString()}] was canceled by user script.")
                Return True
            End If
            ' If there is no next aspect, nothing is set and True is returned.
            Dim objState As PkStatesList.State = States.Next
            If objState IsNot Nothing Then
                ' The symbol's own name is passed as the state name, so validation receives a
                ' matching symbol and name.
                Return Await SetAspectOnCtc(objState, objState.Name, sctCancelToken) ' set next state
            End If
            Return True
        End Function


        ''' <summary>
        ''' Validates the given aspect and, if valid, performs it.
        ''' </summary>
        ''' <returns>The result of performing the aspect, or False if it is not valid.</returns>
        ''' <remarks></remarks>
        Private Async Function SetAspectOnCtc(objState As PkStatesList.State, strStateName As String, sctCancelToken As Threading.CancellationToken) As Task(Of Boolean)
            ' Perform runs only after validation succeeds. A rejected aspect returns False and
            ' SetStatePerform is never called.
            If Await _objStates.SetStateValidate(objState, strStateName, sctCancelToken) Then
                Return Await _objStates.SetStatePerform(objState, False, sctCancelToken)
            End If
            Return False
        End Function

    End Class




#End Region

#Region " Accessory "

    ''' <summary>
    ''' Accessories are CTC objects like indicators, valves, controllers, etc., that have states of aspects.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public NotInheritable Class Accessory
        Inherits CtcObjectBase
        Implements IPkStates
        Implements Scripting.ISupportsScriptEvents

        ''' <summary>
        ''' Every new accessory starts with an empty list of states; the host adds the states to States.
        ''' </summary>
        Public Sub New()
            _objStates = New PkStatesList With {._objParent = Me}
        End Sub

#Region " Custom Constructor "

        ''' <exclude />
        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)

            Select Case CtcService.SerializationContent

                Case SerializationContent.Definition
                    _objStates = DirectCast(info.GetValue("States", GetType(Object)), PkStatesList)

                Case SerializationContent.State
                    ' As for a turnout, the saved state goes into the live accessory with the same ID.
                    Dim objAccessory As Accessory = CtcService.Accessories(ID)
                    If objAccessory IsNot Nothing Then
                        objAccessory.States._bytCurrentState = info.GetByte("CurrentState")
                        objAccessory.States._enuDisposition = CType(info.GetValue("Disposition", GetType(Object)), PkStatesList.StateDisposition)
                    End If

            End Select

        End Sub

        ''' <exclude />
        <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
        Protected Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)

            Select Case CtcService.SerializationContent

                Case SerializationContent.Definition
                    info.AddValue("States", _objStates)

                Case SerializationContent.State
                    info.AddValue("CurrentState", _objStates._bytCurrentState)
                    info.AddValue("Disposition", CByte(If(_objStates._enuDisposition = PkStatesList.StateDisposition.Pending, PkStatesList.StateDisposition.Set, _objStates._enuDisposition)))

            End Select

        End Sub

#End Region

#Region " CtcObjectBase Implementation "

        ''' <exclude />
        Friend Overrides Sub PostDeserialize()
            MyBase.PostDeserialize()
            If CtcService.SerializationContent = SerializationContent.Definition Then _objStates.PostDeserialize()
        End Sub

        ''' <exclude />
        Friend Overrides Sub Initialize()
            MyBase.Initialize()
            If CtcService.SerializationContent = SerializationContent.Definition Then
                _objStates._objParent = Me
                _objStates.Initialize()
            End If
            InitStoredState()
        End Sub

        ''' <exclude />
        Public Overrides Sub DeleteSelf()
            MyBase.DeleteSelf()

            'Remove scripts bound to event on this object
            CtcService.EventScripts.RemoveEventsAssoc(Me)

            CtcService.Accessories.Remove(Me)
        End Sub

        Public Overrides Function ToString() As String
            Return "Accessory." & Name
        End Function

#End Region

#Region " Accessory Properties "

        Private _objStates As PkStatesList

        ''' <inheritdoc />
        Public ReadOnly Property States As PkStatesList Implements IPkStates.States
            Get
                Return _objStates
            End Get
        End Property

        ''' <inheritdoc />
        Public ReadOnly Property State As PkStatesList.State Implements IPkStates.State
            Get
                Return States.Active
            End Get
        End Property

        ''' <summary>
        ''' An accessory has no script events of its own.
        ''' </summary>
        Private _objScriptEventBinder As New ScriptEventBinder(Me)

        ''' <inheritdoc />
        Public ReadOnly Property ScriptEventBinder As ScriptEventBinder Implements ISupportsScriptEvents.ScriptEventBinder
            Get
                Return _objScriptEventBinder
            End Get
        End Property

#End Region

#Region " Set State "

        ''' <summary>
        ''' Marshals a request to set the accessory to the named state.
        ''' </summary>
        ''' <returns>Returns <c>True</c> if the state was set, <c>False</c> if it was rejected or not sent.</returns>
        Public Function SetState(strStateName As String, Optional sctCancelToken As Threading.CancellationToken = Nothing) As Task(Of Boolean)
            If CtcService.IsCurrentThread Then Return SetStateOnCtc(_objStates(strStateName), strStateName, sctCancelToken)
            CtcIsStoppedException.Check()
            Dim sctTcs As New TaskCompletionSource(Of Boolean)()
            CtcService.Execute(Async Sub()
                                   Try
                                       sctTcs.TrySetResult(Await SetStateOnCtc(_objStates(strStateName), strStateName, sctCancelToken))
                                   Catch ex As Exception
                                       sctTcs.TrySetException(ex)
                                   End Try
                               End Sub)
            Return sctTcs.Task
        End Function

#End Region


        ''' <summary>
        ''' Validates the given state and, if valid, performs it.
        ''' </summary>
        ''' <returns>The result of performing the state, or False if it is not valid.</returns>
        ''' <remarks></remarks>
        Private Async Function SetStateOnCtc(objState As PkStatesList.State, strStateName As String, sctCancelToken As Threading.CancellationToken) As Task(Of Boolean)
            ' This uses the same validate-then-perform order as Signal.SetAspectOnCtc. An invalid
            ' state returns False without performing.
            If Await _objStates.SetStateValidate(objState, strStateName, sctCancelToken) Then
                Return Await _objStates.SetStatePerform(objState, False, sctCancelToken)
            End If
            Return False
        End Function

    End Class
#End Region

#Region " Label "
    ''' <summary>
    ''' Labels are similar to Signals, most often being used on other packages. The usage of this class in RocRail is very similar to Signals.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable>
    Public NotInheritable Class Label
        Inherits CtcObjectBase
        Implements ITopLayer
        Implements Scripting.ISupportsScriptEvents
        Implements ISwBrdOperable

        ''' <summary>
        ''' Every new label starts at (1, 1).
        ''' </summary>
        Public Sub New()
            _sctLocation = New Location(1, 1)
        End Sub

#Region " Custom Constructor "

        ''' <exclude />
        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            ' A label has no state: only its definition is saved.
            If CtcService.SerializationContent = SerializationContent.Definition Then
                _sctLocation = DirectCast(info.GetValue("Location", GetType(Object)), Location)
            End If
        End Sub

        ''' <exclude />
        <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
        Protected Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.GetObjectData(info, context)
            If CtcService.SerializationContent = SerializationContent.Definition Then info.AddValue("Location", _sctLocation)
        End Sub

#End Region

#Region " CtcObjectBase Implementation "

        ''' <exclude />
        Public Overrides Sub DeleteSelf()
            MyBase.DeleteSelf()

            'Remove scripts bound to event on this object
            CtcService.EventScripts.RemoveEventsAssoc(Me)

            CtcService.Labels.Remove(Me)
        End Sub

        Public Overrides Function ToString() As String
            Return "Label." & Name
        End Function

#End Region

#Region " Label Properties "

        Private _sctLocation As Location

        Public Property Location As Location
            Get
                Return _sctLocation
            End Get
            Set(value As Location)
                'Throw exception if member of started association
                If CtcService.Labels.Contains(Me) Then CtcIsStartedException.Check()
                _sctLocation = value
            End Set
        End Property

#End Region

#Region " Press and Release "

        Private _objScriptEventBinder As New ScriptEventBinder(Me, "BeforeOperatePress", "BeforeOperateRelease")

        ''' <inheritdoc />
        Public ReadOnly Property ScriptEventBinder As ScriptEventBinder Implements ISupportsScriptEvents.ScriptEventBinder
            Get
                Return _objScriptEventBinder
            End Get
        End Property

        ''' <summary>
        ''' Marshals a request to Press the label: its BeforeOperatePress scripts run.
        ''' </summary>
        Public Function Press(Optional sctCancelToken As Threading.CancellationToken = Nothing) As Task(Of Boolean) Implements ISwBrdOperable.Press
            If CtcService.IsCurrentThread Then Return OperatePressOnCtc(sctCancelToken)
            CtcIsStoppedException.Check()
            Dim sctTcs As New TaskCompletionSource(Of Boolean)()
            CtcService.Execute(Async Sub()
                                   Try
                                       sctTcs.TrySetResult(Await OperatePressOnCtc(sctCancelToken))
                                   Catch ex As Exception
                                       sctTcs.TrySetException(ex)
                                   End Try
                               End Sub)
            Return sctTcs.Task
        End Function

        ''' <summary>
        ''' Marshals a request to Release the label: its BeforeOperateRelease scripts run.
        ''' </summary>
        Public Function Release(Optional sctCancelToken As Threading.CancellationToken = Nothing) As Task(Of Boolean) Implements ISwBrdOperable.Release
            If CtcService.IsCurrentThread Then Return OperateReleaseOnCtc(sctCancelToken)
            CtcIsStoppedException.Check()
            Dim sctTcs As New TaskCompletionSource(Of Boolean)()
            CtcService.Execute(Async Sub()
                                   Try
                                       sctTcs.TrySetResult(Await OperateReleaseOnCtc(sctCancelToken))
                                   Catch ex As Exception
                                       sctTcs.TrySetException(ex)
                                   End Try
                               End Sub)
            Return sctTcs.Task
        End Function

#End Region


        ''' <summary>
        ''' Runs the BeforeOperatePress script handlers.
        ''' </summary>
        ''' <returns>
        ''' Always True.
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Private Async Function OperatePressOnCtc(sctCancelToken As Threading.CancellationToken) As Task(Of Boolean)
            Dim sctEventArgs As New Scripting.ScriptEventArgs(Me, "BeforeOperatePress", Nothing, sctCancelToken)
            ' As with Signal press, a cancel request from these handlers is never read.
            Await ScriptEventBinder.InvokeHandlersOnCtc(sctEventArgs)
            Return True
        End Function


        ''' <summary>
        ''' Runs the BeforeOperateRelease script handlers.
        ''' </summary>
        ''' <returns>
        ''' Always True.
        ''' </returns>
        ''' <remarks>
        ''' </remarks>
        Private Async Function OperateReleaseOnCtc(sctCancelToken As Threading.CancellationToken) As Task(Of Boolean)
            Dim sctEventArgs As New Scripting.ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, sctCancelToken)
            ' Unlike Signal release, nothing happens after the handlers. There is no aspect step,
            ' and ReqCancel is never checked.
            Await ScriptEventBinder.InvokeHandlersOnCtc(sctEventArgs)
            Return True
        End Function
    End Class
#End Region


End Namespace
