' Client-side proxy for selection list items that implements the item service interface, so it can
' stand in for that service. Each of the six methods captures its argument in a lambda and passes
' it to the inherited Invoke, which supplies a service instance and returns the typed response.
' DeleteItemsRequest and MoveItemsRequest objects are handed on as given.
Imports Sydatra.Services

Namespace Extensions
	
	Public NotInheritable Class SelectionListItemServiceClient
		Inherits ServiceClient(Of ISelectionListItemService)
		Implements ISelectionListItemService
		
		#Region "Generated"
		
		Public Function AddListItem(ByVal item As SelectionListItemDTO) As ServiceResponse(Of Integer?) Implements ISelectionListItemService.AddListItem
			Return MyBase.Invoke(Of ServiceResponse(Of Integer?))(Function(service As ISelectionListItemService) service.AddListItem(item))
		End Function
		
		''' <summary>
		''' req is a reference captured in the closure, not copied, so the lambda passes the same
		''' object the caller holds.
		''' </summary>
		Public Function DeleteListItems(ByVal req As DeleteItemsRequest) As ServiceResponse Implements ISelectionListItemService.DeleteListItems
			Return MyBase.Invoke(Of ServiceResponse)(Function(service As ISelectionListItemService) service.DeleteListItems(req))
		End Function
		
		Public Function GetListItems(ByVal listID As Integer) As ServiceResponse(Of SelectionListItemCollection) Implements ISelectionListItemService.GetListItems
			Return MyBase.Invoke(Of ServiceResponse(Of SelectionListItemCollection))(Function(service As ISelectionListItemService) service.GetListItems(listID))
		End Function
		
		Public Function LoadListItem(ByVal itemID As Integer) As ServiceResponse(Of SelectionListItemDTO) Implements ISelectionListItemService.LoadListItem
			Return MyBase.Invoke(Of ServiceResponse(Of SelectionListItemDTO))(Function(service As ISelectionListItemService) service.LoadListItem(itemID))
		End Function
		
		''' <summary>
		''' MoveItemsRequest has a nullable TargetID, so a move request may reach the service with
		''' no target set.
		''' </summary>
		Public Function MoveListItems(ByVal req As MoveItemsRequest) As ServiceResponse Implements ISelectionListItemService.MoveListItems
			Return MyBase.Invoke(Of ServiceResponse)(Function(service As ISelectionListItemService) service.MoveListItems(req))
		End Function
		
		Public Function SaveListItem(ByVal item As SelectionListItemDTO) As ServiceResponse Implements ISelectionListItemService.SaveListItem
			Return MyBase.Invoke(Of ServiceResponse)(Function(service As ISelectionListItemService) service.SaveListItem(item))
		End Function
		
		#End Region
		
	End Class
	
End Namespace
