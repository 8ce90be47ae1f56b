' Data contracts for entity types in two shapes: a counted flat list of ID, icon and name, and
' tree nodes with Guid node and parent identifiers plus a path. The list classes inherit List, so
' they are filled like ordinary lists while serializing with their own item element names.
Imports System.Runtime.Serialization

Namespace EntityTypes

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class EntityTypeResults

		''' <summary>
		''' Count is stored apart from Items and is not derived from it here, so the sender sets it
		''' and it need not equal Items.Count.
		''' </summary>
		<DataMember()>
		Public Property Count As Int64

		<DataMember()>
		Public Property Items As New EntityTypeResultListDTO

	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class EntityTypeResultDTO
		<DataMember()>
		Public Property ID As Integer

		<DataMember()>
		Public Property Icon As String

		<DataMember()>
		Public Property Name As String
	End Class

	''' <summary>
	''' ItemName makes each element serialize as EntityType instead of the default name derived from
	''' EntityTypeResultDTO.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="EntityType")>
	Public NotInheritable Class EntityTypeResultListDTO
		Inherits List(Of EntityTypeResultDTO)
	End Class

	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class EntityTypeNodeDTO
		<DataMember()>
		Public Property ID As Integer

		''' <summary>
		''' NodeID and ParentID are nullable Guids kept apart from the integer ID.
		''' </summary>
		<DataMember()>
		Public Property NodeID As Guid?

		<DataMember()>
		Public Property ParentID As Guid?

		<DataMember()>
		Public Property CustomID As String

		<DataMember()>
		Public Property Icon As String

		<DataMember()>
		Public Property Name As String

		<DataMember()>
		Public Property Path As String
	End Class

	''' <summary>
	''' In this collection each element serializes as Type.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Type")>
	Public NotInheritable Class EntityTypeNodeCollection
		Inherits List(Of EntityTypeNodeDTO)
	End Class

End Namespace
