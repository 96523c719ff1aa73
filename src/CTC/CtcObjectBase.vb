Imports System.Runtime.Serialization

Namespace CTC

    ''' <summary>
    ''' The base of every CTC object: an ID, a name, serialization under CtcService.SerializationContent
    ''' and the hooks the service calls.
    ''' </summary>
    <Serializable()>
    Public MustInherit Class CtcObjectBase
        Implements ISerializable

#Region " Fields "

        Private _objID As Guid = Guid.NewGuid
        Private _strName As String
        Private _strDefaultName As String

#End Region

#Region " Constructors & Serialization "

        Protected Sub New()
        End Sub

        ''' <summary>
        ''' The ID is read for every content, so a State stream finds the live object with the same ID.
        ''' </summary>
        Protected Sub New(info As SerializationInfo, context As StreamingContext)
            _objID = DirectCast(info.GetValue("ID", GetType(Guid)), Guid)
            If CtcService.SerializationContent = SerializationContent.Definition Then
                _strName = info.GetString("Name")
                _strDefaultName = info.GetString("DefaultName")
            End If
        End Sub

        Protected Overridable Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            info.AddValue("ID", _objID)
            If CtcService.SerializationContent = SerializationContent.Definition Then
                info.AddValue("Name", _strName)
                info.AddValue("DefaultName", _strDefaultName)
            End If
        End Sub

#End Region

#Region " Properties "

        Public ReadOnly Property ID As Guid
            Get
                Return _objID
            End Get
        End Property

        ''' <summary>
        ''' The name given, or the default name the object's list gave it when none is given.
        ''' </summary>
        Public Property Name As String
            Get
                If String.IsNullOrEmpty(_strName) Then Return _strDefaultName
                Return _strName
            End Get
            Set(value As String)
                CtcIsStartedException.Check()
                _strName = value
            End Set
        End Property

        Public Property DefaultName As String
            Get
                Return _strDefaultName
            End Get
            Friend Set(value As String)
                _strDefaultName = value
            End Set
        End Property

#End Region

#Region " Events "

        Public Event ObjectChanged(objSender As Object, objCtcObject As CtcObjectBase)

        Friend Sub NotifyObjectChanged(objSender As Object)
            RaiseEvent ObjectChanged(objSender, Me)
        End Sub

#End Region

#Region " Overridables "

        ''' <summary>
        ''' Called on every loaded object after the whole stream is read, before Initialize.
        ''' </summary>
        Friend Overridable Sub PostDeserialize()
        End Sub

        ''' <summary>
        ''' Called on every object after a load, once PostDeserialize has run on all of them.
        ''' </summary>
        Friend Overridable Sub Initialize()
        End Sub

        ''' <summary>
        ''' Announces the stored state (as loaded) to the host.
        ''' </summary>
        Protected Sub InitStoredState()
            NotifyObjectChanged(Me)
        End Sub

        ''' <summary>
        ''' Deleting is a definition change; derived classes remove their associations and leave their list.
        ''' </summary>
        Public Overridable Sub DeleteSelf()
            CtcIsStartedException.Check()
        End Sub

        Friend Overridable Function Clone() As Object
            Return MemberwiseClone()
        End Function

        Friend Overridable Function AfterCtcServiceStart() As Task
            Return Task.FromResult(0)
        End Function

        Friend Overridable Sub BeforeCtcServiceStop()
        End Sub

        Friend Overridable Sub AfterCtcServiceStop()
        End Sub

#End Region

    End Class

End Namespace
