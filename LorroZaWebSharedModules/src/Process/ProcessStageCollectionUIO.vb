' Typed list of ProcessStageUIO items, adding no members to List.
Namespace Process

  Public NotInheritable Class ProcessStageCollectionUIO

    Inherits List(Of ProcessStageUIO)

  End Class

End Namespace
