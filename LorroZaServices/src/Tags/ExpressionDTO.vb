Imports System.Runtime.Serialization

Namespace Tags

	''' <summary>
	''' Represents an expression
	''' </summary>
	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class ExpressionDTO

		''' <summary>
		''' The identifier of the expression
		''' </summary>
		<DataMember()>
		Public Property ID As Guid?

		''' <summary>
		''' The name of this expression
		''' </summary>
		<DataMember()>
		Public Property Name As String

		''' <summary>
		''' The description of this expression
		''' </summary>
		<DataMember()>
		Public Property Description As String

		''' <summary>
		''' The actual expression text 
		''' </summary>
		<DataMember()>
		Public Property Text As String

		''' <summary>
		''' The user who created the expression
		''' </summary>
		<DataMember()>
		Public Property CreatedBy As String

		''' <summary>
		''' The date/time that the expression was created
		''' </summary>
		<DataMember()>
		Public Property CreatedDate As Date?

		''' <summary>
		''' The user who last changed this expression
		''' </summary>
		<DataMember()>
		Public Property ChangedBy As String

		''' <summary>
		''' The date/time when this expression was last changed
		''' </summary>
		<DataMember()>
		Public Property ChangedDate As Date?

	End Class

End Namespace
