' Carries one expression: its identity, name, description and text, plus who created it and who
' last changed it, and when.
Imports System.Runtime.Serialization

Namespace Expressions
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ExpressionDTO
		''' <summary>
		''' Nullable, so an expression can be sent without an ID.
		''' </summary>
		<DataMember> Public Property ID As System.Nullable(Of Guid)
		<DataMember> Public Property Name As String
		<DataMember> Public Property Description As String
		<DataMember> Public Property Text As String
		<DataMember> Public Property CreatedBy As String
		''' <summary>
		''' Both audit dates are nullable and may be absent.
		''' </summary>
		<DataMember> Public Property CreatedDate As System.Nullable(Of DateTime)
		<DataMember> Public Property ChangedBy As String
		<DataMember> Public Property ChangedDate As System.Nullable(Of DateTime)
	End Class

End Namespace
