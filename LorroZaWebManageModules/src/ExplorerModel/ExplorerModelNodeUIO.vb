' One node of the explorer model tree, with its ids, parent link, entity and form type, display
' flags and child Nodes. Nodes starts as an empty collection, so children can be added without a
' null check.
Namespace ExplorerModel
    Public NotInheritable Class ExplorerModelNodeUIO
        Public Property ID As Integer
        Public Property ParentId As Integer?
        Public Property EntityTypeId As Integer
        Public Property EntityTypeName As String
        Public Property FormTypeId As String
        Public Property Icon As String
        Public Property IsActive As Boolean
        Public Property IsHidden As Boolean
        Public Property IsTab As Boolean
        Public Property Name As String
        Public Property Nodes As New ExplorerModelNodeCollectionUIO
        Public Property Type As String
    End Class
End Namespace
