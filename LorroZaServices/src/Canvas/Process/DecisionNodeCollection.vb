' List of decision nodes, serialized with Decision as each item's element name, held by
' ProcessDecisionsDTO.
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Canvas.Process
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Decision")>
    Public NotInheritable Class DecisionNodeCollection
        Inherits List(Of DecisionNodeDTO)
    End Class
End Namespace
