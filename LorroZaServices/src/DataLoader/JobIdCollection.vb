' Serializable list of job Guids, each written as an Id element.
Imports System.Runtime.Serialization

Namespace DataLoader

    <CollectionDataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services", ItemName:="Id")>
    Public NotInheritable Class JobIdCollection
        Inherits List(Of Guid)
    End Class

End Namespace
