' Serializable dictionary with string keys and untyped values. Because values are typed Object,
' the KnownType attributes name the collection types the serializer must be ready to read.
Imports System.Runtime.Serialization

Namespace Explorer
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Property", KeyName:="Key", ValueName:="Value")> _
	<KnownType(GetType(ContextFilterCollection))> _
	<KnownType(GetType(EntityTypeCollection))> _
	Public NotInheritable Class PropertyCollection
		Inherits Dictionary(Of String, Object)

	End Class
End Namespace
