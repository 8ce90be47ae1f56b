' Sealed list of ProcessStatusUIO items that adds nothing to the behaviour of List.
Namespace Processes

  Public NotInheritable Class ProcessStatusCollectionUIO
    Inherits List(Of ProcessStatusUIO)

  End Class
End Namespace
