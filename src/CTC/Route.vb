' Sets, locks and unlocks a named group of track elements as one unit, where each element pairs a
' Track with the state that track should take. A Set, Lock or Unlock request made off the CTC
' thread is queued with CtcService.Execute, and its outcome is passed back through a
' TaskCompletionSource. On the CTC thread, SetRouteOnCtc checks the route state, validates
' turnouts and conflicts, raises the Before script event, then moves each turnout through Pending
' to Set or Locked. Serialization writes either the definition or the runtime state, chosen by
' CtcService.SerializationContent. Definition edits are guarded by CtcIsStartedException.Check.
Imports System.Collections
Imports System.Runtime.Serialization
Imports RRAutoLib.CTC

Namespace CTC
<Serializable> Public NotInheritable Class Route
    Inherits CtcObjectBase
  Implements Scripting.ISupportsScriptEvents

#Region "Declarations"

  ''' <summary>
  ''' When True, SetRouteOnCtc switches turnouts one at a time and awaits each; when False, it
  ''' starts them all and awaits them together.
  ''' </summary>
  Private _blnSerializeSwitching As Boolean
  ''' <summary>
  ''' Only stored and serialized here; nothing in this class reads it.
  ''' </summary>
  Private _srtLength As UShort
  Private _objRouteElements As RouteElementList
  ''' <summary>
  ''' Set and Lock hold this at Pending while they run; Lock ends at Locked, and Set and Unlock end
  ''' at Unlocked.
  ''' </summary>
  Private _enuState As RouteState = RouteState.Unlocked
  ''' <summary>
  ''' These names match what this class raises: "Before" plus the RouteAction name, and StateChanged
  ''' from SetStateAndInvoke.
  ''' </summary>
  Private _objScriptEventBinder As New Scripting.ScriptEventBinder(Me, {"BeforeSet", "BeforeLock", "BeforeUnlock", "StateChanged"})

  Friend Enum RouteAction As Byte
    [Set]
    [Lock]
    [Unlock]
  End Enum

#End Region

#Region "Serialization"

  Public Sub New()
    _objRouteElements = New RouteElementList
  End Sub

  Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    MyBase.New(info, context)
    Select Case CtcService.SerializationContent

      Case SerializationContent.Definition
        ' Data saved without the SerializeSwitching key makes GetBoolean throw; the flag then
        ' stays False and compatibility mode is switched on.
        Try
          _blnSerializeSwitching = info.GetBoolean("SerializeSwitching")
        Catch
          CtcService.CompatibilityMode = True
        End Try
        _srtLength = info.GetUInt16("Length")
        _objRouteElements = DirectCast(info.GetValue("RouteElements", GetType(Object)), RouteElementList)

      Case SerializationContent.State
        ' State content is applied to the route already registered under this ID, not to the
        ' instance being built; if no route has that ID, the state is dropped.
        Dim objRoute As Route = CtcService.Routes.Item(ID)
        If (objRoute IsNot Nothing) Then
          objRoute._enuState = CType(info.GetValue("State", GetType(Object)), RouteState)
        End If

    End Select
  End Sub

  Friend Overrides Sub Initialize()
    MyBase.Initialize()
    InitStoredState()
  End Sub

  <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
  Protected Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
    MyBase.GetObjectData(info, context)

    Select Case CtcService.SerializationContent

      Case SerializationContent.Definition
        info.AddValue("SerializeSwitching", _blnSerializeSwitching)
        info.AddValue("Length", _srtLength)
        info.AddValue("RouteElements", _objRouteElements)

      Case SerializationContent.State
        ' Stored as a Byte; the deserializing constructor casts it back to RouteState.
        info.AddValue("State", CType(_enuState, Byte))

    End Select
  End Sub

#End Region

#Region "Overrides"

  Public Overrides Sub DeleteSelf()
    MyBase.DeleteSelf()
    ' Script event associations are removed before the route leaves CtcService.Routes.
    CtcService.EventScripts.RemoveEventsAssoc(Me)
    CtcService.Routes.Remove(Me)
  End Sub

  Public Overrides Function ToString() As String
    Return "Route." & Name
  End Function

#End Region

#Region "Properties"

  Public Property SerializeSwitching() As Boolean
    Get
      Return _blnSerializeSwitching
    End Get
    Set(ByVal value As Boolean)
      ' The started check applies only once the route is registered, so an unregistered route (a
      ' new one or a clone) can be edited at any time.
      If CtcService.Routes.Contains(Me) Then CtcIsStartedException.Check()
      _blnSerializeSwitching = value
    End Set
  End Property

  Public Property Length() As UShort
    Get
      Return _srtLength
    End Get
    Set(ByVal value As UShort)
      If CtcService.Routes.Contains(Me) Then CtcIsStartedException.Check()
      _srtLength = value
    End Set
  End Property

  Public ReadOnly Property RouteElements() As RouteElementList
    Get
      Return _objRouteElements
    End Get
  End Property

  ''' <summary>
  ''' Returns True when any track in this route also appears in the other route, matched by Track
  ''' reference; for example, routes [A,B] and [B,C] intersect on B. With no match, or no elements,
  ''' the function falls through and returns False.
  ''' </summary>
  Public Function Intersects(ByVal objRoute As Route) As Boolean
    For Each objElement As RouteElement In _objRouteElements
      If objRoute.RouteElements.Contains(objElement.Track) Then
        Return True
      End If
    Next objElement
  End Function

#End Region

#Region "Methods"

  Public Sub Reset()
    'This method is used locally or in script to reset the route state. 
    'If the route is being set, it could cause undetermined behavior. For this reason, the application cannot be in the started state.
    If CtcService.Routes.Contains(Me) Then CtcIsStartedException.Check()
    ' Writes the field directly, so no StateChanged event is raised.
    _enuState = RouteState.Unlocked
  End Sub

  Public ReadOnly Property State() As RouteState
    Get
      Return _enuState
    End Get
  End Property

  ''' <summary>
  ''' Completes with True only if the action ran to the end, and with False if it was refused by a
  ''' state or validity check or canceled by a script.
  ''' </summary>
  Public Function [Set](Optional ByVal sctCancelToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of Boolean)
    Return SetRoute(RouteAction.Set, sctCancelToken)
  End Function

  Public Function Lock(Optional ByVal sctCancelToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of Boolean)
    Return SetRoute(RouteAction.Lock, sctCancelToken)
  End Function

  Public Function Unlock(Optional ByVal sctCancelToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of Boolean)
    Return SetRoute(RouteAction.Unlock, sctCancelToken)
  End Function

  Private Function SetRoute(ByVal enuAction As RouteAction, ByVal sctCancelToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Boolean)
    ' On the CTC thread the work runs directly; otherwise the result is bridged through a
    ' TaskCompletionSource, so exceptions inside the Async Sub reach the caller's task.
    If CtcService.IsCurrentThread Then
      Return SetRouteOnCtc(enuAction, sctCancelToken)
    Else
      CtcIsStoppedException.Check()
      Dim tcsTask As New Threading.Tasks.TaskCompletionSource(Of Boolean)
      CtcService.Execute(Async Sub()
                             Try
                                 tcsTask.TrySetResult(Await Me.SetRouteOnCtc(enuAction, sctCancelToken))
                             Catch ex As Exception
                                 tcsTask.TrySetException(ex)
                             End Try
                         End Sub)
      Return tcsTask.Task
    End If
  End Function

  ''' <summary>
  ''' StateChanged is raised only on a real change; otherwise an already-completed task is returned.
  ''' </summary>
  Private Function SetStateAndInvoke(ByVal enuState As RouteState, ByVal sctCancelToken As Threading.CancellationToken) As Threading.Tasks.Task
    If _enuState <> enuState Then
      _enuState = enuState
      Return ScriptEventBinder.InvokeHandlersOnCtc(New Scripting.ScriptEventArgs(Me, "StateChanged", Nothing, sctCancelToken))
    End If
    Return Threading.Tasks.Task.FromResult(0)
  End Function

#End Region

#Region "Script Event Binding"

  Public ReadOnly Property ScriptEventBinder As Scripting.ScriptEventBinder Implements Scripting.ISupportsScriptEvents.ScriptEventBinder
    Get
      Return _objScriptEventBinder
    End Get
  End Property

#End Region

#Region "Cloning"

  Friend Overrides Function Clone() As Object
    Dim objCloned As Route = CType(MyBase.Clone(), Route)
    ' A new list of cloned elements is built, so edits to the clone's element list do not reach
    ' the original; each cloned element still refers to the same Track.
    objCloned._objRouteElements = New RouteElementList
    For Each objElement As RouteElement In _objRouteElements
      objCloned._objRouteElements.Add(CType(objElement.Clone(), RouteElement))
    Next
    Return objCloned
  End Function

#End Region

#Region "RouteElementList Class"

  <Serializable> Public NotInheritable Class RouteElementList
    Implements IEnumerable, ISerializable

    ''' <summary>
    ''' Kept in insertion order, which is the order turnouts are switched when SerializeSwitching is
    ''' True.
    ''' </summary>
    Private _objElementsList As New List(Of RouteElement)

    Public Sub New()
    End Sub

    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      _objElementsList = DirectCast(info.GetValue("ElementsList", GetType(Object)), List(Of RouteElement))
    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
    Protected Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
      info.AddValue("ElementsList", _objElementsList)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return _objElementsList.GetEnumerator
    End Function

    ''' <summary>
    ''' Creates an element with no Track; one must be assigned before the route is set, because
    ''' SetRouteOnCtc reads Track.IsTurnout on every element.
    ''' </summary>
    Public Function Add() As RouteElement
      CtcIsStartedException.Check()
      Dim objElement As New RouteElement
      _objElementsList.Add(objElement)
      Return objElement
    End Function

    ''' <summary>
    ''' Unlike the other editing methods, this overload has no started check; Clone uses it to fill
    ''' the new list.
    ''' </summary>
    Public Sub Add(ByVal objRouteElement As RouteElement)
      _objElementsList.Add(objRouteElement)
    End Sub

    Public Sub Remove(ByVal objRouteElement As RouteElement)
      CtcIsStartedException.Check()
      _objElementsList.Remove(objRouteElement)
    End Sub

    Public Sub Remove(ByVal objTrack As Track)
      CtcIsStartedException.Check()
      Dim intIndex As Integer = 0
      ' The index advances only when nothing is removed, because RemoveAt shifts the later items
      ' down; removing A from [A,A,B] checks index 0 twice and leaves [B].
      While (intIndex < _objElementsList.Count)
        If _objElementsList.Item(intIndex).Track Is objTrack Then
          _objElementsList.RemoveAt(intIndex)
        Else
          intIndex += 1
        End If
      End While
    End Sub

    Public Sub Clear()
      CtcIsStartedException.Check()
      _objElementsList.Clear()
    End Sub

    Public Function Contains(ByVal objRouteElement As RouteElement) As Boolean
      Return _objElementsList.Contains(objRouteElement)
    End Function

    Public Function Contains(ByVal objTrack As Track) As Boolean
      Return (Item(objTrack) IsNot Nothing)
    End Function

    ''' <summary>
    ''' Returns the first element whose Track is the same reference, or Nothing when there is none.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal objTrack As Track) As RouteElement
      Get
        For Each objElement As RouteElement In _objElementsList
          If (objElement.Track Is objTrack) Then Return objElement
        Next objElement
      End Get
    End Property

    Default Public ReadOnly Property Item(ByVal intIndex As Integer) As RouteElement
      Get
        Return _objElementsList.Item(intIndex)
      End Get
    End Property

    Public ReadOnly Property Count() As Integer
      Get
        Return _objElementsList.Count
      End Get
    End Property

  End Class

#End Region

#Region "RouteElement Class"

  <Serializable> Public NotInheritable Class RouteElement
    Implements ICloneable, ISerializable

    Private _objTrack As Track
    Private _enuState As Track.TrackState

    Public Sub New()
    End Sub

    Public Sub New(ByVal objTrack As Track, ByVal enuState As Track.TrackState)
      ' Assigns through the property setters, so the started check applies here as well.
      Me.Track = objTrack
      Me.State = enuState
    End Sub

    ''' <summary>
    ''' Restores the fields directly, bypassing the setters' started checks.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
      _objTrack = DirectCast(info.GetValue("Track", GetType(Object)), Track)
      _enuState = CType(info.GetValue("State", GetType(Object)), Track.TrackState)
    End Sub

    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
    Protected Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
      info.AddValue("Track", _objTrack)
      info.AddValue("State", CType(_enuState, Byte))
    End Sub

    Public Property Track() As Track
      Get
        Return _objTrack
      End Get
      Set(ByVal value As Track)
        CtcIsStartedException.Check()
        _objTrack = value
      End Set
    End Property

    Public Property State() As Track.TrackState
      Get
        Return _enuState
      End Get
      Set(ByVal value As Track.TrackState)
        CtcIsStartedException.Check()
        _enuState = value
      End Set
    End Property

#Region "Cloning"

    Public Function Clone() As Object Implements ICloneable.Clone
      ' Shallow copy: the clone shares the Track reference and copies the state value.
      Return Me.MemberwiseClone
    End Function

#End Region

  End Class

#End Region

#Region "Route States"

  Public Enum RouteState As Byte
    Unlocked
    Pending
    Locked
  End Enum

  Private Async Function SetRouteOnCtc(ByVal enuAction As RouteAction, ByVal sctCancelToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Boolean)
    'Check that the route can be set
    If (_enuState = RouteState.Pending) Then
      CtcService.PostMessage(CtcService.MessageCat.Error, $"[{Me.ToString()}] is in a pending state. Action aborted.")
      Return False
    ElseIf (_enuState = RouteState.Unlocked) AndAlso (enuAction = RouteAction.Unlock) Then
      CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] is already unlocked. Action aborted.")
      Return False
    ElseIf (_enuState = RouteState.Locked) AndAlso (enuAction = RouteAction.Set OrElse enuAction = RouteAction.Lock) Then
      CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] is in a locked state. Action aborted.")
      Return False
    End If

    'Check that the route is valid
    Select Case enuAction
      Case RouteAction.Set, RouteAction.Lock

        For Each objRouteElement As RouteElement In _objRouteElements
          ' Turnouts are checked by SetStateValidate against their target state. Other tracks are
          ' refused if any route that is not Unlocked contains them; this route is always Unlocked
          ' when this branch is reached, so it never conflicts with itself.
          If objRouteElement.Track.IsTurnout Then
            If Not Await objRouteElement.Track.States.SetStateValidate(objRouteElement.Track.States.Item(objRouteElement.State), objRouteElement.State.ToString(), sctCancelToken) Then
              CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] contains turnouts that could not be set. Action aborted.")
              Return False
            End If
          Else
            For Each objRoute As Route In CtcService.Routes
              If objRoute.State <> RouteState.Unlocked AndAlso objRoute.RouteElements.Contains(objRouteElement.Track) Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] contains tracks in conflict with other routes. Action aborted.")
                Return False
              End If
            Next
          End If
        Next

    End Select

    'Invoke route action script event
    ' Set and Lock hold the route Pending while the scripts run, so a request made meanwhile is
    ' refused by the first check; the state is given back before anything else happens.
    Dim enuPrior As RouteState = _enuState
    If enuAction <> RouteAction.Unlock Then _enuState = RouteState.Pending
    Dim objScriptEventArgs As New Scripting.ScriptEventArgs(Me, "Before" & enuAction.ToString(), Nothing, sctCancelToken)
    Await ScriptEventBinder.InvokeHandlersOnCtc(objScriptEventArgs)
    _enuState = enuPrior
    ' Because the prior state was already restored above, a script cancel returns False with the
    ' route state unchanged.
    If objScriptEventArgs.ReqCancel.Value Then
      CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] action was canceled by user script.")
      Return False
    End If

    'Take action if not locked out
    Select Case enuAction
      Case RouteAction.Set, RouteAction.Lock
        ' The route and all its turnouts are marked Pending before any turnout is moved, so
        ' observers see the whole route as pending first.
        Await SetStateAndInvoke(RouteState.Pending, sctCancelToken)
        NotifyObjectChanged(Me)
        For Each objRouteElement As RouteElement In RouteElements
          If objRouteElement.Track.IsTurnout Then
            Await objRouteElement.Track.States.SetDispositionAndInvoke(PkStatesList.StateDisposition.Pending, sctCancelToken)
            objRouteElement.Track.NotifyObjectChanged(Me)
          End If
        Next
        If _blnSerializeSwitching Then
          For Each objRouteElement As RouteElement In RouteElements
            If objRouteElement.Track.IsTurnout Then
              Await SetRouteElem(objRouteElement, enuAction, sctCancelToken)
            End If
          Next
        Else
          Dim objList As New List(Of Threading.Tasks.Task)
          For Each objRouteElement As RouteElement In RouteElements
            If objRouteElement.Track.IsTurnout Then
              Dim objPerform As Threading.Tasks.Task = SetRouteElem(objRouteElement, enuAction, sctCancelToken)
              objList.Add(objPerform)
            End If
          Next
          ' If any element task faults, this await rethrows after all of them finish, and the
          ' route stays Pending, so later requests are refused by the first check.
          Await Threading.Tasks.Task.WhenAll(objList)
        End If

        'Set against route set
        Select Case enuAction
          Case RouteAction.Set
            ' After Set the turnouts keep their positions with a Set disposition, and the route
            ' itself goes back to Unlocked, holding no lock.
            Await SetStateAndInvoke(RouteState.Unlocked, sctCancelToken)
            NotifyObjectChanged(Me)
            CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] has been set.")
          Case RouteAction.Lock
            Await SetStateAndInvoke(RouteState.Locked, sctCancelToken)
            NotifyObjectChanged(Me)
            CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] has been locked.")
        End Select

      Case RouteAction.Unlock
        ' Unlock does not move any turnout; it only returns each turnout's disposition to Set and
        ' then the route to Unlocked.
        For Each objRouteElement As RouteElement In _objRouteElements
          If objRouteElement.Track.IsTurnout Then
            Await objRouteElement.Track.States.SetDispositionAndInvoke(PkStatesList.StateDisposition.Set, sctCancelToken)
            objRouteElement.Track.NotifyObjectChanged(Me)
          End If
        Next
        Await SetStateAndInvoke(RouteState.Unlocked, sctCancelToken)
        NotifyObjectChanged(Me)
        CtcService.PostMessage(CtcService.MessageCat.Native, $"[{Me.ToString()}] has been unlocked.")
    End Select

    Return True
  End Function

  Private Async Function SetRouteElem(ByVal objRouteElement As RouteElement, ByVal enuAction As RouteAction, ByVal sctCancelToken As Threading.CancellationToken) As Threading.Tasks.Task
    ' Moves the turnout to the element's target state first, then applies the disposition that
    ' matches the action.
    Await objRouteElement.Track.States.SetStatePerform(objRouteElement.Track.States.Item(objRouteElement.State), True, sctCancelToken)
    Select Case enuAction
      Case RouteAction.Set
        Await objRouteElement.Track.States.SetDispositionAndInvoke(PkStatesList.StateDisposition.Set, sctCancelToken)
        objRouteElement.Track.NotifyObjectChanged(Me)
      Case RouteAction.Lock
        Await objRouteElement.Track.States.SetDispositionAndInvoke(PkStatesList.StateDisposition.Locked, sctCancelToken)
        objRouteElement.Track.NotifyObjectChanged(Me)
        CtcService.PostMessage(CtcService.MessageCat.Native, $"[{objRouteElement.Track.ToString()}] has been locked by [{Me.ToString()}].")
    End Select
  End Function

#End Region

End Class
End Namespace
