' Typed list of ProcessDecisionUIO items, adding no members to List.
Namespace Process

  Public NotInheritable Class ProcessDecisionCollectionUIO

    Inherits List(Of ProcessDecisionUIO)

  End Class

End Namespace
