' Dictionary of context values keyed by string ID, serialized as Item entries with ID and Value.
' The KnownType list lets list values of those element types round-trip through the serializer.
Imports System.Runtime.Serialization

Namespace Forms

<KnownType(GetType(List(Of Boolean)))>
<KnownType(GetType(List(Of DateTime)))>
<KnownType(GetType(List(Of Decimal)))>
<KnownType(GetType(List(Of Integer)))>
<KnownType(GetType(List(Of Long)))>
<KnownType(GetType(List(Of String)))>
<CollectionDataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas",
                        ItemName:="Item",
                        KeyName:="ID",
                        ValueName:="Value")>
Public NotInheritable Class FormContextValues
   Inherits Dictionary(Of String, Object)

End Class

End Namespace
