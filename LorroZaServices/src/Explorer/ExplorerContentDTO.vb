' Describes one entity and its folder for an explorer view, serialized under the contract name
' ExplorerContent. It bundles a free-form property bag, a list of tabs and an optional error.
Imports System.Runtime.Serialization

Namespace Explorer
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="ExplorerContent")>
	Public NotInheritable Class ExplorerContentDTO
		<DataMember()> Public Property EntityID As Int32
		<DataMember()> Public Property EntityName As String
		<DataMember()> Public Property EntityTypeID As Int32
		<DataMember()> Public Property EntityTypeName As String
		<DataMember()> Public Property FolderID As Int32
		<DataMember()> Public Property FolderIcon As String
		<DataMember()> Public Property FolderName As String
		<DataMember()> Public Property FolderDescription As String
		<DataMember()> Public Property FormTypeID As String
		<DataMember()> Public Property Properties As PropertyCollection
		<DataMember()> Public Property Tabs As ExplorerTabCollection
		<DataMember()> Public Property [Error] As ContentErrorDTO
		''' <summary>
		''' Not a data member, so it is never serialized. It is true whenever Error was set, which
		''' lets callers test for failure without a null check.
		''' </summary>
		ReadOnly Property HasError As Boolean
			Get
				Return [Error] IsNot Nothing
			End Get
		End Property

	End Class
End Namespace
