' Client-side proxy for the search group service. The class implements the service interface
' itself, so it can be used wherever that interface is expected. Every method wraps its arguments
' in a lambda and hands it to the inherited Invoke. Invoke supplies the service instance, and the
' method returns the operation's result typed as the matching ServiceResponse.
Imports Sydatra.Services

Namespace Extensions
	
	Public NotInheritable Class SearchGroupServiceClient
		Inherits ServiceClient(Of ISearchGroupService)
		Implements ISearchGroupService
		
		#Region "Generated"
		
		Public Function AddGroup(ByVal grp As SearchGroupDTO) As ServiceResponse(Of System.Guid?) Implements ISearchGroupService.AddGroup
			' grp is captured by the lambda rather than used here, so when the call happens is
			' left to Invoke.
			Return MyBase.Invoke(Of ServiceResponse(Of System.Guid?))(Function(service As ISearchGroupService) service.AddGroup(grp))
		End Function
		
		Public Function AddGroupItems(ByVal req As AddGroupItemsRequest) As ServiceResponse(Of AddGroupItemsResult) Implements ISearchGroupService.AddGroupItems
			Return MyBase.Invoke(Of ServiceResponse(Of AddGroupItemsResult))(Function(service As ISearchGroupService) service.AddGroupItems(req))
		End Function
		
		Public Function DeleteGroup(ByVal grpID As System.Guid) As ServiceResponse Implements ISearchGroupService.DeleteGroup
			' The Guid is a value captured in the closure, so later changes to the caller's
			' variable cannot alter the ID used.
			Return MyBase.Invoke(Of ServiceResponse)(Function(service As ISearchGroupService) service.DeleteGroup(grpID))
		End Function
		
		Public Function DeleteGroupItems(ByVal req As DeleteGroupItemsRequest) As ServiceResponse Implements ISearchGroupService.DeleteGroupItems
			Return MyBase.Invoke(Of ServiceResponse)(Function(service As ISearchGroupService) service.DeleteGroupItems(req))
		End Function
		
		Public Function LoadGroup(ByVal grpID As System.Guid) As ServiceResponse(Of SearchGroupDTO) Implements ISearchGroupService.LoadGroup
			Return MyBase.Invoke(Of ServiceResponse(Of SearchGroupDTO))(Function(service As ISearchGroupService) service.LoadGroup(grpID))
		End Function
		
		Public Function SaveGroup(ByVal grp As SearchGroupDTO) As ServiceResponse Implements ISearchGroupService.SaveGroup
			Return MyBase.Invoke(Of ServiceResponse)(Function(service As ISearchGroupService) service.SaveGroup(grp))
		End Function
		
		#End Region
		
	End Class
	
End Namespace
