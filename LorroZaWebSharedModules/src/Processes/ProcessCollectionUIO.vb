' Sealed list of ProcessUIO items that adds nothing to the behaviour of List.
Namespace Processes

  Public NotInheritable Class ProcessCollectionUIO
    Inherits List(Of ProcessUIO)

  End Class
End Namespace
