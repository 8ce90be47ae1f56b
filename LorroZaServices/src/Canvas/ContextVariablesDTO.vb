' String-keyed bag of arbitrary values, serialized as Item elements with ID and Value.
Imports System.ServiceModel
Imports System.Runtime.Serialization

Namespace Canvas

    <CollectionDataContract([Namespace]:="http://schemas.example/v5.3.0/services", ItemName:="Item", KeyName:="ID", ValueName:="Value")>
    Public NotInheritable Class ContextVariablesDTO

        Inherits Dictionary(Of String, Object)

        Public Sub New()
            ' Keys ignore case, so "Name" and "name" are one entry.
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

    End Class

End Namespace
