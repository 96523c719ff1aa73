Option Explicit On
Option Infer Off

Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports System.Threading
Imports RRAutoLib.Loconet

Namespace CTC
    ''' <summary>Class that records Loconet traffic and plays it back when initiated.</summary>
    <Serializable> Public NotInheritable Class Sequence
        Inherits CtcObjectBase


#Region "Class Members"

        ''' <summary>Storage of the items</summary>
        Private _objSeqItems As List(Of SeqItem)

        ''' <summary>Enumerated value used to track and set the current status of the <see cref="Sequence">Sequence</see>.</summary>
        Private _enuStatus As SeqStatus = SeqStatus.Idle

        ''' <summary>Reference to the dynamically created Play thread (invokes the playing of the recorded Loconet traffic stored in <see cref="_objSeqItems"/>)</summary>
        Private _objPlayThread As Thread

        ''' <summary>Status access lock</summary>
        Private _objStatusLock As New Object

#End Region


#Region "New Constructors"

        ''' <summary>Default constructor for new Sequences.</summary>
        Public Sub New()
            MyBase.New()
            _objSeqItems = New List(Of SeqItem)
        End Sub

        ''' <summary>Constructor used for de-serialization.</summary>
        ''' <param name="info">Serialization info.</param>
        ''' <param name="context">Serialization context.</param>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
            'Serialization Content Filter
            Select Case CtcService.SerializationContent
                Case SerializationContent.Definition
                    ' Items are read only for Definition content. The key must match the
                    ' "SeqItems" key written in GetObjectData.
                    _objSeqItems = CType(info.GetValue("SeqItems", GetType(Object)), List(Of SeqItem))
            End Select
        End Sub

#End Region


#Region "New Methods"

        ''' <summary>Performs any input necessary intializing tasks outside of the deserialization constructor.</summary>
        Friend Overrides Sub Initialize()
            MyBase.Initialize()
            'Serialization Content Filter
            Select Case CtcService.SerializationContent
                Case SerializationContent.Definition
                    InitStoredState()
            End Select
        End Sub

        ''' <summary>This routine serializes the data.  Inheriting classes should override to add new properties.</summary>
        ''' <param name="info">Serialization info.</param>
        ''' <param name="context">Serialization context.</param>
        ''' <remarks>Overrides MyBase.GetObjectData(..)</remarks>
        <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)> Protected Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
            'Serialization Content Filter
            Select Case CtcService.SerializationContent
                Case SerializationContent.Definition
                    ' This key is read back by the deserialization constructor. Other content
                    ' modes write no items.
                    info.AddValue("SeqItems", _objSeqItems)
            End Select
        End Sub

        ''' <summary>Handles deleting itself from the <see cref="CtcService"></see>.</summary>
        Public Overrides Sub DeleteSelf()
            'Check the status and Stop as necessary
            [Stop]()
            'Perform base operations
            MyBase.DeleteSelf()
            'Remove the Sequence from the CtcService
            CtcService.Sequences.Remove(Me)
        End Sub

        ''' <summary>Generates a string that identifies this CTC object.</summary>
        Public Overrides Function ToString() As String
            Return "Sequence." & Name
        End Function

#End Region


#Region "Class Properties"

        ''' <summary>Gets the operational <see cref="Sequence.SeqStatus">SeqStatus</see> of the Sequence.</summary>
        Public ReadOnly Property Status As SeqStatus
            Get
                SyncLock _objStatusLock
                    Return _enuStatus
                End SyncLock
            End Get
        End Property

#End Region


#Region "Class Methods"

        ''' <summary>Internal serialized storage, returned as a collection of <see cref="SeqItem">SeqItem</see>s.</summary>
        Public Function GetItems() As List(Of SeqItem)
            Dim objCopy As New List(Of SeqItem)
            ' The lock keeps RecordPacket from adding items while the list is enumerated. The copy
            ' clones each packet, so callers can change the result without touching stored items.
            SyncLock CType(_objSeqItems, ICollection).SyncRoot
                For Each s As SeqItem In _objSeqItems
                    objCopy.Add(New SeqItem(s.Time, CType(s.Packet.Clone, Packet)))
                Next
            End SyncLock
            Return objCopy
        End Function

        ''' <summary>Sets the internal serialized storage as a collection of <see cref="SeqItem">SeqItem</see>s.  Used for configuration.</summary>
        Public Function SetItems(ByVal objItems As List(Of SeqItem)) As Boolean
            SyncLock _objStatusLock
                Select Case _enuStatus
                    ' Recording is rejected because RecordPacket is still appending, and its start
                    ' time depends on the list being empty at the first packet.
                    Case SeqStatus.Idle, SeqStatus.Playing
                        ' This sorts the caller's list in place. The time shift below also changes
                        ' the caller's SeqItem objects. List.Sort is not stable, so items with
                        ' equal Time may change order.
                        objItems.Sort()
                        'If necessary, adjust all times so the first time is always zero.
                        If objItems.Count > 0 AndAlso objItems(0).Time <> 0 Then
                            ' This shifts times so the first item is zero. For example, 2.5, 3.0
                            ' and 4.25 become 0, 0.5 and 1.75.
                            Dim dblOffset As Double = objItems(0).Time
                            For Each x As SeqItem In objItems
                                With x
                                    x.Time = (.Time - dblOffset)
                                End With
                            Next
                        End If
                        'Perform the clear with the sync lock, trying to prevent cross thread issues with _objSeqItems
                        SyncLock CType(_objSeqItems, ICollection).SyncRoot
                            _objSeqItems.Clear()
                            For Each x As SeqItem In objItems
                                ' Packets are cloned so later edits to the caller's packets do not
                                ' reach the stored sequence.
                                _objSeqItems.Add(New SeqItem(x.Time, CType(x.Packet.Clone, Packet)))
                            Next
                        End SyncLock
                        Return True
                    Case Else
                        Return False
                End Select
            End SyncLock
        End Function

        ''' <summary>Substitiutes the value of a 'Slot' property on all packets matching the bytOldSlot value with the bytNewSlot value.</summary>
        ''' <param name="bytOldSlot">Old slot value.</param>
        ''' <param name="bytNewSlot">New slot value.</param>
        Public Function SubstituteSlot(ByVal bytOldSlot As Byte, ByVal bytNewSlot As Byte) As Boolean
            SyncLock _objStatusLock
                Select Case _enuStatus
                    Case SeqStatus.Idle, SeqStatus.Playing
                        ' The status lock is always taken before SyncRoot, here and in Record and
                        ' SetItems. RecordPacket takes only SyncRoot, so keep this order when
                        ' adding code.
                        SyncLock CType(_objSeqItems, ICollection).SyncRoot
                            For Each s As SeqItem In _objSeqItems
                                Select Case s.Packet.OpCode
                                    Case OpCodes.OPC_LOCO_SPD, OpCodes.OPC_LOCO_DIRF, OpCodes.OPC_LOCO_SND, OpCodes.OPC_MOVE_SLOTS
                                        ' Slot is late bound through CObj. Every opcode listed
                                        ' above must map to a packet type with a Slot property, or
                                        ' this fails at run time.
                                        With CObj(s.Packet)
                                            If .Slot = bytOldSlot Then
                                                .Slot = bytNewSlot
                                            End If
                                        End With
                                End Select
                            Next
                        End SyncLock
                        Return True
                    Case Else
                        Return False
                End Select
            End SyncLock
        End Function

        ''' <summary>Initiate the recording from current Loconet traffic.</summary>
        ''' <remarks>This initiates the recording.  A call to <see cref="Stop"></see> should be
        '''          initiated after recording has taken place.</remarks>
        Public Function Record() As Boolean
            SyncLock _objStatusLock
                If _enuStatus = SeqStatus.Idle Then 'If the Sequence is available...
                    _enuStatus = SeqStatus.Recording    'Update to record status
                    SyncLock CType(_objSeqItems, ICollection).SyncRoot
                        _objSeqItems.Clear()            'Clear the internal storage
                    End SyncLock
                    ' The handler runs on the Loconet worker thread, so RecordPacket guards the
                    ' list with SyncRoot. The status is set to Recording before packets can
                    ' arrive.
                    AddHandler CtcService.LoconetService.RxPacketOnWorkerThread, AddressOf RecordPacket    'Create a new event listener to make the recording
                Else : Return False
                End If
            End SyncLock
            ' The notification is raised outside the status lock, after the state change is
            ' complete.
            NotifyObjectChanged(Me)
            Return True
        End Function

        ''' <summary>Records new packets to the internal storage.</summary>
        ''' <param name="objPacket">New loconet packet.</param>
        ''' <remarks>This is the <see cref="E:LoconetService.RxPacketOnWorkerThread">LoconetService.RxPacketOnWorkerThread</see> event handler that is added from a call to <see cref="Record"></see>.</remarks>
        Private Sub RecordPacket(ByVal objPacket As Loconet.Packet)
            ' A Static local in an instance method belongs to this instance and lives across
            ' calls. It is reset only when the first packet lands in an empty list, and Record
            ' always clears the list first. For example, timestamps 100.0 and 100.4 are stored as
            ' 0 and 0.4.
            Static dblStartTime As Double
            Select Case objPacket.OpCode
                ' OPC_LOCO_ADR is recorded but is not a priority opcode in PlayInvoke, so it is
                ' replayed through TxPacket. SubstituteSlot also leaves it unchanged.
                Case OpCodes.OPC_LOCO_ADR, OpCodes.OPC_LOCO_SND, OpCodes.OPC_LOCO_DIRF, OpCodes.OPC_LOCO_SPD, OpCodes.OPC_MOVE_SLOTS
                    SyncLock CType(_objSeqItems, ICollection).SyncRoot
                        If _objSeqItems.Count = 0 Then
                            dblStartTime = objPacket.TimeStamp
                        End If
                        'Create and add the new SeqItem
                        Dim objNewPacket As Packet = CType(objPacket.Clone, Packet) 'Clone the packet in case the reference changes/disappears
                        ' The clone drops Tag, so stored and serialized items carry only packet
                        ' data.
                        objNewPacket.Tag = Nothing                      'Clear the tag to clear unnecessary data
                        _objSeqItems.Add( _
                            New SeqItem(objPacket.TimeStamp - dblStartTime, objNewPacket))
                    End SyncLock
            End Select
        End Sub

        ''' <summary>Play the <see cref="SeqItems">SeqItems</see> collection.</summary>
        Public Function Play() As Boolean
            SyncLock _objStatusLock
                If _enuStatus = SeqStatus.Idle Then 'If the Sequence is available...
                    _enuStatus = SeqStatus.Playing  'Update to play status
                    _objPlayThread = New Thread(AddressOf PlayInvoke)   'Create the playback thread
                    With _objPlayThread
                        .IsBackground = True
                        .Name = "CtcSequencePlay"
                        .Priority = ThreadPriority.Normal
                        ' The thread gets a deep copy from GetItems, so SetItems or
                        ' SubstituteSlot, which are allowed while Playing, change the stored items
                        ' but never the run already in progress.
                        .Start(GetItems)  'Start the playing thread by passing in a copy of the _objSeqItems list.
                    End With
                Else : Return False
                End If
            End SyncLock
            NotifyObjectChanged(Me)
            Return True
        End Function

        ''' <summary>This method will play the contents of the pased <see href="Sequence.SeqItems">SeqItems</see> storage.</summary>
        ''' <param name="objSeqItems">Local reference to the internal data storage.</param>
        ''' <remarks>This routine is invoked from the internal <see href="System.Threading.Thread">Thread</see>.</remarks>
        Private Sub PlayInvoke(ByVal objSeqItems As List(Of SeqItem))
            With Stopwatch.StartNew
                ' Time values are seconds from the first item, matching Elapsed.TotalSeconds. The
                ' unnumbered wait loop spins without sleeping until each item is due, so this
                ' thread keeps a CPU busy for the whole playback.
                For Each s As SeqItem In objSeqItems
                    'Wait for the appropriate time
                    Do While s.Time > .Elapsed.TotalSeconds : Loop
                    'Send the packet
                    Select Case s.Packet.OpCode
                        Case Loconet.OpCodes.OPC_LOCO_DIRF, Loconet.OpCodes.OPC_LOCO_SND, Loconet.OpCodes.OPC_LOCO_SPD, Loconet.OpCodes.OPC_MOVE_SLOTS
                            CtcService.LoconetService.TxPriorityPacket(s.Packet, CancellationToken.None)
                        Case Else
                            CtcService.LoconetService.TxPacket(s.Packet, CancellationToken.None)
                    End Select
                Next
            End With
            ' This is reached only when every item has been sent. An aborted run is reset to Idle
            ' by Stop instead.
            SyncLock _objStatusLock
                _enuStatus = SeqStatus.Idle
            End SyncLock
            NotifyObjectChanged(Me)
        End Sub

        ''' <summary>Stops recording or playing.</summary>
        Public Sub [Stop]()
            SyncLock _objStatusLock
                Select Case _enuStatus
                    Case SeqStatus.Recording    'Currently recording
                        RemoveHandler _
                            CtcService.LoconetService.RxPacketOnWorkerThread,
                            AddressOf RecordPacket    'Release the RxPacketOnWorkerThread event
                    Case SeqStatus.Playing      'Currently playing
                        If _objPlayThread IsNot Nothing Then
                            With _objPlayThread
                                ' Abort followed by Join ensures no further packets are sent once
                                ' Stop returns. In this case PlayInvoke never reaches its own
                                ' reset to Idle.
                                .Abort()
                                .Join()
                            End With
                            _objPlayThread = Nothing
                        Else : Exit Sub
                        End If
                    ' Idle has nothing to stop, so this returns without raising a change
                    ' notification.
                    Case Else : Exit Sub
                End Select
                _enuStatus = SeqStatus.Idle
            End SyncLock
            NotifyObjectChanged(Me)
        End Sub

#End Region


#Region "Class Items"

        ''' <summary>This class holds the <see href="Packet">Packet</see> and timestamp details.</summary>
        <Serializable> Public NotInheritable Class SeqItem
            Implements ISerializable, IComparable(Of SeqItem)

            ''' <summary>The time stamp of this packet</summary>
            Private _dblTime As Double

            ''' <summary>A copy of the Loconet <see cref="Packet">Packet</see></summary>
            Private _objPacket As Loconet.Packet

            ''' <summary>Default constructor for new SeqItems.</summary>
            Public Sub New(ByVal dblTime As Double, ByVal objPacket As Loconet.Packet)
                _dblTime = dblTime
                _objPacket = objPacket
            End Sub

            ''' <summary>Constructor used for de-serialization.</summary>
            ''' <param name="info">Serialization info.</param>
            ''' <param name="context">Serialization context.</param>
            Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
                ' The keys "Time" and "Packet" must match those written in GetObjectData.
                _dblTime = info.GetDouble("Time")
                _objPacket = CType(info.GetValue("Packet", GetType(Object)), Loconet.Packet)
            End Sub

            <SecurityPermission(SecurityAction.LinkDemand, Flags:=SecurityPermissionFlag.SerializationFormatter)> _
            Protected Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
                info.AddValue("Time", _dblTime)
                info.AddValue("Packet", _objPacket)
            End Sub

            ''' <summary>The timestamp of the packet.</summary>
            Public Property Time() As Double
                Get
                    Return _dblTime
                End Get
                Set(ByVal value As Double)
                    _dblTime = value
                End Set
            End Property

            ''' <summary>The <see href="Packet">Packet</see> data.</summary>
            Public Property Packet() As Loconet.Packet
                Get
                    Return _objPacket
                End Get
                Set(ByVal value As Loconet.Packet)
                    _objPacket = value
                End Set
            End Property

            ''' <summary>Compares two SeqItems for sorting.</summary>
            ''' <param name="other">Peer to sort against.</param>
            Private Function CompareTo(ByVal other As SeqItem) As Integer Implements IComparable(Of SeqItem).CompareTo
                ' This orders items by the sign of the time difference. Equal times, and any
                ' comparison involving NaN, return 0.
                Dim dblTest As Double = Me.Time - other.Time
                If dblTest < 0 Then
                    Return -1
                ElseIf dblTest > 0 Then
                    Return 1
                Else : Return 0
                End If
            End Function
        End Class

        ''' <summary>Defines the various values that can be assigned to the <see cref="Sequence.Status">Status</see> property.</summary>
        Public Enum SeqStatus As Byte
            ''' <summary>Represents a <see cref="Sequence.Status">Status</see> where the <see cref="Sequence">Sequence</see> is idle.</summary>
            Idle = 0

            ''' <summary>Represents a <see cref="Sequence.Status">Status</see> where the <see cref="Sequence">Sequence</see> is recording Loconet activity.</summary>
            Recording = 1

            ''' <summary>Represents a <see cref="Sequence.Status">Status</see> where the <see cref="Sequence">Sequence</see> is playing a previously recorded Loconet activity.</summary>
            Playing = 2
        End Enum

#End Region

    End Class

End Namespace
