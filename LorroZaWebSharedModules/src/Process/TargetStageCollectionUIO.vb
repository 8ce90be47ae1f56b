' Typed list of TargetStageUIO items, adding no members to List.
Namespace Process

  Public NotInheritable Class TargetStageCollectionUIO

    Inherits List(Of TargetStageUIO)

  End Class

End Namespace
