' List of stage nodes, serialized with Stage as each item's element name, used as
' ProcessViewDTO.Stages.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Canvas.Process
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Stage")>
    Public NotInheritable Class StageNodeCollection
        Inherits List(Of StageNodeDTO)
    End Class
End Namespace
