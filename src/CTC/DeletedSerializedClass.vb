' Serializable placeholder whose ISerializable members read and write nothing. A stream entry of
' this type deserializes into an empty object, and serializing it adds no data.
Imports System.Runtime.Serialization

Namespace CTC
<Serializable()> _
Friend NotInheritable Class DeletedSerializedClass
    Implements ISerializable

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
        ByVal context As System.Runtime.Serialization.StreamingContext)

        ' Nothing to do here.

    End Sub
    Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        ' Nothing to do here

    End Sub
End Class
End Namespace
