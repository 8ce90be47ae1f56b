' List of context filters, serialized with Filter as each item's element name, held by
' EventHistoryViewDTO.
Imports System.Runtime.Serialization
Imports LorroZa.Services.Utils

Namespace Canvas.Views
    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Filter")>
    Public NotInheritable Class ContextFilterCollection
        Inherits List(Of ContextFilterDTO)
    End Class
End Namespace
