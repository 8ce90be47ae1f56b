' Loads, creates and saves system variables through the variable service, and new ones start as
' DTOs of the System type. Service errors are added to Errors rather than thrown, so each step
' goes on using the response data.
Imports LorroZa.Client.Shared.Extensions
Imports LorroZa.Services.Variables
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Arbiters

Namespace SystemVariables
  Public Class SystemVariableArbiter
    Inherits ArbiterIdOfGuid(Of VariableDTO, SystemVariableUIO)

    Private _variableService As IVariableService = New VariableServiceClient


    Protected Overrides Function OnLoad() As VariableDTO
      Dim response = _variableService.LoadVariable(ID.Value)

      If response.HasError Then
        Errors.AddError(response.Error)
      End If

      Return response.Data
    End Function

    Protected Overrides Function OnGenerate() As VariableDTO
      Return New VariableDTO() With {.Type = VariableType.System}
    End Function

    Protected Overrides Sub OnCreate(dto As VariableDTO)
      Dim response = _variableService.AddVariable(dto)

      If response.HasError Then
        Errors.AddError(response.Error)
      End If

      ' Copies the id assigned by the service onto the target.
      InnerTarget.Id = response.Data
    End Sub

    Protected Overrides Sub OnCommit(dto As VariableDTO)
      Dim response = _variableService.SaveVariable(dto)

      If response.HasError Then
        Errors.AddError(response.Error)
      End If

      ' The null-conditional leaves TaskId as Nothing when the response has no data.
      Output.TaskId = response.Data?.TaskID
    End Sub
  End Class
End Namespace
