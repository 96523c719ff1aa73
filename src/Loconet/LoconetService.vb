' Runs a LocoNet link over a serial port. Start opens the port and launches a background TX thread
' that sends queued packets one at a time, always taking the priority queue before the normal
' queue. After each write it waits for the packet's echo and, if the packet asks for one, for a
' response. Incoming bytes arrive on the port's DataReceived thread, are framed into packets by
' their opcode, checked against the packet currently being sent, and raised as events. TxQueues
' links the callers to the TX thread and TxRxSync links the TX and RX threads, each object serving
' as both the lock and the Monitor. Start must run before sends are accepted, and Stop completes
' every pending send with False.
Imports System.IO.Ports
Imports System.Threading
Imports System.Windows.Threading

Namespace Loconet

    ''' <summary>
    ''' Where both are needed, _objTxToken is locked before _objTxQueues, both here and in the
    ''' cancel callback, so a public call and Stop never take the two locks in opposite orders.
    ''' </summary>
    Public NotInheritable Class LoconetService

        ' ================================================================================
        ' Private
        ' ================================================================================

        Private Const PACKET_ECHO_TIMEOUT As UInt16 = 200
        Private Const PACKET_RESPONSE_TIMEOUT As UInt16 = 500

        Private _objSerialPort As SerialPort
        ''' <summary>
        ''' These three settings are read only inside Start, so a change made while the service is
        ''' running takes effect at the next Start.
        ''' </summary>
        Private _bytComPort As Byte = 1
        Private _enuBaudRate As BaudRate = BaudRate._57600
        Private _blnFlowControl As Boolean = True
        ''' <summary>
        ''' Read on each raise rather than captured at Start, so it can be set or cleared at any
        ''' time; when it is Nothing, only the worker-thread event fires.
        ''' </summary>
        Private _objSyncContext As Dispatcher
        ''' <summary>
        ''' Guards the started flag and the creation and teardown of the port, queues and sync
        ''' objects, so Start, Stop, sends and cancellations see one consistent lifecycle state.
        ''' </summary>
        Private _objTxToken As New Object
        Private _blnIsStarted As Boolean
        ''' <summary>
        ''' Created at Start; packet TimeStamps are seconds elapsed on this watch, so they restart
        ''' from zero on every Start.
        ''' </summary>
        Private _objStopWatch As Diagnostics.Stopwatch

        Private _objTxThread As Thread
        ''' <summary>
        ''' The instance is itself the lock and the Monitor: producers Pulse it after enqueueing,
        ''' and the TX thread Waits on it while both queues are empty.
        ''' </summary>
        Private _objTxQueues As TxQueues
        ''' <summary>
        ''' The instance is the lock and Monitor shared by the TX and RX threads; the RX side Pulses
        ''' it when the awaited echo or response arrives.
        ''' </summary>
        Private _objTxRxSync As TxRxSync

        ''' <summary>
        ''' Holds the raw chunk from one Read. Assembly state lives in _objRxBytes and _srtRxPakLen,
        ''' which persist across DataReceived calls, so a packet split over two reads is still
        ''' joined.
        ''' </summary>
        Private _bytaRxBuf() As Byte
        Private _objRxBytes As New List(Of Byte)
        ''' <summary>
        ''' 0 when no length is known, -1 after a variable-length opcode until its count byte
        ''' arrives, otherwise the total byte count that completes the packet.
        ''' </summary>
        Private _srtRxPakLen As Int16

        ' ================================================================================
        ' Events
        ' ================================================================================

        Public Event RxPacketOnWorkerThread(ByVal objPacket As Packet)
        Public Event RxPacketOnSyncThread(ByVal objPacket As Packet)

        ''' <summary>
        ''' Both events get the same Packet instance. The worker event runs synchronously on the RX
        ''' thread with no service lock held. The sync event is only queued with InvokeAsync and not
        ''' awaited, so its handlers may run after later packets have been parsed.
        ''' </summary>
        Private Sub RaiseRxPacketEvent(ByVal objPacket As Packet)
            RaiseEvent RxPacketOnWorkerThread(objPacket)
            If _objSyncContext IsNot Nothing Then
                _objSyncContext.InvokeAsync(Sub() RaiseEvent RxPacketOnSyncThread(objPacket))
            End If
        End Sub

        ' ================================================================================
        ' Public
        ' ================================================================================

        Public Property ComPort As Byte
            Get
                Return _bytComPort
            End Get
            Set(ByVal value As Byte)
                ' A port of 3 becomes "COM3" in Start; 0 is rejected because it would give "COM0".
                If value = 0 Then Throw New ArgumentOutOfRangeException(Nothing, "Invalid COM port. Value can not be 0.")
                _bytComPort = value
            End Set
        End Property

        Public Property BaudRate As BaudRate
            Get
                Return _enuBaudRate
            End Get
            Set(ByVal value As BaudRate)
                _enuBaudRate = value
            End Set
        End Property

        Public Property FlowControl As Boolean
            Get
                Return _blnFlowControl
            End Get
            Set(ByVal value As Boolean)
                _blnFlowControl = value
            End Set
        End Property

        Public ReadOnly Property IsStarted As Boolean
            Get
                Return _blnIsStarted
            End Get
        End Property

        Public Property SyncContext As Dispatcher
            Get
                Return _objSyncContext
            End Get
            Set(ByVal value As Dispatcher)
                _objSyncContext = value
            End Set
        End Property

        ''' <summary>
        ''' With no stopwatch, the Get reaches End Get without a Return, and VB then returns the
        ''' default TimeSpan, which is zero.
        ''' </summary>
        Public ReadOnly Property ElapsedTime As TimeSpan
            Get
                If _objStopWatch IsNot Nothing Then Return _objStopWatch.Elapsed
            End Get
        End Property

        ''' <summary>
        ''' A second call while started does nothing. If opening the port or starting the thread
        ''' fails, Stop tears down whatever was built and an ApplicationException wrapping the cause
        ''' is thrown, leaving the service stopped.
        ''' </summary>
        Public Sub Start()
            SyncLock _objTxToken
                If Not _blnIsStarted Then

                    ' Start serial port
                    Try
                        _objSerialPort = New SerialPort
                        With _objSerialPort
                            .PortName = "COM" & _bytComPort
                            .BaudRate = _enuBaudRate
                            ' RequestToSend handshaking is used only when FlowControl is True;
                            ' otherwise there is no handshaking.
                            .Handshake = If(_blnFlowControl, Handshake.RequestToSend, Handshake.None)
                            .DataBits = 8
                            .Parity = Parity.None
                            .StopBits = StopBits.One
                            .ReadTimeout = 5
                            .WriteTimeout = 5
                            .ReceivedBytesThreshold = 1
                            .Open()
                            ' Bytes left in the driver buffers from before this open are dropped,
                            ' so framing begins on fresh data.
                            .DiscardInBuffer()
                            .DiscardOutBuffer()
                            ' Sized to the driver's read buffer because each DataReceived call
                            ' reads everything pending into this one array.
                            _bytaRxBuf = New Byte(.ReadBufferSize - 1) {}
                        End With
                        AddHandler _objSerialPort.DataReceived, AddressOf RxSerialPortBytes
                    Catch oEx As Exception
                        [Stop]()
                        Throw New ApplicationException("Error occurred connecting to serial port: " & oEx.Message, oEx)
                    End Try

                    ' Start Loconet service
                    _objStopWatch = Stopwatch.StartNew
                    ' New queues, sync state and an empty assembly buffer mean nothing from an
                    ' earlier run carries into this one.
                    _objTxQueues = New TxQueues
                    _objTxRxSync = New TxRxSync
                    _objRxBytes = New List(Of Byte)
                    _srtRxPakLen = 0
                    Try
                        _objTxThread = New Thread(AddressOf TxThread)
                        With _objTxThread
                            .IsBackground = True
                            .Name = "LoconetServiceTx"
                            .Priority = ThreadPriority.Normal
                            .Start()
                        End With
                    Catch oEx As Exception
                        [Stop]()
                        Throw New ApplicationException("Error occurred starting Loconet service thread: " & oEx.Message, oEx)
                    End Try

                    ' Set last, so TxPacket and TxPrioritySpeed accept work only once the port and
                    ' the TX thread both exist.
                    _blnIsStarted = True

                End If
            End SyncLock
        End Sub

        ''' <summary>
        ''' Safe to call when already stopped or half started, since every part is checked for
        ''' Nothing. The TX thread is ended before the queues are read, so no packet moves between
        ''' queue and send while they are collected.
        ''' </summary>
        Public Sub [Stop]()
            Dim lstUnsent As New List(Of Packet)
            SyncLock _objTxToken

                ' Stop Loconet service thread
                If _objTxThread IsNot Nothing Then
                    _objTxThread.Abort()
                    If _objTxThread.IsAlive Then _objTxThread.Join()
                    _objTxThread = Nothing
                End If

                ' Packets still queued, and the one being sent, end as not sent once the lock is
                ' released (a cancel callback may be waiting on it).
                If _objTxQueues IsNot Nothing Then lstUnsent.AddRange(_objTxQueues.PriorityQueue.Concat(_objTxQueues.NormalQueue))
                If _objTxRxSync IsNot Nothing AndAlso _objTxRxSync.AssertedPacket IsNot Nothing Then lstUnsent.Add(_objTxRxSync.AssertedPacket)

                ' Close serial port
                If _objSerialPort IsNot Nothing Then
                    RemoveHandler _objSerialPort.DataReceived, AddressOf RxSerialPortBytes
                    If _objSerialPort.IsOpen Then
                        _objSerialPort.Close()
                    End If
                    _objSerialPort.Dispose()
                    _objSerialPort = Nothing
                End If

                ' Channel
                _objStopWatch = Nothing
                _objTxQueues = Nothing
                _objTxRxSync = Nothing
                _bytaRxBuf = Nothing
                _objRxBytes = Nothing

                ' Mark Stopped
                _blnIsStarted = False

            End SyncLock
            ' These callbacks run after _objTxRxSync has been set to Nothing, so each TxPacket
            ' task completes with False.
            For Each objPacket As Packet In lstUnsent
                If objPacket.OnTxComplete IsNot Nothing Then objPacket.OnTxComplete()
            Next
        End Sub

        ''' <summary>
        ''' The returned task is True when the echo was seen, False when the write failed, the echo
        ''' timed out, or the service was stopped or not started, and Canceled when the token fires
        ''' first.
        ''' </summary>
        Public Function TxPacket(ByVal objPacket As Packet, Optional ByVal sctCancelToken As CancellationToken = Nothing) As Task(Of Boolean)
            Return TxPacket(objPacket, False, sctCancelToken)
        End Function

        Public Function TxPriorityPacket(ByVal objPacket As Packet, Optional ByVal sctCancelToken As CancellationToken = Nothing) As Task(Of Boolean)
            Return TxPacket(objPacket, True, sctCancelToken)
        End Function

        ''' <summary>
        ''' Each call overwrites the packet's OnTxComplete, so a Packet instance should be queued
        ''' only once at a time.
        ''' </summary>
        Private Function TxPacket(ByVal objPacket As Packet, ByVal blnPriority As Boolean, ByVal sctCancelToken As CancellationToken) As Task(Of Boolean)

            ' RunContinuationsAsynchronously keeps awaiting code from running inline on the TX
            ' thread when OnTxComplete sets the result there.
            Dim objTaskComplSrc As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            Dim objCancelReg As CancellationTokenRegistration

            ' If the token is already canceled, Register runs this callback at once, before
            ' objCancelReg is assigned; its Dispose then acts on the default registration. A
            ' packet already taken by the TX thread is still sent, but the task stays Canceled
            ' because the later TrySetResult does nothing.
            objCancelReg = sctCancelToken.Register(
                Sub()
                    SyncLock _objTxToken
                        If _blnIsStarted Then
                            SyncLock _objTxQueues
                                If blnPriority Then
                                    _objTxQueues.PriorityQueue.Remove(objPacket)
                                Else
                                    _objTxQueues.NormalQueue.Remove(objPacket)
                                End If
                            End SyncLock
                        End If
                    End SyncLock
                    objTaskComplSrc.TrySetCanceled()
                    objCancelReg.Dispose()
                End Sub
            )

            ' Skipping the enqueue here lets an already-canceled token return the canceled task
            ' without anything being queued.
            If Not sctCancelToken.IsCancellationRequested Then
                ' The result reflects the echo only: a packet whose response wait timed out still
                ' yields True, and the response, if any, is found in RxPacket.
                objPacket.OnTxComplete = Sub()
                                             objTaskComplSrc.TrySetResult(_objTxRxSync IsNot Nothing AndAlso _objTxRxSync.EchoeReceived)
                                             objCancelReg.Dispose()
                                         End Sub
                SyncLock _objTxToken
                    If _blnIsStarted Then
                        SyncLock _objTxQueues
                            If blnPriority Then
                                _objTxQueues.PriorityQueue.Enqueue(objPacket)
                            Else
                                _objTxQueues.NormalQueue.Enqueue(objPacket)
                            End If
                            Monitor.Pulse(_objTxQueues)
                        End SyncLock
                    Else
                        ' When stopped, the send fails straight away and nothing is queued.
                        Return Task.FromResult(False)
                    End If
                End SyncLock
            End If

            Return objTaskComplSrc.Task

        End Function

        ''' <summary>
        ''' Coalesces speed commands per slot: if a PkSetSlotSpeed for the slot is still waiting in
        ''' the priority queue, it is updated instead of another being added. For example, speed 10
        ''' then 20 for slot 5 before the TX thread dequeues sends a single packet with speed 20. No
        ''' result is returned, and calls made while stopped are dropped.
        ''' </summary>
        Public Sub TxPrioritySpeed(ByVal bytSlot As Byte, ByVal bytSpeed As Byte, Optional ByVal objTag As Object = Nothing)
            SyncLock _objTxToken
                If _blnIsStarted Then
                    SyncLock _objTxQueues
                        Dim objPriSpeed As PkSetSlotSpeed = Nothing
                        For Each objPacket As Packet In _objTxQueues.PriorityQueue
                            If TypeOf objPacket Is PkSetSlotSpeed AndAlso DirectCast(objPacket, PkSetSlotSpeed).Slot = bytSlot Then
                                objPriSpeed = objPacket
                                Exit For
                            End If
                        Next
                        ' Dequeue happens under the same _objTxQueues lock, so a packet already
                        ' taken for sending is no longer found here and is never changed mid-send.
                        If objPriSpeed Is Nothing Then
                            _objTxQueues.PriorityQueue.Enqueue(New PkSetSlotSpeed(bytSlot, bytSpeed, objTag))
                            Monitor.Pulse(_objTxQueues)
                        Else
                            objPriSpeed.Speed = bytSpeed
                            objPriSpeed.Tag = objTag
                        End If
                    End SyncLock
                End If
            End SyncLock
        End Sub

        ' ================================================================================
        ' TX thread
        ' ================================================================================

        Private Sub TxThread()
            Dim objPacket As Packet

            Do

                ' Dequeue packet
                objPacket = Nothing
                SyncLock _objTxQueues
                    ' The loop re-checks both queues after each wake-up, so a Pulse that finds
                    ' nothing queued just waits again.
                    While objPacket Is Nothing
                        If _objTxQueues.PriorityQueue.Count > 0 Then
                            objPacket = _objTxQueues.PriorityQueue.Dequeue
                        End If
                        If objPacket Is Nothing AndAlso _objTxQueues.NormalQueue.Count > 0 Then
                            objPacket = _objTxQueues.NormalQueue.Dequeue
                        End If
                        If objPacket Is Nothing Then
                            Monitor.Wait(_objTxQueues)
                        End If
                    End While
                    ' Held as the asserted packet from here, so Stop finds it while it is being sent;
                    ' MatchNeeded stays None until it is written.
                    _objTxRxSync.AssertedPacket = objPacket
                End SyncLock

                ' Set parity byte
                objPacket.SetParityByte()

                ' Marks this instance as outgoing. When its echo is matched, this same object is
                ' what the RX side raises as the received packet.
                objPacket.IsEchoe = True

                ' The write and the setup of the match happen under this lock, so
                ' CreatePacket on the RX thread cannot test for the echo until Monitor.Wait
                ' releases it.
                SyncLock _objTxRxSync

                    ' Send bytes
                    Dim blnIsSent As Boolean = False
                    Try
                        ' WriteTimeout is 5 ms, so a write blocked by handshaking fails quickly
                        ' and takes the not-sent branch.
                        _objSerialPort.Write(objPacket.Bytes, 0, objPacket.Bytes.Length)
                        blnIsSent = True
                    Catch oEx As Exception
                    End Try

                    ' Wait for Echoe/response
                    If blnIsSent Then
                        _objTxRxSync.AssertedPacket = objPacket
                        _objTxRxSync.EchoeReceived = False
                        ' Monitor.Wait returns True only when CreatePacket pulsed it, meaning the
                        ' echo was matched. A response is waited for only after a real echo, so an
                        ' echo timeout skips straight to completion.
                        _objTxRxSync.MatchNeeded = TxRxSync.MatchType.Echo
                        ' Wait for echoe
                        If Monitor.Wait(_objTxRxSync, PACKET_ECHO_TIMEOUT) AndAlso objPacket.NeedsPacketResponse Then
                            ' Wait for actual response
                            _objTxRxSync.MatchNeeded = TxRxSync.MatchType.Response
                            Monitor.Wait(_objTxRxSync, PACKET_RESPONSE_TIMEOUT)
                        End If
                        ' Notify client
                        If objPacket.OnTxComplete IsNot Nothing Then
                            ' Called while _objTxRxSync is still held and before the fields are
                            ' reset, so the callback reads EchoeReceived for this packet.
                            objPacket.OnTxComplete()
                        End If
                        _objTxRxSync.AssertedPacket = Nothing
                        _objTxRxSync.MatchNeeded = TxRxSync.MatchType.None
                    Else
                        ' Cleared so that the callback reports False instead of a stale echo flag
                        ' left by the previous packet.
                        _objTxRxSync.EchoeReceived = False
                        _objTxRxSync.AssertedPacket = Nothing
                        ' Notify client
                        If objPacket.OnTxComplete IsNot Nothing Then
                            objPacket.OnTxComplete()
                        End If
                        ' Skips straight to the next dequeue; leaving the SyncLock releases the
                        ' lock as usual.
                        Continue Do
                    End If

                End SyncLock

            Loop

        End Sub

        ' ================================================================================
        ' RX thread
        ' ================================================================================

        Private Sub RxSerialPortBytes(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)

            ' Ensure correct thread name
            If Thread.CurrentThread.Name = "" Then Thread.CurrentThread.Name = "LoconetServiceRx"

            ' Read data
            Dim intBytesRead As Integer
            ' Runs on the thread SerialPort uses for DataReceived, not on the TX thread or the
            ' dispatcher thread.
            Try
                ' Any exception from reading, parsing or a RxPacketOnWorkerThread handler is
                ' swallowed here, and the rest of that read and the packet being built are dropped.
                intBytesRead = _objSerialPort.Read(_bytaRxBuf, 0, _objSerialPort.BytesToRead)
                ProccessBytes(intBytesRead)
            Catch
                _objRxBytes?.Clear()
                _srtRxPakLen = 0
            End Try

        End Sub

        ''' <summary>
        ''' Applies LocoNet framing: a byte with bit 7 set starts a packet, and bits 5–6 of that
        ''' opcode give its length. For 0xA0, (0xA0 And 0x60) &gt;&gt; 5 = 1, giving 4 bytes. For
        ''' 0xE5 the value is 3, so the next byte is the total count; if it is 0x10, the packet
        ''' completes at 16 bytes.
        ''' </summary>
        Private Sub ProccessBytes(ByVal intBytesRead As Integer)

            For intPos As Integer = 0 To intBytesRead - 1

                ' Get byte
                Dim bytData As Byte = _bytaRxBuf(intPos)

                ' First byte?
                If (bytData And &H80) <> 0 Then

                    ' Complete current packet left
                    If _objRxBytes.Count > 0 Then
                        ' A new opcode arriving before the expected length is reached ends the
                        ' unfinished bytes as incomplete. They can still match an echo, but
                        ' otherwise they become a "Corrupt packet".
                        CreatePacket(False)
                        _objRxBytes.Clear()
                    End If

                    ' Add byte to packet 
                    _objRxBytes.Add(bytData)

                    ' Set packet length
                    Select Case (bytData And &H60) >> 5
                        Case 0 : _srtRxPakLen = 2
                        Case 1 : _srtRxPakLen = 4
                        Case 2 : _srtRxPakLen = 6
                        ' Variable length: the count is only known once the next byte arrives.
                        Case 3 : _srtRxPakLen = -1
                    End Select

                Else

                    ' Add byte to packet 
                    _objRxBytes.Add(bytData)

                    ' Check packet length for variable packets 
                    If _srtRxPakLen = -1 Then
                        ' The count byte includes the opcode and itself. A value already below the
                        ' collected count, such as 1 when 2 bytes are held, can never match, so
                        ' the bytes wait for the next opcode and are then reported as corrupt.
                        _srtRxPakLen = bytData
                    End If

                    ' Create packet if complete
                    If _srtRxPakLen = _objRxBytes.Count Then
                        ' Data bytes arriving without an opcode collect with a length of 0, never
                        ' complete, and are flushed as corrupt when the next opcode arrives.
                        CreatePacket(True)
                        _objRxBytes.Clear()
                        _srtRxPakLen = 0
                    End If

                End If

            Next

        End Sub

        ''' <summary>
        ''' First tries to match the bytes as the echo of the packet being sent. Otherwise it builds
        ''' a packet object by opcode, fills in its bytes and timestamp, checks whether it answers
        ''' the sent packet, and raises it.
        ''' </summary>
        Private Sub CreatePacket(ByVal blnIsComplete As Boolean)

            ' Release thread
            Thread.Sleep(1)

            Dim objPacket As Packet

            ' First check echoe
            SyncLock _objTxRxSync
                ' Only meaningful while the TX thread is in its echo wait; the comparison goes
                ' through the asserted packet's own Equals against the byte list.
                If _objTxRxSync.MatchNeeded = TxRxSync.MatchType.Echo AndAlso
                   _objTxRxSync.AssertedPacket.Equals(_objRxBytes) Then
                    _objTxRxSync.EchoeReceived = True
                    objPacket = _objTxRxSync.AssertedPacket
                    objPacket.TimeStamp = _objStopWatch.Elapsed.TotalSeconds()
                    Monitor.Pulse(_objTxRxSync)
                End If
            End SyncLock

            ' An echo is raised as the sent packet itself and not re-parsed, so it is never also
            ' tested as a response.
            If objPacket IsNot Nothing Then
                RaiseRxPacketEvent(objPacket)
                Return
            End If

            ' Not an Echoe so create packet
            If blnIsComplete Then
                ' Type is chosen by opcode and, for some opcodes, by a later byte. Any combination
                ' with no assignment, such as LISSY byte values &HA to &HC, leaves objPacket as
                ' Nothing and falls through to PkUnknown.
                Select Case _objRxBytes(0)

                    ' Generic behaviors
                    Case OpCodes.OPC_BUSY : objPacket = New PkBusy
                    Case OpCodes.OPC_GPOFF : objPacket = New PkSetPowerOff
                    Case OpCodes.OPC_GPON : objPacket = New PkSetPowerOn
                    Case OpCodes.OPC_IDLE : objPacket = New PkSetEmergStop
                    Case OpCodes.OPC_LOCO_SPD : objPacket = New PkSetSlotSpeed
                    Case OpCodes.OPC_LOCO_DIRF : objPacket = New PkSetSlotDirFunc
                    Case OpCodes.OPC_LOCO_SND : objPacket = New PkSetSlotFunc5to8
                    Case OpCodes.OPC_LOCO_F912 : objPacket = New PkSetSlotFunc9to12
                    Case OpCodes.OPC_SW_REQ : objPacket = New PkSetSwitch
                    Case OpCodes.OPC_SW_REP : objPacket = New PkSwitchInput
                    Case OpCodes.OPC_INPUT_REP : objPacket = New PkInput
                    Case OpCodes.OPC_LONG_ACK : objPacket = New PkLongAck
                    Case OpCodes.OPC_SLOT_STAT1 : objPacket = New PkSlotStatus
                    Case OpCodes.OPC_UNLINK_SLOTS : objPacket = New PkSlotUnlink
                    Case OpCodes.OPC_LINK_SLOTS : objPacket = New PkSlotLink
                    Case OpCodes.OPC_MOVE_SLOTS : objPacket = New PkSlotMove
                    Case OpCodes.OPC_RQ_SL_DATA : objPacket = New PkReqSlotData
                    Case OpCodes.OPC_SW_STATE : objPacket = New PkGetSwitchState
                    Case OpCodes.OPC_LOCO_ADR_P2 : objPacket = New PkSetLocoAdrExp
                    Case OpCodes.OPC_LOCO_ADR : objPacket = New PkSetLocoAdr
                    Case OpCodes.OPC_MULTI_SENSE : objPacket = New PkMultiSense
                    Case OpCodes.OPC_EXP_SLOT_CMD : objPacket = New PkSlotCommand
                    Case OpCodes.OPC_EXP_LOCO_CMD : objPacket = New PkLocoCommand
                    Case OpCodes.OPC_LISSY_UPDATE
                        Select Case _objRxBytes(1)
                            Case &HA
                            Case &HB
                            Case &HC
                            Case &H9 : objPacket = New PkSecurityElem
                            Case &H8 : objPacket = New PkLissy
                        End Select

                    Case OpCodes.OPC_PEER_XFER
                        Select Case _objRxBytes(1)
                            Case 9 : objPacket = New PkFind
                            Case 16
                                ' Index 4 exists here because a second byte of 16 made this a
                                ' 16-byte packet.
                                Select Case _objRxBytes(4)
                                    Case 1 : objPacket = New PkLocoIO
                                    Case Else : objPacket = New PkPeerXfer
                                End Select
                        End Select
                    Case OpCodes.OPC_SL_RD_DATA_P2, OpCodes.OPC_WR_SL_DATA_P2 : objPacket = New PkRdWrSlotDataExp
                    Case OpCodes.OPC_SL_RD_DATA, OpCodes.OPC_WR_SL_DATA
                        ' The third byte picks the slot-data type. For example, 5 lies in 1 To 120
                        ' and gives PkLocoSlot, while 121 or 125 falls to Case Else and gives
                        ' PkRdWrSlotData.
                        Select Case _objRxBytes(2)
                            Case 0 : objPacket = New PkRdWrSlotData
                            Case 1 To 120 : objPacket = New PkLocoSlot
                            Case 123 : objPacket = New PkFastClock
                            Case 124 : objPacket = New PkDccProgram
                            Case 127 : objPacket = New PkComStatOps
                            Case Else : objPacket = New PkRdWrSlotData
                        End Select

                    Case OpCodes.OPC_IMM_PACKET
                        Select Case _objRxBytes(1)
                            Case 11
                                objPacket = New PkImmediate
                            Case 15, 31
                                objPacket = New PkSpecialOem(_objRxBytes(1))
                        End Select
                End Select
            End If

            ' Create unknown/corrupt packet?
            If objPacket Is Nothing Then
                ' Unrecognised complete packets are labelled unknown and incomplete ones corrupt.
                ' The received bytes are then copied into the chosen packet's Bytes from index 0;
                ' List.CopyTo throws if that array is shorter, and RxSerialPortBytes catches it.
                objPacket = New PkUnknown(CByte(_objRxBytes.Count), If(blnIsComplete,
"Unknown packet type",
"Corrupt packet"))
            End If

            ' Set packet data
            _objRxBytes.CopyTo(objPacket.Bytes)

            ' Add timestamp
            objPacket.TimeStamp = _objStopWatch.Elapsed.TotalSeconds()

            ' Check for response to asserted packet
            SyncLock _objTxRxSync
                ' Only while the TX thread awaits a response, and only if the sent packet's
                ' ValidPacketResponse accepts this one. Any other traffic arriving then is raised
                ' normally and does not end the wait.
                If _objTxRxSync.MatchNeeded = TxRxSync.MatchType.Response AndAlso
                   _objTxRxSync.AssertedPacket.ValidPacketResponse(objPacket) Then

                    ' Set response data
                    _objTxRxSync.AssertedPacket.RxPacket = objPacket
                    ' Linking both ways lets the TX task's caller read the reply through RxPacket,
                    ' and lets event subscribers tell which request this packet answers.
                    objPacket.ReqID = _objTxRxSync.AssertedPacket.ID

                    ' Inject asserted packet's tag onto the response tag in case tag is needed by event subscribers
                    objPacket.Tag = _objTxRxSync.AssertedPacket.Tag

                    ' Resume packet response-requested thread
                    Monitor.Pulse(_objTxRxSync)

                End If
            End SyncLock

            ' Notify client
            RaiseRxPacketEvent(objPacket)

        End Sub

        ' ================================================================================
        ' Helper classes
        ' ================================================================================

        Private NotInheritable Class TxQueues
            ''' <summary>
            ''' Both queues are guarded by locking the TxQueues instance that holds them, not the
            ''' queues themselves.
            ''' </summary>
            Friend PriorityQueue As New QueueX(Of Packet)
            Friend NormalQueue As New QueueX(Of Packet)
        End Class

        ''' <summary>
        ''' Shared by the TX and RX threads under its own lock. AssertedPacket is the packet being
        ''' sent, MatchNeeded says which reply the TX thread is waiting for, and EchoeReceived is
        ''' read by the completion callback.
        ''' </summary>
        Private NotInheritable Class TxRxSync
            Friend AssertedPacket As Packet
            Friend MatchNeeded As MatchType
            Friend EchoeReceived As Boolean
            ''' <summary>
            ''' None outside a wait, Echo during the echo wait, and Response only after a matched
            ''' echo on a packet that needs a response.
            ''' </summary>
            Friend Enum MatchType As Byte
                None = 0
                Echo = 1
                Response = 2
            End Enum
        End Class

    End Class

End Namespace
