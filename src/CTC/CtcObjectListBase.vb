Imports System.Runtime.Serialization

Namespace CTC

    ''' <summary>
    ''' A list of CTC objects of one kind, as CtcService holds them. Adding gives an object its default
    ''' name; adding and removing are definition changes.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class CtcObjectListBase(Of T As CtcObjectBase)
        Implements IEnumerable(Of T), ISerializable

        ''' <summary>
        ''' The objects in the order they were added, serialized whole under the key "List".
        ''' </summary>
        Protected _objList As New List(Of T)
        ''' <summary>
        ''' The counter only grows and is saved with the list. After Track1 to Track3, removing
        ''' Track2 and adding again gives Track4, so no default name is reused, even after a load.
        ''' </summary>
        Protected _intNamingCounter As Integer

        Friend Sub New()
        End Sub

        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            _objList = DirectCast(info.GetValue("List", GetType(List(Of T))), List(Of T))
            _intNamingCounter = info.GetInt32("NamingCounter")
        End Sub

        Protected Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            info.AddValue("List", _objList)
            info.AddValue("NamingCounter", _intNamingCounter)
        End Sub

        Protected MustOverride Sub AssignDefaultName(objCtcObject As T)

        ''' <summary>
        ''' Duplicates are not checked. Adding the same object twice lists it twice and gives it a
        ''' newer default name.
        ''' </summary>
        Public Sub Add(objCtcObject As T)
            CtcIsStartedException.Check()
            AssignDefaultName(objCtcObject)
            _objList.Add(objCtcObject)
        End Sub

        ''' <summary>
        ''' There is no started check here; callers such as DeleteSelf make it through the base
        ''' DeleteSelf before removing.
        ''' </summary>
        Friend Sub Remove(objCtcObject As T)
            _objList.Remove(objCtcObject)
        End Sub

        Public Function Contains(objCtcObject As T) As Boolean
            Return _objList.Contains(objCtcObject)
        End Function

        ''' <summary>
        ''' Returns the object with the given ID, or Nothing.
        ''' </summary>
        Default Public ReadOnly Property Item(objID As Guid) As T
            Get
                ' Find returns the first match, or Nothing when no object has the ID.
                Return _objList.Find(Function(o) o.ID = objID)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _objList.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return _objList.GetEnumerator
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _objList.GetEnumerator
        End Function

    End Class

    ''' <summary>
    ''' A list of Tracks.
    ''' </summary>
    <Serializable>
    Public NotInheritable Class TracksList
        Inherits CtcObjectListBase(Of Track)

        Friend Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub

        Protected Overrides Sub AssignDefaultName(ByVal objCtcObject As Track)
            ' The counter is raised before use, so the first track added gets the default name
            ' Track1.
            _intNamingCounter += 1
            objCtcObject.DefaultName = "Track" & _intNamingCounter
        End Sub

    End Class

End Namespace
