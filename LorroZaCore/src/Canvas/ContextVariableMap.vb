' String-keyed dictionary of context values whose keys ignore case, serialized as Item entries
' with ID and Value.
Imports System.Runtime.Serialization
Imports LorroZa.Core.Canvas

Namespace Canvas

    <CollectionDataContract([Namespace]:="http://schemas.vendor.example/v6.0.0/canvas", ItemName:="Item", KeyName:="ID", ValueName:="Value")>
    Public NotInheritable Class ContextVariableMap
        Inherits Dictionary(Of String, Object)

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

    End Class

End Namespace
