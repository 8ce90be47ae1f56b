' A working-set entry pairs a display name with a route, and the collection is just a typed list
' of entries.
Namespace Personalization

    Public NotInheritable Class WorkingSetItemUIO
        
        Public Property Name As String
        Public Property Route As String
        
    End Class

    Public NotInheritable Class WorkingSetItemCollectionUIO
        Inherits Collections.Generic.List(Of WorkingSetItemUIO)

    End Class

End Namespace
