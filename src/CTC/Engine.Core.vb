Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports RRAutoLib.Loconet

Namespace CTC

    Partial Public NotInheritable Class Engine

        Public Sub New()
        End Sub

#Region " Custom Constructor "

        ''' <exclude />
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            MyBase.New(info, context)

            ' The slot binding lives only while the service runs, so only the definition is saved.
            Select Case CtcService.SerializationContent
                Case SerializationContent.Definition
                    _srtAddress = info.GetUInt16("Address")
                    _blnAutoBindInOpr = info.GetBoolean("AutoBindInOpr")
            End Select

        End Sub

        ''' <exclude />
        <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)>
        Protected Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            MyBase.GetObjectData(info, context)

            Select Case CtcService.SerializationContent
                Case SerializationContent.Definition
                    info.AddValue("Address", _srtAddress)
                    info.AddValue("AutoBindInOpr", _blnAutoBindInOpr)
            End Select

        End Sub

#End Region

#Region " CtcObjectBase Implementation "

        ''' <exclude />
        Public Overrides Sub DeleteSelf()
            MyBase.DeleteSelf()

            'Remove scripts bound to event on this object
            CtcService.EventScripts.RemoveEventsAssoc(Me)

            CtcService.Engines.Remove(Me)

        End Sub

        Public Overrides Function ToString() As String
            Return "Engine." & Name
        End Function

#End Region

#Region " Engine Properties "

        Private _srtAddress As UShort

        ''' <summary>
        ''' Gets or sets the locomotive address that binding asks the command station for.
        ''' </summary>
        Public Property Address As UShort
            Get
                Return _srtAddress
            End Get
            Set(value As UShort)
                'Throw exception if member of started association
                If CtcService.Engines.Contains(Me) Then CtcIsStartedException.Check()
                _srtAddress = value
            End Set
        End Property

        Private _blnAutoBindInOpr As Boolean

        ''' <summary>
        ''' Gets or sets whether operating the engine binds its slot when it is not bound.
        ''' </summary>
        Public Property AutoBindInOpr As Boolean
            Get
                Return _blnAutoBindInOpr
            End Get
            Set(value As Boolean)
                'Throw exception if member of started association
                If CtcService.Engines.Contains(Me) Then CtcIsStartedException.Check()
                _blnAutoBindInOpr = value
            End Set
        End Property

        Private _bytSlot As Byte

        ''' <summary>
        ''' Gets the slot number stored in this engine object: the slot it was last bound to.
        ''' </summary>
        Public ReadOnly Property Slot As Byte
            Get
                Return _bytSlot
            End Get
        End Property

        Private _blnIsBound As Boolean

        ''' <summary>
        ''' Gets whether the engine is bound to its slot.
        ''' </summary>
        Public ReadOnly Property IsBound As Boolean
            Get
                Return _blnIsBound
            End Get
        End Property

#End Region

#Region " Bind and Unbind "

        ''' <summary>
        ''' Marshals a request to bind the engine to the slot the command station gives its address.
        ''' </summary>
        ''' <param name="blnForce">Takes the slot even when the command station reports it in use.</param>
        ''' <param name="sctCancelToken">A <see cref="System.Threading.CancellationToken">token</see> that can be used to request cancelation of the operation.</param>
        ''' <returns>Returns <c>True</c> if the engine was bound.</returns>
        Public Function BindSlot(blnForce As Boolean, Optional sctCancelToken As Threading.CancellationToken = Nothing) As Threading.Tasks.Task(Of Boolean)

            If CtcService.IsCurrentThread Then
                'We are already running on the CTC thread, no need to marshal!
                Return BindSlotOnCtc(blnForce, sctCancelToken)
            Else
                'We must marshal to the CTC thread!
                'Make sure we're started
                CtcIsStoppedException.Check()
                'Marshal call to CTC thread
                Dim sctTcs As New Threading.Tasks.TaskCompletionSource(Of Boolean)()
                ' A cancelled or failing bind ends the caller's task with its exception.
                CtcService.Execute(Async Sub()
                                       Try
                                           sctTcs.TrySetResult(Await BindSlotOnCtc(blnForce, sctCancelToken))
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
        Private Async Function BindSlotOnCtc(blnForce As Boolean, sctCancelToken As Threading.CancellationToken) As Threading.Tasks.Task(Of Boolean)

            ' In simulation mode no Loconet traffic is sent and the stored slot is kept.
            If Not CtcService.SimulationMode Then
                Dim objPacket As New PkSetLocoAdr(_srtAddress)
                If Not Await CtcService.LoconetService.TxPacket(objPacket, sctCancelToken) Then Return False
                ' Only slot data answers the request; no reply or a long acknowledge (no free
                ' slot) leaves the engine unbound.
                Dim objSlotData As PkLocoSlot = TryCast(objPacket.RxPacket, PkLocoSlot)
                If objSlotData Is Nothing Then Return False
                If objSlotData.Activity = SlotActivity.InUse And Not blnForce Then Return False
                ' The slot is taken with a null move, which the command station marks in use; a refused or
                ' unanswered move leaves the engine unbound.
                If objSlotData.Activity <> SlotActivity.InUse Then
                    Dim objNullMove As New PkSlotMove(objSlotData.Slot, objSlotData.Slot)
                    If Not Await CtcService.LoconetService.TxPacket(objNullMove, sctCancelToken) OrElse Not TypeOf objNullMove.RxPacket Is PkLocoSlot Then Return False
                End If
                _bytSlot = objSlotData.Slot
            End If

            _blnIsBound = True
            NotifyObjectChanged(Me)
            Return True

        End Function

        ''' <summary>
        ''' Releases the slot locally and hands back the result of the release.
        ''' </summary>
        Private Function UnbindSlot(enuResult As UnbindSlotResult) As UnbindSlotResult
            _blnIsBound = False
            NotifyObjectChanged(Me)
            Return enuResult
        End Function

        ''' <summary>
        ''' No code of this class starts a speed ramp, so there is nothing to stop.
        ''' </summary>
        Private Sub StopSpeedRamp()
        End Sub

        ''' <summary>
        ''' The results of <see cref="UnbindSlot(Boolean)">UnbindSlot</see>. An engine that is not bound
        ''' returns the default, Unbound.
        ''' </summary>
        Public Enum UnbindSlotResult As Byte
            Unbound
            Failed
            ForcedNoResponse
            ForcedRejected
        End Enum

#End Region

#Region " Scripting "

        ''' <exclude />
        Private _objScriptEventBinder As New Scripting.ScriptEventBinder(Me)

        ''' <inheritdoc />
        Public ReadOnly Property ScriptEventBinder As Scripting.ScriptEventBinder Implements Scripting.ISupportsScriptEvents.ScriptEventBinder
            Get
                Return _objScriptEventBinder
            End Get
        End Property

#End Region

    End Class

End Namespace
