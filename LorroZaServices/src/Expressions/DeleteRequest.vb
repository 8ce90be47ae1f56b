' Asks the service to delete a set of expressions by Guid, with a flag recording whether the
' deletion was confirmed.
Imports System.Runtime.Serialization
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Collections.Serialization

Namespace Expressions
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class DeleteRequest

		<DataMember()> Public Property Confirmed As Boolean
		<DataMember()> Public Property ExpressionIDs As New GuidCollection

		Public Sub New()

		End Sub

		Public Sub New(expressionIDs As IEnumerable(Of Guid), confirmed As Boolean)
			Me.Confirmed = confirmed
			' The given IDs are appended, in order, to the collection the property initializer
			' created empty.
			Me.ExpressionIDs.AddRange(expressionIDs)
		End Sub


	End Class

End Namespace
