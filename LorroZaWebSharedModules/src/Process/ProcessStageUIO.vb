' Stage node that adds only an entity type id to ProcessNodeUIO.
Namespace Process

  Public NotInheritable Class ProcessStageUIO

    Inherits ProcessNodeUIO

    Public Property EntityTypeId As Integer

  End Class

End Namespace
