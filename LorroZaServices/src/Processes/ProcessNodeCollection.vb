' Serializable list of process nodes, each written as a Node element in the services namespace.
Imports System.Runtime.Serialization

Namespace Processes
    <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Node")>
    Public NotInheritable Class ProcessNodeCollection
        Inherits List(Of ProcessNodeDTO)

    End Class
End Namespace
