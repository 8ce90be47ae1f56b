' Plain data holders for showing an entity type's relationships: each node carries identifiers,
' icon, name and path, and the relationships object groups nodes into parent, child and available
' lists, with no behavior of its own.
Imports LorroZa.Services
Imports LorroZa.Services.EntityTypes
Imports LorroZa.Services.RelationshipTypes

Namespace EntityTypes.Relationships

  Public Class EntityTypeNodeUIO
    Public Property Id As Integer
    Public Property NodeId As System.Guid?
    Public Property ParentId As System.Guid?
    Public Property CustomId As String
    Public Property Icon As String
    Public Property Name As String
    Public Property Path As String
  End Class

  Public NotInheritable Class EntityTypeNodeCollectionUIO
    Inherits List(Of EntityTypeNodeUIO)
  End Class

  Public Class EntityTypeRelationshipsUIO
    Public Property Parents As EntityTypeNodeCollectionUIO
    Public Property Children As EntityTypeNodeCollectionUIO
    Public Property Available As EntityTypeNodeCollectionUIO
  End Class

End Namespace
