' Defines the entity type list that document types and the framework snapshot use.
Namespace EntityTypes
    Public NotInheritable Class EntityTypeCollection
        Inherits List(Of EntityTypeUIO)
    End Class
End Namespace
