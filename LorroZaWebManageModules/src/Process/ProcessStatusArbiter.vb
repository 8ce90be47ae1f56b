Imports LorroZa.Services.Processes
Imports LorroZa.Web.Shared.Modules.Process
Imports LorroZa.Web.UI.FeatureSets

Namespace Process
    'The Arbiter is the standard tool that deals with manipulating sets of data (collections) in the system:
    ' Load, Save, Create, Delete. You manage data using DTOs (POCOs) and you implement the base behavior in your
    ' arbiters.
    Public Class ProcessStatusArbiter
        Inherits Arbiter(Of ProcessStatusDTO, Global.LorroZa.Web.Shared.Modules.Process.ProcessStatusUIO)

        ''' <summary>
        ''' The base type names the Shared ProcessStatusUIO in full because this namespace declares
        ''' its own ProcessStatusUIO.
        ''' </summary>
        Private _processStatusService As IProcessStatusService

        Public Sub New()
            _processStatusService = New ProcessStatusServiceClient()
        End Sub

        'POCO parent ID on DTO. Set with properties wrapped on the arbiter:
        Private ReadOnly Property ProcessId As Integer
            Get
                ' Read from the arbiter's Properties under "processId". It must be supplied there
                ' before a status is created.
                Return Me.Properties.GetValue(Of Integer)("processId")
            End Get
        End Property

        Protected Overrides Function OnGenerate() As ProcessStatusDTO
            Return New ProcessStatusDTO()
        End Function

        'Adds a new status, with parent ID set on DTO
        Protected Overrides Sub OnCreate(dto As ProcessStatusDTO)
            ' The parent link is set here, not by the feature, because the status form has no
            ' process field.
            dto.ProcessID = ProcessId

            Dim result = _processStatusService.AddStatus(dto)

            If result.HasError Then
                ' Unlike the process arbiter, a create error here goes to RuleViolationManager
                ' rather than Errors.
                RuleViolationManager.Throw(result.Error)
            End If

            'Extract the created Id from service call and set it on the inner target
            InnerTarget.Id = result.Data
        End Sub

        Protected Overrides Function OnLoad() As ProcessStatusDTO
            Dim dto As ProcessStatusDTO = Nothing
            ' ID must hold a value; this runs only for an existing status.
            Dim result = _processStatusService.LoadStatus(ID.Value)

            If result.HasError Then
                RuleViolationManager.Throw(result.Error)
            Else
                dto = result.Data
            End If

            Return dto
        End Function

        Protected Overrides Sub OnCommit(dto As ProcessStatusDTO)
            Dim result = _processStatusService.SaveStatus(dto)

            If result.HasError Then
                Errors.AddError(result.Error)
            End If
        End Sub

    End Class
End Namespace
