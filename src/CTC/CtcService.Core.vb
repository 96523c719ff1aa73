Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports System.Windows.Threading
Imports RRAutoLib.Loconet
Imports RRAutoLib.Scripting

Namespace CTC

    ''' <summary>
    ''' What a save or load holds: the layout's definition or the state of its objects.
    ''' </summary>
    Public Enum SerializationContent As Byte
        Definition
        State
    End Enum

    Partial Public NotInheritable Class CtcService

#Region "Messages"

        Public Enum MessageCat As Byte
            Native
            [Error]
            Exception
        End Enum

        ''' <summary>
        ''' Hands each posted message to the host, on the SyncContext's thread when one is set.
        ''' </summary>
        Public Shared Event MessagePosted(enuCat As MessageCat, strMessage As String)

        Public Shared Sub PostMessage(enuCat As MessageCat, strMessage As String)
            If _objSyncContext Is Nothing Then
                RaiseEvent MessagePosted(enuCat, strMessage)
            Else
                _objSyncContext.InvokeAsync(Sub() RaiseEvent MessagePosted(enuCat, strMessage))
            End If
        End Sub

        ''' <summary>
        ''' Raised on the CTC thread for each packet received from the LocoNet.
        ''' </summary>
        Public Shared Event RxPacketOnCtcThread(objPacket As Packet)

        Friend Shared Sub RaiseRxPacketEvent(objPacket As Packet)
            RaiseEvent RxPacketOnCtcThread(objPacket)
        End Sub

        Private Shared Sub LoconetRxPacket(objPacket As Packet)
            SubmitCmd(New CmdMarshalRxPacket(objPacket))
        End Sub

#End Region

#Region "Properties"

        Private Shared _objLoconetService As New Loconet.LoconetService
        Private Shared _objSyncContext As Dispatcher
        Private Shared _blnIsStarted As Boolean
        Private Shared _blnSimulationMode As Boolean
        Private Shared _blnCompatibilityMode As Boolean
        Private Shared _enuSerializationContent As SerializationContent = SerializationContent.Definition

        Private Shared _objTracks As New TracksList
        Private Shared _objBlocks As New BlocksList
        Private Shared _objRoutes As New RoutesList
        Private Shared _objSensors As New SensorsList
        Private Shared _objSignals As New SignalsList
        Private Shared _objAccessories As New AccessoriesList
        Private Shared _objLabels As New LabelsList
        Private Shared _objButtons As New ButtonsList
        Private Shared _objEngines As New EnginesList
        Private Shared _objSequences As New SequencesList
        Private Shared _objEventScripts As New EventScriptsList
        Private Shared _objStepScripts As New StepScriptsList
        Private Shared _objGlobalScripts As New GlobalScriptsList

        ''' <summary>
        ''' The LocoNet interface the service starts on its ComPort, unless in simulation mode.
        ''' </summary>
        Public Shared ReadOnly Property LoconetService As Loconet.LoconetService
            Get
                Return _objLoconetService
            End Get
        End Property

        ''' <summary>
        ''' A host's dispatcher for messages and object events; Nothing raises them on the thread that posts them.
        ''' </summary>
        Public Shared Property SyncContext As Dispatcher
            Get
                Return _objSyncContext
            End Get
            Set(value As Dispatcher)
                _objSyncContext = value
            End Set
        End Property

        Public Shared ReadOnly Property IsStarted As Boolean
            Get
                Return _blnIsStarted
            End Get
        End Property

        ''' <summary>
        ''' In simulation mode the LocoNet is not started and states are only recorded.
        ''' </summary>
        Public Shared Property SimulationMode As Boolean
            Get
                Return _blnSimulationMode
            End Get
            Set(value As Boolean)
                CtcIsStartedException.Check()
                _blnSimulationMode = value
            End Set
        End Property

        ''' <summary>
        ''' Set when the last load read a layout stored in an older form.
        ''' </summary>
        Public Shared Property CompatibilityMode As Boolean
            Get
                Return _blnCompatibilityMode
            End Get
            Friend Set(value As Boolean)
                _blnCompatibilityMode = value
            End Set
        End Property

        ''' <summary>
        ''' The content being saved or loaded; objects serialize accordingly.
        ''' </summary>
        Public Shared ReadOnly Property SerializationContent As SerializationContent
            Get
                Return _enuSerializationContent
            End Get
        End Property

        Public Shared ReadOnly Property Tracks As TracksList
            Get
                Return _objTracks
            End Get
        End Property

        Public Shared ReadOnly Property Blocks As BlocksList
            Get
                Return _objBlocks
            End Get
        End Property

        Public Shared ReadOnly Property Routes As RoutesList
            Get
                Return _objRoutes
            End Get
        End Property

        Public Shared ReadOnly Property Sensors As SensorsList
            Get
                Return _objSensors
            End Get
        End Property

        Public Shared ReadOnly Property Signals As SignalsList
            Get
                Return _objSignals
            End Get
        End Property

        Public Shared ReadOnly Property Accessories As AccessoriesList
            Get
                Return _objAccessories
            End Get
        End Property

        Public Shared ReadOnly Property Labels As LabelsList
            Get
                Return _objLabels
            End Get
        End Property

        Public Shared ReadOnly Property Buttons As ButtonsList
            Get
                Return _objButtons
            End Get
        End Property

        Public Shared ReadOnly Property Engines As EnginesList
            Get
                Return _objEngines
            End Get
        End Property

        Public Shared ReadOnly Property Sequences As SequencesList
            Get
                Return _objSequences
            End Get
        End Property

        Public Shared ReadOnly Property EventScripts As EventScriptsList
            Get
                Return _objEventScripts
            End Get
        End Property

        Public Shared ReadOnly Property StepScripts As StepScriptsList
            Get
                Return _objStepScripts
            End Get
        End Property

        Public Shared ReadOnly Property GlobalScripts As GlobalScriptsList
            Get
                Return _objGlobalScripts
            End Get
        End Property

        Private Shared Function GetLists() As IEnumerable(Of CtcObjectBase)()
            Return {_objTracks, _objBlocks, _objRoutes, _objSensors, _objSignals, _objAccessories, _objLabels,
                    _objButtons, _objEngines, _objSequences, _objEventScripts, _objStepScripts, _objGlobalScripts}
        End Function

        Private Shared Function GetObjects() As List(Of CtcObjectBase)
            Return GetLists().SelectMany(Function(l) l).ToList
        End Function

#End Region

#Region "CTC Thread"

        Private Shared _objCtcThread As Thread
        Private Shared _objCmdQueue As New Queue(Of ICmdExecute)

        ''' <summary>
        ''' Lets Await in work on the CTC thread continue on the CTC thread.
        ''' </summary>
        Private NotInheritable Class CtcSynchronizationContext
            Inherits SynchronizationContext

            Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
                SubmitCmd(New CmdInvokeDelegate(d, {state}))
            End Sub

        End Class

        Public Shared Function IsCurrentThread() As Boolean
            Return Thread.CurrentThread Is _objCtcThread
        End Function

        ''' <summary>
        ''' Queues a command to the CTC thread. Nothing ends the thread.
        ''' </summary>
        Friend Shared Sub SubmitCmd(objCmd As ICmdExecute)
            SyncLock _objCmdQueue
                _objCmdQueue.Enqueue(objCmd)
                Monitor.Pulse(_objCmdQueue)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Queues work to the CTC thread; the caller hands the result back through its own task.
        ''' </summary>
        Public Shared Sub Execute(delMethod As Action)
            SubmitCmd(New CmdInvokeDelegate(delMethod, Nothing))
        End Sub

        Private Shared Sub CtcThread()
            SynchronizationContext.SetSynchronizationContext(New CtcSynchronizationContext)
            Do
                Dim objCmd As ICmdExecute
                SyncLock _objCmdQueue
                    While _objCmdQueue.Count = 0
                        Monitor.Wait(_objCmdQueue)
                    End While
                    objCmd = _objCmdQueue.Dequeue
                End SyncLock
                If objCmd Is Nothing Then Exit Do
                Try
                    objCmd.Execute()
                Catch ex As Exception
                    PostMessage(MessageCat.Exception, If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message))
                End Try
            Loop
        End Sub

        ''' <summary>
        ''' Runs the work on the CTC thread and waits for it to end.
        ''' </summary>
        Private Shared Sub RunOnCtc(delWork As Func(Of Task))
            Dim objTcs As New TaskCompletionSource(Of Boolean)
            Execute(Async Sub()
                        Try
                            Await delWork()
                            objTcs.TrySetResult(True)
                        Catch ex As Exception
                            objTcs.TrySetException(ex)
                        End Try
                    End Sub)
            objTcs.Task.GetAwaiter.GetResult()
        End Sub

#End Region

#Region "Start & Stop"

        ''' <summary>
        ''' Starts the LocoNet (unless in simulation mode), binds the scripts, starts the CTC thread, calls
        ''' the objects' start hooks, broadcasts the states and queries the sensors.
        ''' </summary>
        Public Shared Sub Start()
            OnCtcThreadException.Check()
            CtcIsStartedException.Check()
            _objCmdQueue.Clear()

            If Not _blnSimulationMode Then
                _objLoconetService.Start()
                AddHandler _objLoconetService.RxPacketOnWorkerThread, AddressOf LoconetRxPacket
            End If

            ' Step scripts define their steps while the service is not yet started.
            For Each objError As CompilerService.ScriptError In CompilerService.CompileScript(True)
                PostMessage(MessageCat.Error, $"{objError.Location} ({objError.Line},{objError.Column}): {objError.ErrorText}")
            Next

            _objCtcThread = New Thread(AddressOf CtcThread) With {.IsBackground = True, .Name = "CtcService"}
            _objCtcThread.Start()
            _blnIsStarted = True
            PostMessage(MessageCat.Native, "CTC service started.")

            RunOnCtc(Async Function()
                         For Each objObject As CtcObjectBase In GetObjects()
                             Await objObject.AfterCtcServiceStart()
                         Next
                         If Not _blnSimulationMode Then
                             Await BroadcastStates()
                             Await QuerySensors()
                         End If
                     End Function)
        End Sub

        ''' <summary>
        ''' Calls the objects' stop hooks, releases the engines and stops the sequences, then stops the
        ''' CTC thread and the LocoNet and unbinds the scripts.
        ''' </summary>
        Public Shared Sub [Stop]()
            OnCtcThreadException.Check()
            CtcIsStoppedException.Check()

            RunOnCtc(Function()
                         For Each objObject As CtcObjectBase In GetObjects()
                             objObject.BeforeCtcServiceStop()
                         Next
                         Return ReleaseEnginesAndStopSequences()
                     End Function)

            _blnIsStarted = False
            SubmitCmd(Nothing)
            _objCtcThread.Join()
            _objCtcThread = Nothing

            RemoveHandler _objLoconetService.RxPacketOnWorkerThread, AddressOf LoconetRxPacket
            _objLoconetService.Stop()

            For Each objObject As CtcObjectBase In GetObjects()
                objObject.AfterCtcServiceStop()
            Next
            CompilerService.UnbindScript()
            PostMessage(MessageCat.Native, "CTC service stopped.")
        End Sub

#End Region

#Region "Save & Load"

        ''' <summary>
        ''' Saves the layout's definition or the state of its objects.
        ''' </summary>
        Public Shared Sub Save(objStream As Stream, enuContent As SerializationContent)
            _enuSerializationContent = enuContent
            Dim objFormatter As New BinaryFormatter(Nothing, New StreamingContext(StreamingContextStates.All, enuContent))
            objFormatter.Serialize(objStream, GetLists())
        End Sub

        Public Shared Sub Save(strFileName As String, enuContent As SerializationContent)
            Using objStream As New FileStream(strFileName, FileMode.Create)
                Save(objStream, enuContent)
            End Using
        End Sub

        ''' <summary>
        ''' Loads a definition in place of the layout, or a state onto the live objects with the same IDs.
        ''' </summary>
        Public Shared Sub Load(objStream As Stream, enuContent As SerializationContent)
            CtcIsStartedException.Check()
            _enuSerializationContent = enuContent
            _blnCompatibilityMode = False
            Dim objFormatter As New BinaryFormatter(Nothing, New StreamingContext(StreamingContextStates.All, enuContent))
            Dim objaLists As Object() = DirectCast(objFormatter.Deserialize(objStream), Object())
            If enuContent = SerializationContent.Definition Then
                _objTracks = objaLists(0) : _objBlocks = objaLists(1) : _objRoutes = objaLists(2)
                _objSensors = objaLists(3) : _objSignals = objaLists(4) : _objAccessories = objaLists(5)
                _objLabels = objaLists(6) : _objButtons = objaLists(7) : _objEngines = objaLists(8)
                _objSequences = objaLists(9) : _objEventScripts = objaLists(10) : _objStepScripts = objaLists(11)
                _objGlobalScripts = objaLists(12)
            End If
            Dim objObjects As List(Of CtcObjectBase) = GetObjects()
            For Each objObject As CtcObjectBase In objObjects
                objObject.PostDeserialize()
            Next
            For Each objObject As CtcObjectBase In objObjects
                objObject.Initialize()
            Next
        End Sub

        Public Shared Sub Load(strFileName As String, enuContent As SerializationContent)
            Using objStream As New FileStream(strFileName, FileMode.Open)
                Load(objStream, enuContent)
            End Using
        End Sub

#End Region

    End Class

End Namespace
