' List of key nodes, serialized with Key as each item's element name.
Imports System.Runtime.Serialization

Namespace Canvas.Process
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Key")>
    Public NotInheritable Class KeyNodeCollection
        Inherits List(Of KeyNodeDTO)
    End Class
End Namespace
