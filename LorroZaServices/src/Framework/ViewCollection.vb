' Services
Imports System.Runtime.Serialization

Namespace Framework

	''' <summary>
	''' Represents a collection of views.
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="View")>
	Public NotInheritable Class ViewCollection
		Inherits List(Of ViewDTO)

	End Class

End Namespace
