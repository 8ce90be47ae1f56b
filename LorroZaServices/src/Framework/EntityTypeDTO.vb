' Services
Imports System.Runtime.Serialization

Namespace Framework

	''' <summary>
	''' Represents a registered entity type.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class EntityTypeDTO

		''' <summary>
		''' The entity type ID.
		''' </summary>
		''' <returns>The entity type ID</returns>
		<DataMember()>
		Public Property ID As Integer

		''' <summary>
		''' An alternate icon for this entity type.
		''' </summary>
		''' <returns>An alternate icon for this entity type</returns>
		<DataMember()>
		Public Property Icon As String

		''' <summary>
		''' The name of the entity type.
		''' </summary>
		''' <returns>The name of the entity type</returns>
		<DataMember()>
		Public Property Name As String

		''' <summary>
		''' The description of the entity type.
		''' </summary>
		''' <returns>The description of the entity type</returns>
		<DataMember()>
		Public Property Description As String


	End Class

End Namespace
