' A list of audit entry DTOs that serializes as a collection data contract, with each item written
' as an Entry element.
Imports System.Runtime.Serialization

Namespace Rules
<CollectionDataContract(ItemName:="Entry", Namespace:="http://schemas.garvira.com/v5.3.0/services")>
Public NotInheritable Class AuditEntryCollection : Inherits List(Of AuditEntryDTO)

#Region "Constructors"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(items As IEnumerable(Of AuditEntryDTO))
        MyBase.New(items)
    End Sub

#End Region

End Class
End Namespace
