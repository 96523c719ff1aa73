' Defines a sealed, serializable type whose serialization constructor and GetObjectData are both
' empty, so it writes no data when serialized and reads none back.
Namespace CTC
    <Serializable()>
    Friend NotInheritable Class DepricatedSerializedType
        Implements Runtime.Serialization.ISerializable

        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
        End Sub

        ''' <summary>
        ''' Callers that link to GetObjectData must hold the serialization formatter permission.
        ''' </summary>
        <Security.Permissions.SecurityPermission(Security.Permissions.SecurityAction.LinkDemand, Flags:=Security.Permissions.SecurityPermissionFlag.SerializationFormatter)>
        Protected Sub GetObjectData(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext) Implements Runtime.Serialization.ISerializable.GetObjectData
        End Sub
    End Class
End Namespace
