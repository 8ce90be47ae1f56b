' List of status nodes, serialized with Status as each item's element name.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Canvas.Process
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Status")>
    Public NotInheritable Class StatusNodeCollection
        Inherits List(Of StatusNodeDTO)
    End Class
End Namespace
