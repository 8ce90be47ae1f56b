Imports LorroZa.Services.Processes
Imports LorroZa.Web.Shared.Modules.Process
Imports LorroZa.Web.UI.FeatureSets

Namespace Process
    'The Arbiter is the standard tool that deals with manipulating sets of data (collections) in the system:
    ' Load, Save, Create, Delete. You manage data using DTOs (POCOs) and you implement the base behavior in your
    ' arbiters.
    Public Class ProcessStageArbiter
        Inherits Arbiter(Of ProcessStageDTO, Global.LorroZa.Web.Shared.Modules.Process.ProcessStageUIO)

        ''' <summary>
        ''' The base type names the Shared ProcessStageUIO in full because this namespace declares
        ''' its own ProcessStageUIO.
        ''' </summary>
        Private _processStageService As IProcessStageService

        Public Sub New()
            _processStageService = New ProcessStageServiceClient()
        End Sub

        Protected Overrides Function OnGenerate() As ProcessStageDTO
            Return New ProcessStageDTO()
        End Function

        Protected Overrides Function OnLoad() As ProcessStageDTO
            Dim dto As ProcessStageDTO = Nothing
            ' ID must hold a value. A load error goes to RuleViolationManager, while a save error
            ' only goes to Errors.
            Dim result = _processStageService.LoadStage(ID.Value)

            If result.HasError Then
                RuleViolationManager.Throw(result.Error)
            Else
                dto = result.Data
            End If

            Return dto
        End Function

        Protected Overrides Sub OnCommit(dto As ProcessStageDTO)
            Dim result = _processStageService.SaveStage(dto)

            If result.HasError Then
                Errors.AddError(result.Error)
            End If
        End Sub

    End Class
End Namespace
