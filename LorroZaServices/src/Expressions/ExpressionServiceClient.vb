' Client-side implementation of IExpressionService that forwards each call to the service through
' the inherited Invoke helper. Each method wraps the matching service call in a lambda, passes it
' to Invoke typed with the expected response, and returns Invoke's result directly. Results and
' any status therefore reach callers inside ServiceResponse objects. The class declares no fields
' of its own, and how a call actually reaches the service is decided by the base class.
Imports Sydatra.Services
Imports LorroZa.Services.Processes
Imports LorroZa.Services.Explorer
Imports LorroZa.Services.Explorer.Model
Imports Sydatra.Services.Tasks

Namespace Expressions
	Public NotInheritable Class ExpressionServiceClient
		Inherits ServiceClient(Of IExpressionService)
		Implements IExpressionService


		Public Function AddExpression(exp As ExpressionDTO) As ServiceResponse(Of System.Nullable(Of Guid)) Implements IExpressionService.AddExpression
			' The response carries a nullable Guid, so it may hold no new ID.
			Return Invoke(Of ServiceResponse(Of System.Nullable(Of Guid)))(Function(service) service.AddExpression(exp))
		End Function

		Public Function DeleteExpressions(req As DeleteRequest) As ServiceResponse(Of TaskDTO) Implements IExpressionService.DeleteExpressions
			' Deletion answers with a TaskDTO inside the response instead of a bare status.
			Return Invoke(Of ServiceResponse(Of TaskDTO))(Function(service) service.DeleteExpressions(req))
		End Function

		Public Function LoadExpression(expID As Guid) As ServiceResponse(Of ExpressionDTO) Implements IExpressionService.LoadExpression
			Return Invoke(Of ServiceResponse(Of ExpressionDTO))(Function(service) service.LoadExpression(expID))
		End Function

		''' <summary>
		''' Overload that looks up the expression by name instead of by Guid.
		''' </summary>
		Public Function LoadExpression(name As String) As ServiceResponse(Of ExpressionDTO) Implements IExpressionService.LoadExpression
			Return Invoke(Of ServiceResponse(Of ExpressionDTO))(Function(service) service.LoadExpression(name))
		End Function

		Public Function SaveExpression(exp As ExpressionDTO) As ServiceResponse Implements IExpressionService.SaveExpression
			Return Invoke(Of ServiceResponse)(Function(service) service.SaveExpression(exp))
		End Function

		''' <summary>
		''' The whole assignment list is sent in a single call.
		''' </summary>
		Public Function AssignExpressions(req As ExpressionAssignmentCollection) As ServiceResponse Implements IExpressionService.AssignExpressions
			Return Invoke(Of ServiceResponse)(Function(service) service.AssignExpressions(req))
		End Function

		Public Function GetAllFolderExpressions(entTypeID As Integer) As ServiceResponse(Of FolderExpressionCollection) Implements IExpressionService.GetAllFolderExpressions
			Return Invoke(Of ServiceResponse(Of FolderExpressionCollection))(Function(service) service.GetAllFolderExpressions(entTypeID))
		End Function

		''' <summary>
		''' A null parentID is passed to the service as is. GetAllFolderExpressions, by contrast,
		''' takes no parent at all.
		''' </summary>
		Public Function GetFolderExpressions(entTypeID As Integer, parentID As System.Nullable(Of Integer)) As ServiceResponse(Of FolderExpressionCollection) Implements IExpressionService.GetFolderExpressions
			Return Invoke(Of ServiceResponse(Of FolderExpressionCollection))(Function(service) service.GetFolderExpressions(entTypeID, parentID))
		End Function

		Public Function GetReferences(expID As Guid) As ServiceResponse(Of ExpressionReferencesDTO) Implements IExpressionService.GetReferences
			Return Invoke(Of ServiceResponse(Of ExpressionReferencesDTO))(Function(service) service.GetReferences(expID))
		End Function


	End Class
End Namespace
