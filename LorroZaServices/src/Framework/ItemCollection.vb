' Services
Imports System.Runtime.Serialization

Namespace Framework

	''' <summary>
	''' List of ItemDTO whose elements serialize as Item; FrameworkDTO uses it for both recent
	''' lists.
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Item")>
	Public NotInheritable Class ItemCollection
		Inherits List(Of ItemDTO)

	End Class

End Namespace
