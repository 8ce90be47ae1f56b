' Pairs an expression's Guid with its name as a small reference record.
Imports System.Runtime.Serialization

Namespace Expressions
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ExpressionReferenceDTO
		<DataMember()> Public Property ID As Guid
		<DataMember()> Public Property Name As String
	End Class
End Namespace
