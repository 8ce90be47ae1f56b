' Services
Imports System.Runtime.Serialization

Namespace Jobs

	''' <summary>
	''' Represents a saved expression.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class JobExpressionDTO

		''' <summary>
		''' The name that the expression will be saved as.
		''' </summary>
		''' <returns>The name that the expression will be saved as</returns>
		<DataMember()>
		Public Property Name As String

		''' <summary>
		''' The string value of the expression.
		''' </summary>
		''' <returns>The string value of the expression</returns>
		<DataMember()>
		Public Property Expression As String

	End Class

End Namespace
