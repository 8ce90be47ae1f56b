' Defines the request messages for deleting and moving items and the column references returned
' for a list, all as data contracts in one shared contract namespace. No member sets an order, so
' the serializer writes them alphabetically by name: ItemIDs, then ListID, then TargetID.
Imports System.Runtime.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Namespace Extensions
	
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class DeleteItemsRequest
		Public Const TAG_NAMES As String = "names"
		Public Const TAG_CONFIRMATION As String = "confirmation"
		#Region "Properties"
		
		<DataMember()>
		Public Property ItemIDs As IntegerCollection = New IntegerCollection
		
		<DataMember()>
		Public Property Confirmation As Integer?
		
		#End Region
		
	End Class
	
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class MoveItemsRequest
		#Region "Properties"
		
		<DataMember()>
		Public Property ListID As Integer
		
		<DataMember()>
		Public Property ItemIDs As IntegerCollection = New IntegerCollection
		
		<DataMember()>
		Public Property TargetID As Integer?
		
		#End Region
		
	End Class
	
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ListReference
		#Region "Properties"
		
		<DataMember()>
		Public Property Column As String
		
		<DataMember()>
		Public Property Extension As String
		
		#End Region
		
	End Class
	
	''' <summary>
	''' Each ListReference element is written under the element name Column.
	''' </summary>
	<CollectionDataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Column")>
	Public NotInheritable Class ListReferences
		Inherits List(Of ListReference)
		
	End Class
	
End Namespace
