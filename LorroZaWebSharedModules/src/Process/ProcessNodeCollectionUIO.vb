' Typed list of ProcessNodeUIO items, adding no members to List.
Namespace Process

  Public NotInheritable Class ProcessNodeCollectionUIO

    Inherits List(Of ProcessNodeUIO)

  End Class

End Namespace
