' Defines the data contracts that carry product licence details across the service boundary: one
' ProductDTO per product, and a list of them serialized with each element named Product.
Imports System.Runtime.Serialization
Imports Sydatra.Services


Namespace Licensing

	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class ProductDTO

		<DataMember> Public Property ID As Guid
		<DataMember> Public Property Name As String
		''' <summary>
		''' Dates and remaining days travel as preformatted text rather than as DateTime or numbers.
		''' </summary>
		<DataMember> Public Property Issued As String
		<DataMember> Public Property Expiration As String
		<DataMember> Public Property DaysLeft As String
		<DataMember> Public Property Status As String
		<DataMember> Public Property StatusMessage As String

	End Class

	<CollectionDataContract(ItemName:="Product", Namespace:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class ProductCollection
		Inherits List(Of ProductDTO)

	End Class


End Namespace
