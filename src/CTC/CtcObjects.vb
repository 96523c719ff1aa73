' Defines the typed collections that hold each kind of CTC object, each built on CtcObjectListBase
' and supplying its own default-name prefix through the base's naming counter. Several lists add
' lookups, by Location or by Track, that gather every matching member into a fresh list. Others
' add cleanup or update passes that strip or adjust references to an object handled elsewhere.
' Where such a pass changes an object, it calls NotifyObjectChanged with the list itself as the
' source.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Runtime.Serialization
Imports RRAutoLib.Scripting

Namespace CTC

    ''' <summary>
    ''' A list of Blocks.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class BlocksList
        Inherits CtcObjectListBase(Of Block)

        ''' <summary>
        ''' Friend, so only code in this assembly can create a list; the base sets up the empty
        ''' storage.
        ''' </summary>
        Friend Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Deserialization constructor following the ISerializable pattern; the base restores all
        ''' contents and state from the SerializationInfo.
        ''' </summary>
        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' The counter is incremented before use, so a counter at 4 becomes 5 and the block is
        ''' named "Block5"; if it starts at zero the first name is "Block1".
        ''' </summary>
        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As Block)
            _intNamingCounter += 1
            objCtcObject.DefaultName = "Block" & _intNamingCounter
        End Sub

        ''' <summary>
        ''' Removes all Sensor associations to the passed Sensor.
        ''' </summary>
        Friend Sub RemoveSensorAssoc(ByVal objSensor As Sensor)
            ' Only the Sensor property of each block changes, not _objList itself, so the For Each
            ' enumeration stays valid.
            For Each objBlock In _objList
                ' Reference comparison, so only blocks pointing to this exact Sensor instance are
                ' cleared; blocks with an equal but distinct object are left alone.
                If objBlock.Sensor Is objSensor Then
                    objBlock.Sensor = Nothing
                    ' Notification is raised per block and only for blocks actually changed, with
                    ' this list passed as the source of the change.
                    objBlock.NotifyObjectChanged(Me)
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' A list of Routes.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class RoutesList
        Inherits CtcObjectListBase(Of Route)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' Same pre-increment scheme as the other lists: a counter at 0 yields "Route1".
        ''' </summary>
        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As Route)
            _intNamingCounter += 1
            objCtcObject.DefaultName = "Route" & _intNamingCounter
        End Sub

        ''' <summary>
        ''' Returns a list of items that contain the passed item.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal objTrack As Track) As List(Of Route)
            Get
                ' A new list is built on every access, so callers get an empty list rather than
                ' Nothing when no route uses the track, and changing the result never touches the
                ' routes.
                Item = New List(Of Route)
                For Each objObject In _objList
                    ' Routes keep their order from _objList; a route is added once even though it
                    ' is tested against RouteElements, which is keyed by the track.
                    If objObject.RouteElements.Contains(objTrack) Then Item.Add(objObject)
                Next
            End Get
        End Property

        ''' <summary>
        ''' Removes all Route associations with the passed Track.
        ''' </summary>
        Friend Sub RemoveTrackAssoc(ByVal objTrack As Track)
            For Each objRoute In _objList
                ' The removal touches each route's RouteElements, not _objList, so enumerating the
                ' routes is unaffected; unlike RemoveSensorAssoc, no change notification is raised
                ' here.
                If objRoute.RouteElements.Contains(objTrack) Then objRoute.RouteElements.Remove(objTrack)
            Next
        End Sub

        ''' <summary>
        ''' Updates all items in all Routes containing the passed item.
        ''' </summary>
        Friend Sub UpdateTrackState(ByVal objTrack As Track)
            For Each objRoute In _objList
                If objRoute.RouteElements.Contains(objTrack) Then
                    ' RouteElements can be indexed by the track itself, which works here because
                    ' Contains was checked first.
                    Dim objElement As Route.RouteElement = objRoute.RouteElements.Item(objTrack)
                    ' A track with no States collection cannot hold any state, so every route
                    ' element for it is reset to NoState.
                    If objTrack.States Is Nothing Then
                        objElement.State = Track.TrackState.NoState
                    ElseIf Not objTrack.States.Contains(CByte(objElement.State)) Then
                        ' Example: if the element's state converts to byte 3 and States holds only
                        ' 0 and 1, Contains fails and the element falls back to the enum value of
                        ' the track's default state byte.
                        objElement.State = CType(objTrack.States._bytDefaultState, Track.TrackState)
                    End If
                End If
            Next
        End Sub

    End Class

    ''' <summary>
    ''' A list of Sensors.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class SensorsList
        Inherits CtcObjectListBase(Of Sensor)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As Sensor)
            _intNamingCounter += 1
            objCtcObject.DefaultName = "Sensor" & _intNamingCounter
        End Sub

    End Class

    ''' <summary>
    ''' A list of Signals.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class SignalsList
        Inherits CtcObjectListBase(Of Signal)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As Signal)
            _intNamingCounter += 1
            ' Each list keeps its own prefix, so signals are named "Signal1", "Signal2" and so on.
            objCtcObject.DefaultName = "Signal" & _intNamingCounter
        End Sub

        ''' <summary>
        ''' Returns the Signals found at the given Location.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal sctLocation As Location) As List(Of Signal)
            Get
                ' As with the other location lookups, the result is a fresh list, which may hold
                ' several signals sharing one location or none at all.
                Item = New List(Of Signal)
                For Each objSignal In _objList
                    ' Matching relies on Location.Equals, so signals are found by equal location
                    ' values rather than by the same instance.
                    If objSignal.Location.Equals(sctLocation) Then Item.Add(objSignal)
                Next
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A list of Accessories.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class AccessoriesList
        Inherits CtcObjectListBase(Of Accessory)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As Accessory)
            _intNamingCounter += 1
            objCtcObject.DefaultName = "Accessory" & _intNamingCounter
        End Sub

    End Class

    ''' <summary>
    ''' A list of Labels
    ''' </summary>
    <Serializable>
    Public NotInheritable Class LabelsList
        Inherits CtcObjectListBase(Of Label)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As Label)
            _intNamingCounter += 1
            objCtcObject.DefaultName = "Label" & _intNamingCounter
        End Sub

        ''' <summary>
        ''' Returns all Labels found on the given location.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal sctLocation As Location) As List(Of Label)
            Get
                Item = New List(Of Label)
                For Each objLabel In _objList
                    ' Every label whose location equals the given one is returned, in list order.
                    If objLabel.Location.Equals(sctLocation) Then Item.Add(objLabel)
                Next
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A list of Buttons
    ''' </summary>
    <Serializable>
    Public NotInheritable Class ButtonsList
        Inherits CtcObjectListBase(Of Button)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As Button)
            _intNamingCounter += 1
            objCtcObject.DefaultName = "Button" & _intNamingCounter
        End Sub

        ''' <summary>
        ''' Returns all Buttons found on the given location.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(ByVal sctLocation As Location) As List(Of Button)
            Get
                Item = New List(Of Button)
                For Each objButton In _objList
                    ' Buttons are matched the same way as signals and labels; the returned list is
                    ' independent of _objList.
                    If objButton.Location.Equals(sctLocation) Then Item.Add(objButton)
                Next
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A list of Engines.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class EnginesList
        Inherits CtcObjectListBase(Of Engine)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As Engine)
            _intNamingCounter += 1
            objCtcObject.DefaultName = "Engine" & _intNamingCounter
        End Sub

    End Class

    ''' <summary>
    ''' A list of Sequences.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class SequencesList
        Inherits CtcObjectListBase(Of Sequence)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As Sequence)
            _intNamingCounter += 1
            objCtcObject.DefaultName = "Sequence" & _intNamingCounter
        End Sub

    End Class

    ''' <summary>
    ''' A list of EventScripts.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class EventScriptsList
        Inherits CtcObjectListBase(Of EventScript)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As EventScript)
            _intNamingCounter += 1
            ' The prefix is "Script", the same one StepScriptsList and GlobalScriptsList use;
            ' within this list, only the counter tells the names apart.
            objCtcObject.DefaultName = "Script" & _intNamingCounter
        End Sub

        ''' <summary>
        ''' Removes all EventScriptEvent associations with the passed CtcObject.
        ''' </summary>
        Friend Sub RemoveEventsAssoc(ByVal objObject As ISupportsScriptEvents)
            For Each objScript In _objList
                ' The flag lets each script notify at most once, however many bindings are removed
                ' from it.
                Dim blnChanged As Boolean = False
                Dim intIndex As Integer = 0
                ' An index loop is used instead of For Each because bindings are removed while the
                ' collection is being walked, and Count is re-read on each pass.
                While intIndex < objScript.EventBindings.Count
                    ' Bindings are matched by reference on their Owner, so only bindings owned by
                    ' this exact object go.
                    If objScript.EventBindings.Item(intIndex).Owner Is objObject Then
                        ' After RemoveAt the next binding shifts into the current index, so the
                        ' index is not advanced. Example: bindings [X, X, Y] with X the owner
                        ' remove index 0 twice, then Y at index 0 is kept and the loop ends at
                        ' index 1.
                        objScript.EventBindings.RemoveAt(intIndex)
                        blnChanged = True
                    Else
                        intIndex += 1
                    End If
                End While
                ' Scripts with no matching binding raise no notification.
                If blnChanged Then objScript.NotifyObjectChanged(Me)
            Next
        End Sub

    End Class

    ''' <summary>
    ''' A list of StepScripts.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class StepScriptsList
        Inherits CtcObjectListBase(Of StepScript)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As StepScript)
            _intNamingCounter += 1
            ' Step scripts share the "Script" prefix with the other script lists; a counter at 0
            ' gives "Script1".
            objCtcObject.DefaultName = "Script" & _intNamingCounter
        End Sub

    End Class

    ''' <summary>
    ''' A list of GlobalScripts.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class GlobalScriptsList
        Inherits CtcObjectListBase(Of GlobalScript)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As GlobalScript)
            _intNamingCounter += 1
            ' Global scripts also use "Script" plus this list's counter, so the first one is
            ' "Script1" when the counter starts at zero.
            objCtcObject.DefaultName = "Script" & _intNamingCounter
        End Sub

    End Class

End Namespace
