Imports System.Threading
Imports RRAutoLib.Scripting

Namespace CTC

  ''' <summary>
  ''' Represents a CTC step script.
  ''' Each script object has its own step list.
  ''' <see cref="RRAutoLib.Scripting.ISupportsScriptEvents"/>
  ''' </summary>
  <Serializable>
  Public NotInheritable Class StepScript : Inherits CtcObjectBase : Implements IScript, ISupportsScriptEvents

    Private _blnEnabled As Boolean = True
    Private _blnLoop As Boolean = False
    Private _strScript As String = ""
    Private _objSteps As New List(Of StepItem) ' step holder
    Private _intStepPos As UInteger = 0 ' start from the first step
    Private _blnRunning As Boolean = False
    Private _blnStopReq As Boolean = False
    Private _objCTS As CancellationTokenSource ' get necesssary cancellation token
    Private _objScriptEventBinder _
        As New ScriptEventBinder(Me, "BeforeStart", "Started", "Stopped", "Completed")

#Region "Serialization"
    Public Sub New()
      MyBase.New()
    End Sub
    Protected Sub New(info As Runtime.Serialization.SerializationInfo,
                      context As Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
      ' The keys and the condition must match GetObjectData, or stored values are lost or reading
      ' them fails.
      If CtcService.SerializationContent = SerializationContent.Definition Then
        _blnEnabled = info.GetBoolean("Enabled")
        _blnLoop = info.GetBoolean("Loop")
        _strScript = info.GetString("Script")
      End If
    End Sub
    Friend Overrides Sub Initialize()
      MyBase.Initialize()
      If CtcService.SerializationContent = SerializationContent.Definition Then
        InitStoredState()
      End If
    End Sub
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand,
                                             Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
    Protected Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo,
                                          context As Runtime.Serialization.StreamingContext)
      MyBase.GetObjectData(info, context)
      ' Settings are written only for this content kind. Other kinds store only what the base
      ' class writes.
      If CtcService.SerializationContent = SerializationContent.Definition Then
        info.AddValue("Enabled", _blnEnabled)
        info.AddValue("Loop", _blnLoop)
        info.AddValue("Script", _strScript)
      End If
    End Sub
#End Region

    Public Overrides Sub DeleteSelf()
      MyBase.DeleteSelf()
      CtcService.EventScripts.RemoveEventsAssoc(Me)
      CtcService.StepScripts.Remove(Me)
    End Sub

    Public Overrides Function ToString() As String
      Return "StepScript." & Name
    End Function

    ''' <summary>
    ''' Called when the CtcService is stopping.
    ''' </summary>
    Friend Overrides Sub BeforeCtcServiceStop()
      ' The flag makes Execute end at the next step boundary. The Try covers the case where no run
      ' is active and _objCTS is Nothing.
      _blnStopReq = True
      Try : _objCTS.Cancel() : Catch : End Try
    End Sub

    ''' <summary>
    ''' Called after the CtcService is stopped.
    ''' </summary>
    Friend Overrides Sub AfterCtcServiceStop()
      If Not _objCTS Is Nothing Then
        _objCTS.Dispose()
        _objCTS = Nothing
      End If
      _blnRunning = False
      ' The step list is emptied on service stop, so steps must be defined again through Step
      ' before the next start.
      _objSteps.Clear()
      _intStepPos = 0
      NotifyObjectChanged(Me)
    End Sub

#Region "Script"
    ''' <summary>
    ''' Specifies if the script is enabled.
    ''' Cannot change the value of this property if the script is being executed.
    ''' </summary>
    Public Property Enabled As Boolean
      Get
        Return _blnEnabled
      End Get
      Set(value As Boolean)
        ' The started check only applies to scripts registered in CtcService.StepScripts. An
        ' unregistered object can be changed at any time.
        If CtcService.StepScripts.Contains(Me) Then CtcIsStartedException.Check()
        _blnEnabled = value
      End Set
    End Property

    ''' <summary>
    ''' Specifies if the script will restart from the beginning if it is executed until the end.
    ''' </summary>
    Public Property [Loop] As Boolean
      Get
        Return _blnLoop
      End Get
      Set(value As Boolean)
        _blnLoop = value
      End Set
    End Property

    ''' <summary>
    ''' This property is not being used.
    ''' </summary>
    Public Property Script As String Implements IScript.Script
      Get
        Return _strScript
      End Get
      Set(value As String)
        ' Same registration rule as Enabled.
        If CtcService.StepScripts.Contains(Me) Then CtcIsStartedException.Check()
        _strScript = value
      End Set
    End Property

    ''' <summary>
    ''' Adds a step into the step list.
    ''' </summary>
    ''' <param name="strName">
    ''' Name of step.
    ''' </param>
    ''' <param name="delLambda">
    ''' A lambda expression that represents the step.
    ''' </param>
    ''' <remarks>
    ''' This is not a user API.
    ''' </remarks>
    Public Sub [Step](strName As String, delLambda As [Delegate])
      ' Steps can only be added while the service is not started, so the list never changes during
      ' a run.
      If CtcService.IsStarted Then
        CtcService.PostMessage(CtcService.MessageCat.Native, $"Attempt to re-define [{ToString()}] is not allowed.")
      Else
        ' + binds tighter than &, so an unnamed step gets its 1-based position: with two steps
        ' defined, it becomes "Step3".
        If strName Is Nothing OrElse strName.Trim = vbNullString Then strName = "Step" & _objSteps.Count + 1
        Dim objNew As New StepItem With {.Name = strName, .Lambda = delLambda}
        _objSteps.Add(objNew)
      End If
    End Sub

    ''' <summary>
    ''' Returns a list of step names in this script.
    ''' </summary>
    Public ReadOnly Property StepNames As List(Of String)
      Get
        Dim result As New List(Of String)
        For Each it As StepItem In _objSteps
          result.Add(it.Name)
        Next
        Return result
      End Get
    End Property

    ''' <summary>
    ''' Specifies if the script is running.
    ''' </summary>
    Public ReadOnly Property Running As Boolean
      Get
        Return _blnRunning
      End Get
    End Property

    ''' <summary>
    ''' Returns the step index when the script is running.
    ''' </summary>
    Public ReadOnly Property StepPos As UInteger
      Get
        Return _intStepPos
      End Get
    End Property

    ''' <summary>
    ''' Returns the step in which this script is now.
    ''' </summary>
    Public ReadOnly Property StepPosName As String
      Get
        ' After a service stop the list is empty, so this branch avoids indexing it.
        If _objSteps.Count = 0 Then
          Return "(Undefined)"
        Else
          With _objSteps(_intStepPos)
            Return .Name
          End With
        End If
      End Get
    End Property

    ''' <summary>
    ''' Returns a CancellationToken if the script is running, or a default token if it is not running.
    ''' </summary>
    Public ReadOnly Property CancelToken As CancellationToken
      Get
        ' When no run is active, _objCTS is Nothing, the exception is swallowed and the default
        ' token is returned.
        Try : Return _objCTS.Token : Catch : End Try
      End Get
    End Property

    ''' <summary>
    ''' Starts the script at a specified index.
    ''' This creates a CTC task, from which the script will be executed.
    ''' If the script is already started, nothing happens.
    ''' </summary>
    ''' <param name="intIdx">
    ''' Index number of a step to start.
    ''' </param>
    ''' <returns>
    ''' The CTC task being created.
    ''' </returns>
    ''' <remarks>
    ''' A script is started by oberserving the following rules.
    ''' <list type="bullet">
    ''' <item>If the script is disabled, continue does not take place.</item>
    ''' <item>If the script index is invalid, do not run.</item>
    ''' <item>If a BeforeStart event is handled and ReqCancel is set True by the application event user code, do not run and treat as if it is canceled by the user script.</item>
    ''' <item>If the script is already running, do not run again.</item>
    ''' </list>
    ''' The start point value will not be changed under any of the ocasions above.
    ''' </remarks>
    Public Function StartAt(intIdx As UInteger) As Task
      ' On the CTC thread the start runs directly. From other threads it is queued to the CTC
      ' thread. In both cases the returned task ends when the run stops or completes, or when the
      ' start is refused, not when it begins.
      If CtcService.IsCurrentThread Then
        Return StartAtOnCtc(intIdx)
      Else
        ' Calls from other threads are checked against the service state before anything is
        ' queued.
        CtcIsStoppedException.Check()
        Dim objTcs As New TaskCompletionSource(Of Boolean)()
        CtcService.Execute(
          Async Sub()
            Try
              Await Me.StartAtOnCtc(intIdx)
              objTcs.TrySetResult(True)
            Catch ex As Exception
              objTcs.TrySetException(ex)
            End Try
          End Sub)
        Return objTcs.Task
      End If
    End Function

    ''' <summary>
    ''' Stops the script if it is running.
    ''' </summary>
    ''' <remarks>
    ''' This method can be used to cancel running script.
    ''' </remarks>
    Public Sub [Stop]()
      If CtcService.IsCurrentThread Then
        StopOnCtc()
      Else
        CtcIsStoppedException.Check()
        CtcService.Execute(AddressOf StopOnCtc)
      End If
    End Sub

    Private Sub StopOnCtc()
      If _blnRunning Then
        ' A second stop request while one is pending only posts a message.
        If _blnStopReq Then
          CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString()}] is already being stopped.")
          Return
        End If
        _blnStopReq = True
        _objCTS.Cancel()
      Else
        CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString()}] is already stopped.")
      End If
    End Sub
#End Region

#Region "ISupportsScriptEvents"
    ''' <summary>
    ''' Returns the object's ScriptEventBinder.
    ''' </summary>
    Public ReadOnly Property ScriptEventBinder As ScriptEventBinder Implements ISupportsScriptEvents.ScriptEventBinder
      Get
        Return _objScriptEventBinder
      End Get
    End Property
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' A value type: reading an item from the list returns a copy, so items are never changed in
    ''' place.
    ''' </summary>
    Private Structure StepItem
      Friend Property Name As String
      Friend Property Lambda As [Delegate]
    End Structure
    Private Async Function StartAtOnCtc(intIdx As UInteger) As Task
      ' The loop body runs at most once. Exit Do gives each refusal an early exit.
      Do ' allow premature exit
        If Not _blnEnabled Then
          CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString()}] can't be started. Script is disabled.") : Exit Do
        End If
        ' Count - 1 is an Integer and intIdx a UInteger, so both widen to Long. With no steps
        ' defined, 0 > -1 holds and the start is refused rather than indexing an empty list.
        If intIdx > _objSteps.Count - 1 Then
          CtcService.PostMessage(CtcService.MessageCat.Native, $"[{ToString()}] can't be started. Step index [{intIdx}] is invalid.") : Exit Do
        End If
        Dim ev As New ScriptEventArgs(Me, "BeforeStart", _objSteps(intIdx).Name, Nothing)
        ' BeforeStart handlers are awaited before the Running check, so they fire even when the
        ' script is already running.
        Await ScriptEventBinder.InvokeHandlersOnCtc(ev)
        If ev.ReqCancel.Value Then
          CtcService.PostMessage(CtcService.MessageCat.Native,
                                 $"[{ToString()}] was not started. Canceled by user script.")
          Exit Do
        End If
        If _blnRunning Then
          CtcService.PostMessage(CtcService.MessageCat.Native,
                                 $"[{ToString()}] is already running.") : Exit Do
        End If
        ' Running, the token source and the position are set before Started is raised, so handlers
        ' already see the run state.
        _blnRunning = True
        _blnStopReq = False
        _objCTS = New CancellationTokenSource()
        _intStepPos = intIdx
        NotifyObjectChanged(Me)
        CtcService.PostMessage(CtcService.MessageCat.Native,
                               $"[{ToString()}] was started at step [{_objSteps(intIdx).Name}].")
        Await ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "Started", Nothing, Nothing))
        Await Execute()
        Exit Do
      Loop
    End Function
    Private Async Function Execute() As Task
      Do ' allow premature exit
        Try
          ' DynamicInvoke passes no arguments. A Sub lambda returns Nothing and is not awaited. A
          ' non-Task result fails the cast and lands in the general Catch below.
          Dim tsk As Task = DirectCast(_objSteps(_intStepPos).Lambda.DynamicInvoke(), Task)
          If tsk IsNot Nothing Then Await tsk
        Catch ex As TaskCanceledException
        Catch ex As Exception
          ' DynamicInvoke wraps exceptions thrown by the step in a TargetInvocationException, so
          ' the inner message is the one worth reporting.
          CtcService.PostMessage(CtcService.MessageCat.Error,
                                 $"Runtime error occurred in [{Me}] at step [{_objSteps(_intStepPos).Name}]: {If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message)}")
        End Try
        ' A stop request is only acted on between steps. A step that ignores CancelToken runs to
        ' its end first, and StepPos still names that step.
        If _blnStopReq Then
          ' No Cancel here, because the stop request already cancelled the source before this
          ' point.
          _objCTS.Dispose()
          _objCTS = Nothing
          _blnRunning = False
          NotifyObjectChanged(Me)
          CtcService.PostMessage(CtcService.MessageCat.Native,
                                 $"[{ToString()}] was stopped in step [{_objSteps(_intStepPos).Name}].")
          Await ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "Stopped", Nothing, Nothing))
          Exit Do
        End If
        ' Last step reached: with 3 steps, position 2 >= 2. The position goes back to 0 whether
        ' the script loops or completes.
        If _intStepPos >= _objSteps.Count - 1 Then
          _intStepPos = 0
          NotifyObjectChanged(Me)
          If [Loop] Then
            ' The next step runs in the next pass of this loop, after a yield that lets a queued
            ' stop run, so the call finishes only when the whole run stops or completes.
            Await Task.Yield()
            Continue Do
          Else
            ' Cancel before Dispose, so anything still holding the token sees it cancelled.
            _objCTS.Cancel()
            _objCTS.Dispose()
            _objCTS = Nothing
            _blnRunning = False
            NotifyObjectChanged(Me)
            CtcService.PostMessage(CtcService.MessageCat.Native,
                                   $"[{ToString()}] completed normally.")
            Await ScriptEventBinder.InvokeHandlersOnCtc(New ScriptEventArgs(Me, "Completed", Nothing, Nothing))
          End If
        Else
          _intStepPos += 1
          NotifyObjectChanged(Me)
          Await Task.Yield()
          Continue Do
        End If
        Exit Do
      Loop
    End Function
#End Region

  End Class

  ''' <summary>
  ''' Represents a Ctc global script.
  ''' </summary>
  <Serializable()>
  Public NotInheritable Class GlobalScript : Inherits CtcObjectBase : Implements IScript

    Private _blnEnabled As Boolean = True
    Private _strScript As String = ""

#Region "Serialization"
    Public Sub New()
      MyBase.New()
    End Sub
    Protected Sub New(info As Runtime.Serialization.SerializationInfo,
                      context As Runtime.Serialization.StreamingContext)
      MyBase.New(info, context)
      ' The keys and the condition must match GetObjectData below.
      If CtcService.SerializationContent = SerializationContent.Definition Then
        _blnEnabled = info.GetBoolean("Enabled")
        _strScript = info.GetString("Script")
      End If
    End Sub
    Friend Overrides Sub Initialize()
      MyBase.Initialize()
      If CtcService.SerializationContent = SerializationContent.Definition Then
        InitStoredState()
      End If
    End Sub
    <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand,
                                             Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
    Protected Overrides Sub GetObjectData(info As Runtime.Serialization.SerializationInfo,
                                          context As Runtime.Serialization.StreamingContext)
      MyBase.GetObjectData(info, context)
      If CtcService.SerializationContent = SerializationContent.Definition Then
        info.AddValue("Enabled", _blnEnabled)
        info.AddValue("Script", _strScript)
      End If
    End Sub
#End Region

    Public Overrides Sub DeleteSelf()
      MyBase.DeleteSelf()
      CtcService.GlobalScripts.Remove(Me)
    End Sub

    Public Overrides Function ToString() As String
      Return "GlobalScript." & Name
    End Function

#Region "Script"
    ''' <summary>
    ''' Specifies if this script is enabled.
    ''' Cannot change the status if this script is being updated after start.
    ''' </summary>
    Public Property Enabled As Boolean
      Get
        Return _blnEnabled
      End Get
      Set(value As Boolean)
        ' The started check only applies to scripts registered in CtcService.GlobalScripts.
        If CtcService.GlobalScripts.Contains(Me) Then CtcIsStartedException.Check()
        _blnEnabled = value
      End Set
    End Property

    ''' <summary>
    ''' Not used.
    ''' </summary>
    ''' <remarks>
    ''' Script is created and edited as assembly source in App.
    ''' </remarks>
    Public Property Script As String Implements IScript.Script
      Get
        Return _strScript
      End Get
      Set(value As String)
        If CtcService.GlobalScripts.Contains(Me) Then CtcIsStartedException.Check()
        _strScript = value
      End Set
    End Property
#End Region

  End Class

End Namespace
