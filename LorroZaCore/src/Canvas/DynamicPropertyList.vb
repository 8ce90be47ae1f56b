Imports System.Runtime.Serialization

Namespace Canvas

    ''' <summary>
    ''' The dynamic properties of a component.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.example/v6.0.0/canvas", ItemName:="Dynamic")>
    Public NotInheritable Class DynamicPropertyList
        Inherits List(Of DynamicProperty)

        ''' <summary>
        ''' The properties that are bound on the server.
        ''' </summary>
        Public Function GetServerProperties() As IEnumerable(Of DynamicProperty)
            Return Me.Where(Function(d) Not String.IsNullOrEmpty(d.ServerPath))
        End Function

    End Class

End Namespace
