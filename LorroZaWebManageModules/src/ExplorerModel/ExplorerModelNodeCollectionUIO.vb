' Gives the child-node list of an explorer model node its own named list type.
Namespace ExplorerModel
    Public NotInheritable Class ExplorerModelNodeCollectionUIO
        Inherits List(Of ExplorerModelNodeUIO)

    End Class
End Namespace
