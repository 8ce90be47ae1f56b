' Serializable request bundling a document ID, an element ID, an optional nullable entity ID, a
' Refresh flag and a ContextValueCollection. ElementServiceClient.GetCachedData sends it as its
' only argument.
Imports System.Runtime.Serialization
Imports LorroZa.Services.Rules

Namespace Canvas

    <DataContract([Namespace]:="http://schemas.example/v5.3.0/services")>
    Public NotInheritable Class ElementRequest

        <DataMember()>
        Public Property DocumentID() As System.Guid

        <DataMember()>
        Public Property ElementID() As System.Guid

        <DataMember()>
        Public Property EntityID() As Integer?

        <DataMember()>
        Public Property Refresh() As Boolean

        <DataMember()>
        Public Property Values() As ContextValueCollection

    End Class

End Namespace
