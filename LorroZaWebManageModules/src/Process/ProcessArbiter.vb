Imports LorroZa.Services.Processes
Imports LorroZa.Web.Shared.Modules.Process
Imports LorroZa.Web.UI.FeatureSets

Namespace Process
    'The Arbiter is the standard tool that deals with manipulating sets of data (collections) in the system:
    ' Load, Save, Create, Delete. You manage data using DTOs (POCOs) and you implement the base behavior in your
    ' arbiters.
    Public Class ProcessArbiter
        Inherits Arbiter(Of ProcessDTO, ProcessUIO)

        Private _processService As IProcessService

        Public Sub New()
            _processService = New ProcessServiceClient()
        End Sub

        Protected Overrides Function OnGenerate() As ProcessDTO
            ' New processes start as active, so a new form shows IsActive set.
            Return New ProcessDTO() With {.IsActive = True}
        End Function

        Protected Overrides Function OnLoad() As ProcessDTO
            Dim dto As ProcessDTO = Nothing
            ' ID must hold a value here; this runs only for an existing process.
            Dim result = _processService.LoadProcess(ID.Value)

            If result.HasError Then
                ' Load errors go to RuleViolationManager, while commit and create errors are added
                ' to Errors.
                RuleViolationManager.Throw(result.Error)
            Else
                dto = result.Data
            End If

            Return dto
        End Function

        Protected Overrides Sub OnCommit(dto As ProcessDTO)
            Dim result = _processService.SaveProcess(dto)

            If result.HasError Then
                Errors.AddError(result.Error)
            End If
        End Sub

        Protected Overrides Sub OnCreate(dto As ProcessDTO)
            Dim result = _processService.AddProcess(dto)

            ' The new ID is written to the inner target only on success. On error, Id keeps its
            ' prior value.
            If result.HasError Then
                Errors.AddError(result.Error)
            Else
                'Extract the created Id from service call and set it on the inner target
                InnerTarget.Id = New Integer?(result.Data.Value)
            End If
        End Sub

    End Class
End Namespace
