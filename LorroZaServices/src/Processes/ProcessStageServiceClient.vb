' Client for the stage service contract that forwards load, save and list calls to an
' IProcessStageService through the inherited Invoke, keeping no state of its own.
Imports Sydatra.Services

Namespace Processes
	''' <summary>
	''' Access stage nodes in the system.
	''' </summary>
	Public NotInheritable Class ProcessStageServiceClient
		Inherits ServiceClient(Of IProcessStageService)
		Implements IProcessStageService

		Public Function LoadStage(stageID As Integer) As ServiceResponse(Of ProcessStageDTO) Implements IProcessStageService.LoadStage
			Return Me.Invoke(Function(service) service.LoadStage(stageID))
		End Function

		Public Function SaveStage(stage As ProcessStageDTO) As ServiceResponse Implements IProcessStageService.SaveStage
			Return Me.Invoke(Function(service) service.SaveStage(stage))
		End Function

		''' <summary>
		''' The result is a ProcessStageCollection, the list type whose entries serialize as Stage
		''' elements.
		''' </summary>
		Public Function ListStages(keyID As Integer) As ServiceResponse(Of ProcessStageCollection) Implements IProcessStageService.ListStages
			Return Me.Invoke(Function(service) service.ListStages(keyID))
		End Function
	End Class
End Namespace
