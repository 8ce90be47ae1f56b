' Services
Imports System.Runtime.Serialization

Namespace Framework

	''' <summary>
	''' Minimal ID, name and description entry held in ItemCollection.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ItemDTO

		<DataMember()>
		Public Property ID As Integer


		<DataMember()>
		Public Property Name As String

		<DataMember()>
		Public Property Description As String


	End Class

End Namespace
