' Two serializable lists of integer IDs; both write each item as an ID element and differ only in
' type and contract name.
Imports System.Runtime.Serialization

Namespace Extensions

    <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="ID")>
    Public NotInheritable Class ColumnIDCollection
        Inherits List(Of Int32)
    End Class

    <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="ID")>
    Public NotInheritable Class ListItemIDCollection
        Inherits List(Of Int32)
    End Class

End Namespace
