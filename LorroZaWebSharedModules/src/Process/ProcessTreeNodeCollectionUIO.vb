' Typed list of ProcessTreeNodeUIO items, adding no members to List.
Namespace Process

  Public NotInheritable Class ProcessTreeNodeCollectionUIO

    Inherits List(Of ProcessTreeNodeUIO)

  End Class

End Namespace
