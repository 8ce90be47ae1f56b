' Client-side proxy that implements IExpressionService by forwarding every operation, with its
' arguments unchanged, through the inherited Invoke helper, whose lambda receives the service
' contract. The first five members are Private, so from outside the class they are reachable only
' through an IExpressionService reference, while the three folder-related members can also be
' called directly on the client.
Imports Sydatra.Services
Imports LorroZa.Services.ListData
Namespace Tags

	''' <summary>
	''' Client-side proxy class for IExpressionService
	''' </summary>
	Public NotInheritable Class ExpressionServiceClient
		Inherits ServiceClient(Of IExpressionService)
		Implements IExpressionService

		Private Function AddExpression(exp As ExpressionDTO) As ServiceResponse(Of Nullable(Of Guid)) Implements IExpressionService.AddExpression
			Return Me.Invoke(Function(service) service.AddExpression(exp))
		End Function

		''' <summary>
		''' Reuses the DeleteRequest type from the ListData namespace, which is why that namespace
		''' is imported.
		''' </summary>
		Private Function DeleteExpressions(req As DeleteRequest) As ServiceResponse(Of Nullable(Of Guid)) Implements IExpressionService.DeleteExpressions
			Return Me.Invoke(Function(service) service.DeleteExpressions(req))
		End Function

		''' <summary>
		''' Two overloads both implement LoadExpression; a Guid argument selects this one and a
		''' String argument selects the next.
		''' </summary>
		Private Function LoadExpression(expID As Guid) As ServiceResponse(Of ExpressionDTO) Implements IExpressionService.LoadExpression
			Return Me.Invoke(Function(service) service.LoadExpression(expID))
		End Function

		Private Function LoadExpression(name As String) As ServiceResponse(Of ExpressionDTO) Implements IExpressionService.LoadExpression
			Return Me.Invoke(Function(service) service.LoadExpression(name))
		End Function

		Private Function SaveExpression(exp As ExpressionDTO) As ServiceResponse Implements IExpressionService.SaveExpression
			Return Me.Invoke(Function(service) service.SaveExpression(exp))
		End Function

		Public Function GetAllFolderExpressions(entTypeID As Integer) As ServiceResponse(Of FolderExpressionCollection) Implements IExpressionService.GetAllFolderExpressions
			Return Me.Invoke(Function(service) service.GetAllFolderExpressions(entTypeID))
		End Function

		''' <summary>
		''' parentID may be Nothing and is passed through as is, unlike GetAllFolderExpressions,
		''' which takes no parent at all.
		''' </summary>
		Public Function GetFolderExpressions(entTypeID As Integer, parentID As Integer?) As ServiceResponse(Of FolderExpressionCollection) Implements IExpressionService.GetFolderExpressions
			Return Me.Invoke(Function(service) service.GetFolderExpressions(entTypeID, parentID))
		End Function

		Public Function AssignExpressions(req As ExpressionAssignmentCollection) As ServiceResponse Implements IExpressionService.AssignExpressions
			Return Me.Invoke(Function(service) service.AssignExpressions(req))
		End Function

	End Class

End Namespace
