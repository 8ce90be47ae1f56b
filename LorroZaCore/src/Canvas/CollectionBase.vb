Imports Sydatra.Core.Collections
Imports System.Runtime.Serialization

Namespace Canvas
    ''' <summary>
    ''' Represents a set of <see cref="ICollectionItem"/> objects having a unique ID.
    ''' </summary>
    <CollectionDataContract(Namespace:="http://schemas.example/v6.0.0/canvas")>
    Public MustInherit Class CollectionBase(Of T As ICollectionItem)
        Inherits ListMap(Of Guid, T)
    End Class
End Namespace
