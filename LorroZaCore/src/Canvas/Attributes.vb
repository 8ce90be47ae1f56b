Imports System.Runtime.Serialization

Namespace Canvas

    ''' <summary>
    ''' The named text attributes of a canvas component.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.example/v6.0.0/canvas", ItemName:="Attribute", KeyName:="Key", ValueName:="Value")>
    Public NotInheritable Class Attributes
        Inherits Dictionary(Of String, String)

        ''' <summary>
        ''' Takes every item given (a DTO's attributes), overwriting existing keys instead of throwing
        ''' like Dictionary.Add.
        ''' </summary>
        Public Overloads Sub Add(items As IDictionary(Of String, String))
            For Each item As KeyValuePair(Of String, String) In items
                Me(item.Key) = item.Value
            Next
        End Sub

    End Class

End Namespace
