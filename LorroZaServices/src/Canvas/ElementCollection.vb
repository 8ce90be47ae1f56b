' List of ElementDTO objects, serialized with each entry as an Element item; its concrete items
' rely on registered known types.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services", ItemName:="Element")>
    Public NotInheritable Class ElementCollection

        Inherits List(Of ElementDTO)

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Copies references from the given sequence into a new list.
        ''' </summary>
        Public Sub New(items As IEnumerable(Of ElementDTO))
            MyBase.New(items)
        End Sub

    End Class

End Namespace
