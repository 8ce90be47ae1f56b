Imports System.Runtime.Serialization

Namespace Tags

	''' <summary>
	''' Represents an expression which can be assigned to a folder
	''' </summary>
	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class ExpressionAssignmentDTO

		''' <summary>
		''' The folder receiving the assignment. Pairing it with a null ExpressionID removes that
		''' folder's assignment instead.
		''' </summary>
		<DataMember()>
		Public Property FolderID As Integer

		''' <summary>
		''' The identifier of the expression
		''' </summary>
		''' <remarks>
		''' If this is null, the assignment should be removed
		''' </remarks>
		<DataMember()>
		Public Property ExpressionID As Guid?

	End Class

End Namespace
