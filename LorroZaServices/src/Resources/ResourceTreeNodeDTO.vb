Imports Sydatra.Services
Imports System.Runtime.Serialization

Namespace Resources
	
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")> _
	Public NotInheritable Class ResourceTreeNodeDTO

		<DataMember()> _
		Public Property ID() As Nullable(Of Guid)

		<DataMember()> _
		Public Property ParentID() As Nullable(Of Guid)

		<DataMember()> _
		Public Property Name() As String

		''' <summary>
		'''  Whether or not the node is expanded.
		''' </summary>
		<DataMember()> _
		Public Property Expanded() As Boolean

		''' <summary>
		'''  Whether or not the node has child nodes.
		''' </summary>
		<DataMember()> _
		Public Property HasNodes() As Boolean

		''' <summary>
		''' HasNodes and Nodes are set separately. A node can report children while Nodes is still
		''' empty.
		''' </summary>
		<DataMember()> _
		Public Property Nodes() As New ResourceTreeNodeCollection() 

	End Class

	''' <summary>
	''' The element names Node and Nodes are part of the wire contract.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Node", Name:="Nodes")> _
	Public NotInheritable Class ResourceTreeNodeCollection
		Inherits List(Of ResourceTreeNodeDTO)

	End Class


End Namespace
