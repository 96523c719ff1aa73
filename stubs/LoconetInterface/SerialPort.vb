' STAND-IN: not the real thing. This SerialPort stands in for the LocoNet interface (a device) on a
' COM port; the simulated command station behind it is CommandStation.vb. It has only the members
' that src/Loconet/LoconetService.vb calls.
Imports System.IO
Imports System.Reflection

Public Class SerialPort : Implements IDisposable

    Private Const ANSWER_DELAY As Integer = 30   ' ms between the echo and each answer

    Private _objStation As CommandStation
    Private _blnIsOpen As Boolean
    Private ReadOnly _objInbox As New Queue(Of Tuple(Of Byte(), Boolean))
    Private ReadOnly _objRxBytes As New List(Of Byte)
    Private ReadOnly _objEventArgs As SerialDataReceivedEventArgs =
        DirectCast(Activator.CreateInstance(GetType(SerialDataReceivedEventArgs), BindingFlags.Instance Or BindingFlags.NonPublic,
                                            Nothing, New Object() {SerialData.Chars}, Nothing), SerialDataReceivedEventArgs)

    Public Event DataReceived As SerialDataReceivedEventHandler

    Public Property PortName As String = "COM1"
    Public Property BaudRate As Integer = 9600
    Public Property Handshake As Handshake
    Public Property DataBits As Integer = 8
    Public Property Parity As Parity
    Public Property StopBits As StopBits = StopBits.One
    Public Property ReadTimeout As Integer
    Public Property WriteTimeout As Integer
    Public Property ReceivedBytesThreshold As Integer = 1

    Public ReadOnly Property ReadBufferSize As Integer
        Get
            Return 4096
        End Get
    End Property

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _blnIsOpen
        End Get
    End Property

    Public ReadOnly Property BytesToRead As Integer
        Get
            SyncLock _objRxBytes
                Return _objRxBytes.Count
            End SyncLock
        End Get
    End Property

    Public Sub Open()
        _objStation = CommandStation.Find(PortName)
        If _objStation Is Nothing Then Throw New IOException("The port '" & PortName & "' does not exist.")
        _blnIsOpen = True
        _objStation.Attach(Me)
        Dim objThread As New Thread(AddressOf PortThread)
        objThread.IsBackground = True
        objThread.Name = "StandInSerialPort"
        objThread.Start()
    End Sub

    Public Sub Close()
        If _objStation IsNot Nothing Then _objStation.Detach(Me)
        SyncLock _objInbox
            _blnIsOpen = False
            Monitor.Pulse(_objInbox)
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    Public Sub DiscardInBuffer()
        SyncLock _objRxBytes
            _objRxBytes.Clear()
        End SyncLock
    End Sub

    Public Sub DiscardOutBuffer()
    End Sub

    ' Returns at once: the packet is echoed, then answered, on the port's thread.
    Public Sub Write(bytaBuffer() As Byte, intOffset As Integer, intCount As Integer)
        If Not _blnIsOpen Then Throw New InvalidOperationException("The port is closed.")
        Dim bytaPacket(intCount - 1) As Byte
        Array.Copy(bytaBuffer, intOffset, bytaPacket, 0, intCount)
        _objStation.Record(bytaPacket)
        Enqueue(bytaPacket, True)
    End Sub

    Public Function Read(bytaBuffer() As Byte, intOffset As Integer, intCount As Integer) As Integer
        SyncLock _objRxBytes
            Dim intRead As Integer = Math.Min(intCount, _objRxBytes.Count)
            _objRxBytes.CopyTo(0, bytaBuffer, intOffset, intRead)
            _objRxBytes.RemoveRange(0, intRead)
            Return intRead
        End SyncLock
    End Function

    ' Queues bytes for the library: a packet written (echoed, then answered) or from the layout.
    Friend Sub Enqueue(bytaData() As Byte, blnWritten As Boolean)
        SyncLock _objInbox
            _objInbox.Enqueue(Tuple.Create(bytaData, blnWritten))
            Monitor.Pulse(_objInbox)
        End SyncLock
    End Sub

    Private Sub PortThread()
        Do
            Dim objItem As Tuple(Of Byte(), Boolean)
            SyncLock _objInbox
                While _blnIsOpen AndAlso _objInbox.Count = 0
                    Monitor.Wait(_objInbox)
                End While
                If Not _blnIsOpen Then Return
                objItem = _objInbox.Dequeue
            End SyncLock
            Deliver(objItem.Item1)
            If objItem.Item2 Then
                For Each bytaAnswer As Byte() In _objStation.Process(objItem.Item1)
                    Thread.Sleep(ANSWER_DELAY)
                    Deliver(bytaAnswer)
                Next
            End If
        Loop
    End Sub

    Private Sub Deliver(bytaData() As Byte)
        If Not _blnIsOpen Then Return
        SyncLock _objRxBytes
            _objRxBytes.AddRange(bytaData)
        End SyncLock
        RaiseEvent DataReceived(Me, _objEventArgs)
    End Sub

End Class
