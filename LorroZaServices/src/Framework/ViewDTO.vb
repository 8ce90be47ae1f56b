' Services
Imports System.Runtime.Serialization

Namespace Framework

	''' <summary>
	''' Represents a view.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ViewDTO

		''' <summary>
		''' The ID of the view.
		''' </summary>
		''' <returns>The ID of the view</returns>
		<DataMember()>
		Public Property ID As Integer

		''' <summary>
		''' The name of the view.
		''' </summary>
		''' <returns>The name of the view</returns>
		<DataMember()>
		Public Property Name As String

		''' <summary>
		''' The description of the view.
		''' </summary>
		''' <returns>The description of the view</returns>
		<DataMember()>
		Public Property Description As String


	End Class

End Namespace
