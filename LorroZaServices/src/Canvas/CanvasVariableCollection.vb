' List of CanvasVariableDTO items, serialized with Variable as each item's element name.
Imports System.Runtime.Serialization

Namespace Canvas
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Variable")>
    Public NotInheritable Class CanvasVariableCollection
        Inherits List(Of CanvasVariableDTO)
    End Class
End Namespace
