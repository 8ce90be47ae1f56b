' Serializable list of integer file IDs, each written as an ID element.
Imports System.Runtime.Serialization

Namespace Storage

    <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="ID")>
    Public NotInheritable Class FileIdCollection
        Inherits List(Of Integer)
    End Class

End Namespace
