' A string-keyed dictionary of arbitrary objects, serialized by data contract with each entry
' written as an Item holding an ID and a Value.
Imports System.Runtime.Serialization

Namespace Canvas

    <CollectionDataContract([Namespace]:="http://schemas.garvira.com/v6.0.0/canvas", ValueName:="Value", ItemName:="Item", KeyName:="ID")>
    Public NotInheritable Class DocumentScriptContext
        Inherits Dictionary(Of String, Object)
    End Class

End Namespace
