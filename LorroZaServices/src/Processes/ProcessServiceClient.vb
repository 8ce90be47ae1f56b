' Client-side implementation of the process service contract. Every operation wraps one call on an
' IProcessService in a lambda and hands it to the inherited Invoke, returning the ServiceResponse
' that Invoke produces. The class keeps no state and needs no call order. Arguments are captured
' by the lambdas and passed through unchanged.
Imports Sydatra.Services

Namespace Processes
	''' <summary>
	''' Access processes in the system.
	''' </summary>
	Public NotInheritable Class ProcessServiceClient
		Inherits ServiceClient(Of IProcessService)
		Implements IProcessService

		''' <summary>
		''' The response holds a nullable integer, so a reply can carry no value at all.
		''' </summary>
		Public Function AddProcess(proc As ProcessDTO) As ServiceResponse(Of Integer?) Implements IProcessService.AddProcess
			Return Me.Invoke(Function(service) service.AddProcess(proc))
		End Function

		Public Function AddProcessNode(node As ProcessTreeNodeDTO) As ServiceResponse(Of Integer?) Implements IProcessService.AddProcessNode
			Return Me.Invoke(Function(service) service.AddProcessNode(node))
		End Function

		Public Function DeleteProcess(procID As Integer) As ServiceResponse Implements IProcessService.DeleteProcess
			Return Me.Invoke(Function(service) service.DeleteProcess(procID))
		End Function

		Public Function DeleteProcessNode(node As ProcessTreeNodeDTO) As ServiceResponse Implements IProcessService.DeleteProcessNode
			Return Me.Invoke(Function(service) service.DeleteProcessNode(node))
		End Function

		Public Function LoadProcess(procID As Integer) As ServiceResponse(Of ProcessDTO) Implements IProcessService.LoadProcess
			Return Me.Invoke(Function(service) service.LoadProcess(procID))
		End Function

		''' <summary>
		''' Returns a single ProcessTreeNodeDTO for the process ID rather than a collection of
		''' nodes.
		''' </summary>
		Public Function LoadProcessTree(procID As Integer) As ServiceResponse(Of ProcessTreeNodeDTO) Implements IProcessService.LoadProcessTree
			Return Me.Invoke(Function(service) service.LoadProcessTree(procID))
		End Function

		Public Function SaveProcess(proc As ProcessDTO) As ServiceResponse Implements IProcessService.SaveProcess
			Return Me.Invoke(Function(service) service.SaveProcess(proc))
		End Function

		Public Function ListProcesses(entTypeID As Integer) As ServiceResponse(Of ProcessCollection) Implements IProcessService.ListProcesses
			Return Me.Invoke(Function(service) service.ListProcesses(entTypeID))
		End Function

		''' <summary>
		''' All details of the move travel as one MoveRequest object, passed through as it is.
		''' </summary>
		Public Function MoveProcessNode(req As MoveRequest) As ServiceResponse Implements IProcessService.MoveProcessNode
			Return Me.Invoke(Function(service) service.MoveProcessNode(req))
		End Function
	End Class
End Namespace
