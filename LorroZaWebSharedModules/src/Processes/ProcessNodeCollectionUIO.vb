' Sealed list of ProcessNodeUIO items that adds nothing to the behaviour of List.
Namespace Processes

  Public NotInheritable Class ProcessNodeCollectionUIO
    Inherits List(Of ProcessNodeUIO)

  End Class
End Namespace
