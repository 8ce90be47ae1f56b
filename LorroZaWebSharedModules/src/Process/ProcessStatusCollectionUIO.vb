' Typed list of ProcessStatusUIO items, adding no members to List.
Namespace Process

  Public NotInheritable Class ProcessStatusCollectionUIO

    Inherits List(Of ProcessStatusUIO)

  End Class

End Namespace
