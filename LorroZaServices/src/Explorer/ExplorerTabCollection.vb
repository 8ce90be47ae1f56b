' Serializable list of explorer tabs, each element written under the item name Tab.
Imports System.Runtime.Serialization

Namespace Explorer
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Tab")>
	Public NotInheritable Class ExplorerTabCollection
		Inherits List(Of ExplorerTabDTO)


	End Class
End Namespace
