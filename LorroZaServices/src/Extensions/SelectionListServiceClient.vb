' Client-side proxy for selection lists that implements the list service interface and forwards
' each call through the inherited Invoke. Each method wraps the call in a lambda that takes the
' service instance. Invoke supplies that instance, and the method returns the response the lambda
' yields, typed to match the interface.
Imports Sydatra.Services

Namespace Extensions
	
	Public NotInheritable Class SelectionListServiceClient
		Inherits ServiceClient(Of ISelectionListService)
		Implements ISelectionListService
		
		''' <summary>
		''' Follows the same forwarding pattern as the methods in the region below.
		''' </summary>
		Public Function AddList(ByVal list As SelectionListDTO) As ServiceResponse(Of Integer?) Implements ISelectionListService.AddList
			Return MyBase.Invoke(Of ServiceResponse(Of Integer?))(Function(service As ISelectionListService) service.AddList(list))
		End Function
		
		#Region "Generated"
		
		Public Function DeleteList(ByVal listID As Integer) As ServiceResponse Implements ISelectionListService.DeleteList
			Return MyBase.Invoke(Of ServiceResponse)(Function(service As ISelectionListService) service.DeleteList(listID))
		End Function
		
		Public Function GetLists() As ServiceResponse(Of SelectionListCollection) Implements ISelectionListService.GetLists
			' GetLists takes no arguments, and Visual Basic lets the lambda call it without
			' parentheses, so service.GetLists here is a call that returns the collection
			' response, not a method reference.
			Return MyBase.Invoke(Of ServiceResponse(Of SelectionListCollection))(Function(service As ISelectionListService) service.GetLists)
		End Function
		
		Public Function GetListReferences(ByVal listID As Integer) As ServiceResponse(Of ListReferences) Implements ISelectionListService.GetListReferences
			' The returned ListReferences writes each ListReference under the element name Column.
			Return MyBase.Invoke(Of ServiceResponse(Of ListReferences))(Function(service As ISelectionListService) service.GetListReferences(listID))
		End Function
		
		Public Function LoadList(ByVal listID As Integer) As ServiceResponse(Of SelectionListDTO) Implements ISelectionListService.LoadList
			Return MyBase.Invoke(Of ServiceResponse(Of SelectionListDTO))(Function(service As ISelectionListService) service.LoadList(listID))
		End Function
		
		Public Function SaveList(ByVal list As SelectionListDTO) As ServiceResponse Implements ISelectionListService.SaveList
			Return MyBase.Invoke(Of ServiceResponse)(Function(service As ISelectionListService) service.SaveList(list))
		End Function
		
		#End Region
		
	End Class
	
End Namespace
