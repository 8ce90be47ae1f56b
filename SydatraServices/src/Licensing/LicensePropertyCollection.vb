Imports System.Runtime.Serialization

Namespace Licensing

	''' <summary>
	''' Represents a custom application license property
	''' </summary>
	Public NotInheritable Class LicensePropertyDTO

		<DataMember> _
		Public Property ID As String
		<DataMember> _
		Public Property Name As String
		<DataMember> _
		Public Property Value As String
		<DataMember> _
		Public Property Category As String
		<DataMember> _
		Public Property Description As String

		''' <summary>
		''' A new license property
		''' </summary>
		Public Sub New()
			' The N format gives 32 hex digits with no hyphens, so every ID is "id_" plus 32
			' characters, 35 in all.
			Me.ID = String.Format("id_{0:N}", Guid.NewGuid())
		End Sub

		''' <summary>
		''' A license property
		''' </summary>
		''' <param name="name">Name of the property</param>
		''' <param name="value">Value of the property</param>
		''' <param name="category">Category of the property</param>
		''' <param name="description">Description of the property</param>
		Public Sub New(ByVal category As String, ByVal name As String, ByVal value As String, Optional ByVal description As String = Nothing)
			' Chains to the parameterless constructor so that each property built this way also
			' gets a fresh unique ID.
			Me.New()
			Me.Name = name
			Me.Value = value
			Me.Category = category
			Me.Description = description
		End Sub

	End Class

	''' <summary>
	''' A strong-typed DTO for a license properties collection
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Property")> _
	Public NotInheritable Class LicensePropertyCollection : Inherits List(Of LicensePropertyDTO)

		''' <summary>
		''' A new License properties collection
		''' </summary>
		Public Sub New()
			' The parameterless constructor lets the serializer create an empty collection and
			' fill it.
			MyBase.New
		End Sub

		''' <summary>
		''' A new License properties collection
		''' </summary>
		Public Sub New(items As IEnumerable(Of LicensePropertyDTO))
			' The DTO references are copied, not the DTOs, so both collections share the same
			' property objects.
			MyBase.New(items)
		End Sub

		''' <summary>
		''' Adds a property in the collection
		''' </summary>
		''' <param name="category">Category of the property</param>
		''' <param name="name">Name of the property</param>
		''' <param name="value">Value of the property</param>
		''' <param name="description">Description of the property</param>
		Public Overloads Sub Add(ByVal category As String, ByVal name As String, ByVal value As String, Optional ByVal description As String = Nothing)
			' Adding the same category and name twice gives two entries with different IDs,
			' because nothing checks for duplicates.
			MyBase.Add(New LicensePropertyDTO(category, name, value, description))
		End Sub

	End Class

End Namespace
