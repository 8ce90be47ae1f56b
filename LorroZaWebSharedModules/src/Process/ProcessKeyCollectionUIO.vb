' Typed list of ProcessKeyUIO items, adding no members to List.
Namespace Process

  Public NotInheritable Class ProcessKeyCollectionUIO

    Inherits List(Of ProcessKeyUIO)

  End Class

End Namespace
