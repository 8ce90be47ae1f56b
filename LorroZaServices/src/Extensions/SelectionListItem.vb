' Describes one item of a selection list as a data contract, tied to its list by ListID, plus a
' list type that serializes many items.
Imports System.Runtime.Serialization

Namespace Extensions
	
	<DataContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class SelectionListItemDTO
		#Region "Properties"
		
		''' <summary>
		''' ID is nullable while ListID is not, so an item can omit its ID but ListID always has a
		''' value, zero if unset.
		''' </summary>
		<DataMember()>
		Public Property ID As Integer?
		
		<DataMember()>
		Public Property ListID As Integer
		
		<DataMember()>
		Public Property CustomID As String
		
		<DataMember()>
		Public Property Icon As String
		
		<DataMember()>
		Public Property Label As String
		
		<DataMember()>
		Public Property Value As String
		
		<DataMember()>
		Public Property InUse As Boolean
		
		<DataMember()>
		Public Property IsDisabled As Boolean
		
		#End Region
		
	End Class
	
	''' <summary>
	''' Each element is written under the name Item.
	''' </summary>
	<System.Runtime.Serialization.CollectionDataContractAttribute([Namespace]:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Item")>
	Public NotInheritable Class SelectionListItemCollection
		Inherits System.Collections.Generic.List(Of SelectionListItemDTO)
		
	End Class
	
End Namespace
