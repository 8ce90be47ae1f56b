' Services
Imports System.Runtime.Serialization

Namespace Framework

	''' <summary>
	''' Represents a collection of registered entity types.
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Type")>
	Public NotInheritable Class EntityTypeCollection
		Inherits List(Of EntityTypeDTO)

	End Class

End Namespace
