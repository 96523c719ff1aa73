Namespace CTC

    ''' <summary>
    ''' The states of a stateful CTC object (a turnout's positions, a signal's aspects, an accessory's states). Each state
    ''' is a named list of LocoNet packets that is sent to put the layout in that state.
    ''' </summary>
    ''' <remarks>
    ''' A state is found by its value (for a turnout, a <see cref="Track.TrackState"/> value) or by its name. One state is
    ''' active; the disposition tells whether it is Set, Pending (its packets are being sent) or Locked (by a route).
    ''' </remarks>
    <Serializable()>
    Public NotInheritable Class PkStatesList

        Private _objStatesList As New List(Of State)
        Friend _bytCurrentState As Byte
        Friend _bytDefaultState As Byte
        Friend _enuDisposition As StateDisposition = StateDisposition.Set
        ''' <summary>The owning object; the owner sets it in its Initialize.</summary>
        <NonSerialized()> Friend _objParent As CtcObjectBase

        Public Enum StateDisposition As Byte
            [Set]
            Pending
            Locked
        End Enum

        ''' <summary>
        ''' A named state: the LocoNet packets sent, in order, to set it.
        ''' </summary>
        <Serializable()>
        Public NotInheritable Class State
            Inherits List(Of Loconet.Packet)

            Friend _bytValue As Byte
            Private _strName As String

            Friend Sub New(bytValue As Byte, strName As String)
                _bytValue = bytValue
                _strName = strName
            End Sub

            Public ReadOnly Property Name As String
                Get
                    Return _strName
                End Get
            End Property

        End Class

#Region " List "

        ''' <summary>
        ''' Adds a state with its packets. The first state added is the default and the active one.
        ''' </summary>
        Public Function Add(bytValue As Byte, strName As String, ParamArray objPackets() As Loconet.Packet) As State
            CtcIsStartedException.Check()
            Dim objState As New State(bytValue, strName)
            objState.AddRange(objPackets)
            If _objStatesList.Count = 0 Then
                _bytDefaultState = bytValue
                _bytCurrentState = bytValue
            End If
            _objStatesList.Add(objState)
            Return objState
        End Function

        Default Public ReadOnly Property Item(bytValue As Byte) As State
            Get
                Return _objStatesList.Find(Function(objState) objState._bytValue = bytValue)
            End Get
        End Property

        Default Public ReadOnly Property Item(strName As String) As State
            Get
                Return _objStatesList.Find(Function(objState) objState.Name = strName)
            End Get
        End Property

        Public Function Contains(bytValue As Byte) As Boolean
            Return Item(bytValue) IsNot Nothing
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return _objStatesList.Count
            End Get
        End Property

        ''' <summary>
        ''' Gets the active state.
        ''' </summary>
        Public ReadOnly Property Active As State
            Get
                Return Item(_bytCurrentState)
            End Get
        End Property

        ''' <summary>
        ''' Gets the state after the active one, in the order they were added; after the last comes the first.
        ''' </summary>
        Public ReadOnly Property [Next] As State
            Get
                If _objStatesList.Count = 0 Then Return Nothing
                Return _objStatesList((_objStatesList.IndexOf(Active) + 1) Mod _objStatesList.Count)
            End Get
        End Property

        Public ReadOnly Property Disposition As StateDisposition
            Get
                Return _enuDisposition
            End Get
        End Property

#End Region

#Region " Set State "

        ''' <summary>
        ''' Checks that the request is not cancelled, that the state belongs to this list and that the object is neither
        ''' pending nor locked.
        ''' </summary>
        ''' <param name="strGivenKey">The name or value the state was asked for by, for the message.</param>
        Friend Function SetStateValidate(objState As State, strGivenKey As String, sctCancelToken As Threading.CancellationToken) As Task(Of Boolean)
            If sctCancelToken.IsCancellationRequested Then
                CtcService.PostMessage(CtcService.MessageCat.Native, $"[{_objParent}] action was canceled. Action aborted.")
                Return Task.FromResult(False)
            End If
            If objState Is Nothing OrElse Not _objStatesList.Contains(objState) Then
                CtcService.PostMessage(CtcService.MessageCat.Error, $"[{_objParent}] has no state [{strGivenKey}]. Action aborted.")
                Return Task.FromResult(False)
            End If
            Select Case _enuDisposition
                Case StateDisposition.Pending
                    CtcService.PostMessage(CtcService.MessageCat.Error, $"[{_objParent}] is in a pending disposition. Action aborted.")
                    Return Task.FromResult(False)
                Case StateDisposition.Locked
                    CtcService.PostMessage(CtcService.MessageCat.Native, $"[{_objParent}] is locked. Action aborted.")
                    Return Task.FromResult(False)
            End Select
            Return Task.FromResult(True)
        End Function

        ''' <summary>
        ''' Sends the state's packets over LocoNet (in simulation mode, sends nothing) and makes it the active state.
        ''' </summary>
        ''' <param name="blnByRoute">True when a route sets the state: the route keeps the disposition itself.
        ''' Otherwise the disposition is Pending while the packets are sent.</param>
        ''' <returns>False if a packet was not confirmed by its echo or its send was cancelled; the active state is then
        ''' unchanged.</returns>
        Friend Async Function SetStatePerform(objState As State, blnByRoute As Boolean, sctCancelToken As Threading.CancellationToken) As Task(Of Boolean)
            If Not blnByRoute Then
                Await SetDispositionAndInvoke(StateDisposition.Pending, sctCancelToken)
                _objParent.NotifyObjectChanged(Me)
            End If
            If Not CtcService.SimulationMode Then
                ' A clone goes out, so the stored packet is never the one in the transmit queue.
                For Each objPacket As Loconet.Packet In objState
                    Dim blnSent As Boolean
                    Try
                        blnSent = Await CtcService.LoconetService.TxPacket(DirectCast(objPacket.Clone, Loconet.Packet), sctCancelToken)
                    Catch ex As OperationCanceledException
                        ' A cancelled send counts as a send that failed.
                        blnSent = False
                    End Try
                    If Not blnSent Then
                        CtcService.PostMessage(CtcService.MessageCat.Error, $"[{_objParent}] could not send state [{objState.Name}].")
                        If Not blnByRoute Then Await SetDispositionAndInvoke(StateDisposition.Set, sctCancelToken)
                        _objParent.NotifyObjectChanged(Me)
                        Return False
                    End If
                Next
            End If
            _bytCurrentState = objState._bytValue
            If Not blnByRoute Then Await SetDispositionAndInvoke(StateDisposition.Set, sctCancelToken)
            _objParent.NotifyObjectChanged(Me)
            Return True
        End Function

        ''' <summary>
        ''' Sets the disposition.
        ''' </summary>
        Friend Function SetDispositionAndInvoke(enuDisposition As StateDisposition, sctCancelToken As Threading.CancellationToken) As Task
            _enuDisposition = enuDisposition
            Return Task.FromResult(0)
        End Function

#End Region

#Region " CtcObjectBase support "

        ''' <summary>
        ''' A loaded definition holds no pending change and no route lock; a state load restores a lock.
        ''' </summary>
        Friend Sub PostDeserialize()
            _enuDisposition = StateDisposition.Set
        End Sub

        ''' <summary>
        ''' The active state must be one of the list; if it is not, the default state becomes active.
        ''' </summary>
        Friend Sub Initialize()
            If Not Contains(_bytCurrentState) Then _bytCurrentState = _bytDefaultState
        End Sub

        ''' <summary>
        ''' A copy of the list that shares the State objects.
        ''' </summary>
        Friend Function ShallowClone() As PkStatesList
            Dim objClone As PkStatesList = DirectCast(MemberwiseClone(), PkStatesList)
            objClone._objStatesList = New List(Of State)(_objStatesList)
            Return objClone
        End Function

#End Region

    End Class

End Namespace
