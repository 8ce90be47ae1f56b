' Serializable input for DataTagServiceClient.ReplaceTags. It holds the Text to process together
' with an entity ID and a row ID, both nullable.
Imports System.Runtime.Serialization

Namespace DataTags

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class DataTagRequest

        <DataMember()>
        Public Property EntityId() As Integer?

        <DataMember()>
        Public Property RowId() As Integer?

        <DataMember()>
        Public Property Text() As String

    End Class

End Namespace
