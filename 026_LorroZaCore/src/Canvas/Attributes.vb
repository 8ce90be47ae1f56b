Imports System.Runtime.Serialization

Namespace Canvas

    ''' <summary>
    ''' The named text attributes of a canvas component.
    ''' </summary>
    <CollectionDataContract([Namespace]:="http://schemas.example/v6.0.0/canvas", ItemName:="Attribute", KeyName:="Key", ValueName:="Value")>
    Public NotInheritable Class Attributes
        Inherits Dictionary(Of String, String)

    End Class

End Namespace
