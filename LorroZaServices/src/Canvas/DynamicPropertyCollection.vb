' List of DynamicPropertyDTO entries, serialized with each entry as a Property element.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services", ItemName:="Property")>
    Public NotInheritable Class DynamicPropertyCollection

        Inherits List(Of DynamicPropertyDTO)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Copies the given entries into a new list; the items themselves are shared, not cloned.
        ''' </summary>
        Public Sub New(items As IEnumerable(Of DynamicPropertyDTO))
            MyBase.New(items)
        End Sub

    End Class

End Namespace
