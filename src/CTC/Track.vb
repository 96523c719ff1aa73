Option Strict On
Option Explicit On
Option Infer Off

Imports System.Runtime.Serialization
Imports System.Security.Permissions

Namespace CTC

    ''' <summary>
    ''' Represents a track.
    ''' </summary>
    ''' <remarks>
    ''' This object can be used to represent track of various kinds (plain track, crossings, and turnouts), or simply leave the track type unspecified but is a detectable physical block on the layout.
    ''' </remarks>
    <Serializable()>
    Partial Public NotInheritable Class Track
        Inherits CtcObjectBase
        Implements ILocation, Scripting.ISupportsScriptEvents, IPkStates, ISwBrdOperable

        ''' <summary>
        ''' Every new track starts at (1, 1), even when it will be given a location right away.
        ''' </summary>
        Public Sub New()
            'We need an initial location, otherwise Object Inspector will toss a fit when attempting to create an instance
            _sctLocation = New Location(1, 1)
        End Sub

        Public Sub New(enuType As TrackType, bytOrientation As Byte)
            Me.New()
            _enuType = enuType
            ' A turnout type gets its (empty) states list here; the host adds the states to it.
            If enuType >= TrackType.TurnoutLeft Then _objStates = New PkStatesList With {._objParent = Me}
            ' Going through the property applies the 1–8 range check. The started check is skipped
            ' because a new track is not yet in CtcService.Tracks.
            Orientation = bytOrientation
        End Sub

#Region " Custom Constructor "

        ''' <exclude />
        ''' <remarks>
        ''' This member overrides an otherwise auto-generated implementation.  
        ''' This is needed because of dependencies in Track on the presence of the Block object, which itself depends
        ''' on the previous OR next deserialization of track objects.
        ''' </remarks>
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            ' This runs first because the State branch looks up the track by ID, and this class
            ' never assigns ID itself.
            MyBase.New(info, context)

            ' The branch is chosen by the service-wide SerializationContent mode, not by anything
            ' in the stream, so the reader and the writer must run under the same mode or the keys
            ' will not match.
            Select Case CtcService.SerializationContent

                Case SerializationContent.Definition
                    _sctLocation = DirectCast(info.GetValue("Location", GetType(Object)), Location)
                    _enuType = CType(info.GetValue("Type", GetType(Object)), TrackType)
                    _bytOrientation = info.GetByte("Orientation")
                    _objBlock = DirectCast(info.GetValue("Block", GetType(Object)), Block)
                    _objStates = DirectCast(info.GetValue("States", GetType(Object)), PkStatesList)

                Case SerializationContent.State
                    ' A State stream does not produce a usable track. The saved switch state is
                    ' copied into the live track with the same ID that is already registered, and
                    ' this new instance is left almost empty.
                    Dim objTrack As Track = CtcService.Tracks(ID)
                    ' If there is no registered track with that ID, or it is plain track, the
                    ' saved state values are dropped without an error.
                    If objTrack IsNot Nothing AndAlso objTrack.IsTurnout Then
                        objTrack.States._bytCurrentState = info.GetByte("CurrentState")
                        objTrack.States._enuDisposition = CType(info.GetValue("Disposition", GetType(Object)), PkStatesList.StateDisposition)
                    End If

            End Select

        End Sub

        ''' <exclude />
        ''' <remarks>
        ''' This member overrides an otherwise auto-generated implementation.  
        ''' </remarks>
        <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)>
        Protected Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)

            Select Case CtcService.SerializationContent

                Case SerializationContent.Definition
                    info.AddValue("Location", _sctLocation)
                    ' The type is stored as its underlying byte and converted back to TrackType
                    ' when read, so the order of the enum members is part of the saved format.
                    info.AddValue("Type", CByte(_enuType))
                    info.AddValue("Orientation", _bytOrientation)
                    info.AddValue("Block", _objBlock)
                    info.AddValue("States", _objStates)

                Case SerializationContent.State
                    ' Only turnouts write state, which matches the reader. Plain track adds no
                    ' keys in State mode.
                    If IsTurnout Then
                        info.AddValue("CurrentState", _objStates._bytCurrentState)
                        ' A change still pending when saved is written as Set, so a restore never
                        ' leaves a turnout waiting for a confirmation that will not come.
                        info.AddValue("Disposition", CByte(If(_objStates._enuDisposition = PkStatesList.StateDisposition.Pending, PkStatesList.StateDisposition.Set, _objStates._enuDisposition)))
                    End If

            End Select

        End Sub

#End Region

#Region " CtcObjectBase Implementation "

        ''' <exclude />
        Friend Overrides Sub PostDeserialize()
            MyBase.PostDeserialize()

            Select Case CtcService.SerializationContent

                ' Only a Definition load has a states list to fix up. A State load has nothing to
                ' do here.
                Case SerializationContent.Definition
                    'Only do this if it's a turnout
                    If IsTurnout Then
                        _objStates.PostDeserialize()
                    End If

                    'Otherwise, don't bother!

            End Select

        End Sub

        ''' <exclude />
        Friend Overrides Sub Initialize()
            MyBase.Initialize()

            Select Case CtcService.SerializationContent

                Case SerializationContent.Definition
                    'Only do if turnout
                    If IsTurnout Then
                        ' The states list is given its owning track before its own Initialize
                        ' runs.
                        _objStates._objParent = Me
                        _objStates.Initialize()
                    End If
                    'Either way, initialize stored state
                    InitStoredState()

                ' In State mode only turnouts carry saved state, so only they need their stored
                ' state reinitialised.
                Case SerializationContent.State
                    If IsTurnout Then
                        'Track state values are held in the Track state stack
                        InitStoredState()
                    End If
            End Select

        End Sub

        ''' <exclude />
        Public Overrides Sub DeleteSelf()
            MyBase.DeleteSelf()

            'Purge associations
            CtcService.Routes.RemoveTrackAssoc(Me)

            'Remove scripts bound to event on this object
            CtcService.EventScripts.RemoveEventsAssoc(Me)

            ' The track is removed from the registry after routes and event scripts have dropped
            ' their references to it.
            CtcService.Tracks.Remove(Me)

        End Sub

        Public Overrides Function ToString() As String
            If IsTurnout Then
                ' This text names the object in messages such as the script-cancel notice.
                Return "Turnout." & Name
            Else
                Return "Track." & Name
            End If
        End Function

#End Region

#Region " TrackType and Values "

        Private _enuType As TrackType = TrackType.TrackStraight

        ''' <summary>
        ''' These members are saved as bytes (TrackStraight = 0 ... TurnoutThreeWay = 10). Inserting
        ''' or reordering members changes the meaning of every saved layout.
        ''' </summary>
        Public Enum TrackType As Byte
            TrackStraight
            TrackCurved1
            TrackCurved2
            TrackCrossing1
            TrackCrossing2
            TrackTerminator
            TurnoutLeft
            TurnoutRight
            'Exotic turnouts
            TurnoutSingleSlip
            TurnoutDoubleSlip
            TurnoutThreeWay
        End Enum

        ''' <summary>
        ''' SetState(Byte) names a state value through this enum, so these positions are what map
        ''' byte values to names.
        ''' </summary>
        Public Enum TrackState As Byte
            NoState
            Straight
            Diverging
            Cross1
            Cross2
            Diverging1
            Diverging2
        End Enum

#End Region

#Region " Track Properties "

        Private _sctLocation As Location

        Public Property Location As Location Implements ILocation.Location
            Get
                Return _sctLocation
            End Get
            Set(value As Location)
                'Throw exception if member of started association
                If CtcService.Tracks.Contains(Me) Then CtcIsStartedException.Check()
                'Set value
                _sctLocation = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the type of the track object.
        ''' </summary>
        Public ReadOnly Property Type As TrackType
            Get
                Return _enuType
            End Get
        End Property

        ''' <summary>
        ''' The default of 3 lies inside the valid 1–8 range, so a track created without an
        ''' orientation still passes validation.
        ''' </summary>
        Private _bytOrientation As Byte = 3

        ''' <summary>
        ''' Gets or sets the track's orientation (symbol) in the range 1-8, inclusive.
        ''' </summary>
        Public Property Orientation As Byte
            Get
                Return _bytOrientation
            End Get
            Set(value As Byte)
                'Throw exception if member of started association
                If CtcService.Tracks.Contains(Me) Then CtcIsStartedException.Check()
                'Validate value
                If value < 1 Or value > 8 Then Throw New ArgumentOutOfRangeException(Nothing, "Invalid orientation. Valid values are 1-8.")
                'Set value
                _bytOrientation = value
            End Set
        End Property

        Private _objBlock As Block

        ''' <summary>
        ''' Gets or sets the block associated with the track object.
        ''' </summary>
        Public Property Block As Block
            Get
                Return _objBlock
            End Get
            Set(value As Block)
                'Throw exception if member of started association
                If CtcService.Tracks.Contains(Me) Then CtcIsStartedException.Check()
                'Set value
                _objBlock = value
            End Set
        End Property

        ''' <inheritdoc />
        Public ReadOnly Property States As PkStatesList Implements IPkStates.States
            Get
                Return _objStates
            End Get
        End Property
        Private _objStates As PkStatesList

        ''' <inheritdoc />
        Public ReadOnly Property State As PkStatesList.State Implements IPkStates.State
            Get
                Return States.Active
            End Get
        End Property

        ''' <summary>
        ''' Determines if the track is a turnout or not.
        ''' </summary>
        ''' <value></value>
        Public ReadOnly Property IsTurnout As Boolean
            Get
                ' Whether a track is a turnout depends only on whether it has a states list, not
                ' on Type. A TurnoutLeft without states counts as plain track everywhere in this
                ' class.
                Return _objStates IsNot Nothing
            End Get
        End Property

#End Region

#Region " Press and Release "

        ''' <exclude />
        Private _objScriptEventBinder As New Scripting.ScriptEventBinder(Me, "BeforeOperatePress", "BeforeOperateRelease")


        ''' <summary>
        ''' Marshals a request to Press the track object.
        ''' </summary>
        ''' <param name="sctCancelToken">A <see cref="System.Threading.CancellationToken">token</see> that can be used to request cancelation of the operation.</param>
        ''' <returns>A Task that will complete when the operation is complete.</returns>
        ''' <remarks>
        ''' The timing and results of this operation depend entirely upon the customer developer.  This call
        ''' is usually initiated via a Button, which will please the user greatly!
        ''' </remarks>
        Public Function Press(Optional sctCancelToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of Boolean) Implements ISwBrdOperable.Press

            ' On the CTC thread the work runs directly. From any other thread the service must be
            ' started, and the work is queued to the CTC thread.
            If CtcService.IsCurrentThread Then
                'We are already running on the CTC thread, no need to marshal!
                Return OperatePressOnCtc(sctCancelToken)
            Else
                'We must marshal to the CTC thread!
                'Make sure we're started
                CtcIsStoppedException.Check()
                'Marshal call to CTC thread
                Dim sctTcs As New Threading.Tasks.TaskCompletionSource(Of Boolean)()
                ' The caller's task finishes only when the CTC-side operation has finished and its
                ' result has been set here.
                CtcService.Execute(Async Sub()
                                       Try
                                           sctTcs.TrySetResult(Await OperatePressOnCtc(sctCancelToken))
                                       Catch ex As Exception
                                           sctTcs.TrySetException(ex)
                                       End Try
                                   End Sub)
                Return sctTcs.Task
            End If

        End Function

        ''' <summary>
        ''' Only to be called on CTC thread.
        ''' </summary>
        Private Async Function OperatePressOnCtc(sctCancelToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Boolean)
            'Execute scripts bound to this op
            Dim sctEventArgs As New Scripting.ScriptEventArgs(Me, "BeforeOperatePress", Nothing, sctCancelToken)
            ' Scripts run and are awaited before any native action, and they receive the caller's
            ' cancellation token.
            Await ScriptEventBinder.InvokeHandlersOnCtc(sctEventArgs)
            ' Press has no native action, so it reports True whatever the scripts did.
            Return True
        End Function

        ''' <summary>
        ''' Marshals a request to Release the track object.
        ''' </summary>
        ''' <param name="sctCancelToken">A <see cref="System.Threading.CancellationToken">token</see> that can be used to request cancelation of the operation.</param>
        ''' <remarks>
        ''' The timing and results of this operation depend entirely upon the customer developer.  This call
        ''' is usually initiated via a Button, which will please the user greatly!
        ''' </remarks>
        Public Function Release(Optional sctCancelToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of Boolean) Implements ISwBrdOperable.Release

            If CtcService.IsCurrentThread Then
                'We are already running on the CTC thread, no need to marshal!
                Return OperateReleaseOnCtc(sctCancelToken)
            Else
                'We must marshal to the CTC thread!
                'Make sure we're started
                CtcIsStoppedException.Check()
                'Marshal call to CTC thread
                Dim sctTcs As New Threading.Tasks.TaskCompletionSource(Of Boolean)()
                ' The caller's task completes with the result of the CTC-side release, including
                ' any state change it triggered.
                CtcService.Execute(Async Sub()
                                       Try
                                           sctTcs.TrySetResult(Await OperateReleaseOnCtc(sctCancelToken))
                                       Catch ex As Exception
                                           sctTcs.TrySetException(ex)
                                       End Try
                                   End Sub)
                Return sctTcs.Task
            End If

        End Function

        ''' <summary>
        ''' Only to be called on CTC thread.
        ''' </summary>
        Private Async Function OperateReleaseOnCtc(sctCancelToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Boolean)

            'Execute scripts bound to this op
            Dim sctEventArgs As New Scripting.ScriptEventArgs(Me, "BeforeOperateRelease", Nothing, sctCancelToken)
            Await ScriptEventBinder.InvokeHandlersOnCtc(sctEventArgs)

            If sctEventArgs.ReqCancel.Value Then

                'You may have noticed by now that an EventArgs object which has IsPostEventCancelable = True always
                'passes a BoolRef instance to the ReqCancel property... usually as <c>Nothing</c>.  In this case, we 
                'will be using this flag to determine if the pre-event scripts wish to cancel our native operation.
                'This gives the user the ability to veto standard track operations using script (aka a locking condition.)
                CtcService.PostMessage(CtcService.MessageCat.Native, String.Format("Native operation for [{0}] was canceled by user script.", ToString))

            Else
                'Perform native actions (legacy)
                If IsTurnout Then
                    'The common standard action is to step the state of the Track object itself.
                    Dim objState As PkStatesList.State = States.Next
                    ' This is already running on the CTC thread, so it calls SetStateOnCtc
                    ' directly instead of marshalling again. If there is no next state, nothing
                    ' changes and the result is True.
                    If objState IsNot Nothing Then Return Await SetStateOnCtc(objState, objState.Name, sctCancelToken)
                End If
            End If

            ' True is also returned when a script vetoed the operation or the track is not a
            ' turnout. The veto shows up only in the posted message.
            Return True

        End Function

#End Region

#Region " Set State "

        ''' <summary>
        ''' Marshals a request to set the state value for the cTrack to the specified value.
        ''' </summary>
        ''' <param name="bytStateValue">The new state value for the track.</param>
        ''' <param name="sctCancelToken">A <see cref="System.Threading.CancellationToken">token</see> that can be used to request cancelation of the operation.</param>
        ''' <returns>Returns <c>True</c> if the new state was set successfully, <c>False</c> if the operation was rejected by the current logic.</returns>
        ''' <remarks>
        ''' This version of the overloaded method is used to set states for tracks which have multiple active ready states defined.
        ''' </remarks>
        Public Function SetState(bytStateValue As Byte, Optional sctCancelToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of Boolean)
            ' Plain track has no states: the result is Nothing.
            If Not IsTurnout Then Return Nothing
            ' The key passed on is the enum name of the value, for example 2 becomes "Diverging".
            ' A value above 6 has no name, so 7 becomes "7".
            Return SetState(_objStates(bytStateValue), CType(bytStateValue, TrackState).ToString, sctCancelToken)
        End Function

        ''' <summary>
        ''' Marshals a request to set the state value for the cTracks to the specified value.
        ''' </summary>
        ''' <param name="strStateName">The name of the state to set.</param>
        ''' <param name="sctCancelToken">A <see cref="System.Threading.CancellationToken">token</see> that can be used to request cancelation of the operation.</param>
        ''' <returns>Returns <c>True</c> if the new state was set successfully, <c>False</c> if the operation was rejected by the current logic.</returns>
        ''' <remarks>
        ''' This version of the overloaded method is used to set states for tracks which have multiple active ready states defined.  Obviously, it's generally
        ''' recommended to utilize strings in this way for self-documented code.
        ''' </remarks>
        Public Function SetState(strStateName As String, Optional sctCancelToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of Boolean)
            ' Plain track has no states: the result is Nothing.
            If Not IsTurnout Then Return Nothing
            Return SetState(_objStates(strStateName), strStateName, sctCancelToken)
        End Function

        ''' <summary>
        ''' Marshals a request to set the state value for the cTracks to the specified value.
        ''' </summary>
        ''' <param name="objState">The state to set.</param>
        ''' <param name="sctCancelToken">A <see cref="System.Threading.CancellationToken">token</see> that can be used to request cancelation of the operation.</param>
        ''' <returns>Returns <c>True</c> if the new state was set successfully, <c>False</c> if the operation was rejected by the current logic.</returns>
        ''' <remarks>
        ''' This version of the overloaded method is used to set states for tracks which have multiple active ready states defined.
        ''' </remarks>
        Public Function SetState(objState As PkStatesList.State, Optional sctCancelToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of Boolean)
            Return SetState(objState, objState.Name, sctCancelToken)
        End Function

        ''' <summary>
        ''' Marshals a request to set the state value for the cTracks to the specified value.
        ''' </summary>
        ''' <param name="objState">The state to set.</param>
        ''' <param name="strGivenKey">The key given to the State to search by, whether name or generated by the enumerator.  Censored by logging as
        ''' being too verbose (largely redundant.)</param>
        ''' <param name="sctCancelToken">Used to signal a request for cancelation of the operation.</param>
        ''' <returns>Returns <c>True</c> if the new state was set successfully, <c>False</c> if the operation was rejected by the current logic.</returns>
        ''' <remarks>
        ''' This version of the overloaded method is used to set states for tracks which have multiple active ready states defined.
        ''' </remarks>
        Private Function SetState(objState As PkStatesList.State, strGivenKey As String, sctCancelToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Boolean)
            ' For plain track the result is Nothing rather than a completed task, so callers get
            ' no task to await.
            If Not IsTurnout Then Return Nothing
            If CtcService.IsCurrentThread Then
                'We are already running on the CTC thread, no need to marshal!
                Return SetStateOnCtc(objState, strGivenKey, sctCancelToken)
            Else
                'We must marshal to the CTC thread!
                'Make sure we're started
                CtcIsStoppedException.Check()
                'Marshal call to CTC thread
                Dim sctTcs As New Threading.Tasks.TaskCompletionSource(Of Boolean)()
                ' The caller's task completes with the result from the CTC side: False if
                ' validation or the client rejected the state.
                CtcService.Execute(Async Sub()
                                       Try
                                           sctTcs.TrySetResult(Await SetStateOnCtc(objState, strGivenKey, sctCancelToken))
                                       Catch ex As Exception
                                           sctTcs.TrySetException(ex)
                                       End Try
                                   End Sub)
                Return sctTcs.Task
            End If
        End Function

        ''' <summary>
        ''' Performs the final contact with the client/shared layout to implement the set state operation.
        ''' </summary>
        ''' <param name="objState">The state to set.</param>
        ''' <param name="strGivenKey">The key given to the State to search by, whether name or generated by the enumerator.  Censored by logging as
        ''' being too verbose (largely redundant.)</param>
        ''' <param name="sctCancelToken">Used to signal a request for cancelation of the operation.</param>
        ''' <returns>Returns <c>True</c> if the new state was set successfully, <c>False</c> if the operation was rejected by the current logic.</returns>
        ''' <remarks>
        ''' <note>Only to be called on CTC thread.</note>This version of the overloaded method is used to set states for tracks which have multiple active 
        ''' ready states defined.
        ''' </remarks>
        Private Async Function SetStateOnCtc(objState As PkStatesList.State, strGivenKey As String, sctCancelToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Boolean)

            'Set the state to the state controls and validate purpose (make sure we aren't accessing a state on the wrong object!)
            If Not Await _objStates.SetStateValidate(objState, strGivenKey, sctCancelToken) Then Return False

            'Wait for client to confirm the state value, or reject it
            Return Await _objStates.SetStatePerform(objState, False, sctCancelToken)

        End Function

#End Region

#Region " Scripting "

        ''' <inheritdoc />
        Public ReadOnly Property ScriptEventBinder As Scripting.ScriptEventBinder Implements Scripting.ISupportsScriptEvents.ScriptEventBinder
            Get
                Return _objScriptEventBinder
            End Get
        End Property

#End Region

#Region " Cloning "

        ''' <exclude />
        Friend Overrides Function Clone() As Object

            'Clone the base object
            Dim objClone As Track = DirectCast(MyBase.Clone(), Track)

            'Clone states
            If States IsNot Nothing Then objClone._objStates = States.ShallowClone

            'Return clean clone
            Return objClone

        End Function

#End Region

    End Class

End Namespace
