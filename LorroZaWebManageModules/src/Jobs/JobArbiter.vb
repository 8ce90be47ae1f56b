' Connects job editing to the job service. OnGenerate asks the service for a template for a new
' job, and OnLoad fetches an existing job by ID. OnCommit saves an existing job, while OnCreate
' adds a new one and stores the ID the service assigns. All four overrides share one service
' client.
Imports Sydatra.Services
Imports LorroZa.Services.Jobs
Imports LorroZa.Web.UI.FeatureSets

Namespace Jobs

    Public Class JobArbiter
        Inherits ArbiterIdOfGuid(Of JobDTO, JobUIO)

#Region "Declarations"

        ''' <summary>
        ''' Created when the arbiter is constructed, so each arbiter instance uses its own client.
        ''' </summary>
        Private ReadOnly _jobService As IJobService = New JobServiceClient

#End Region

        Protected Overrides Function OnGenerate() As JobDTO
            Dim result As ServiceResponse(Of JobDTO)

            result = _jobService.NewJob
            ' If the service fails, a local job with a run-once schedule is returned so the caller
            ' still gets an object to edit. The error is not recorded anywhere.
            If result.HasError Then
                Return New JobDTO With {
                    .Schedule = New JobScheduleDTO With {
                        .Recurrence = Recurrence.Once
                    }
                }
            Else
                Return result.Data
            End If
        End Function

        ''' <summary>
        ''' Loads the job specified by ID
        ''' </summary>
        Protected Overrides Function OnLoad() As JobDTO
            ' A service error is thrown as a rule violation; commit and create errors go to Errors.
            Dim response As ServiceResponse(Of JobDTO)

            response = _jobService.LoadJob(Me.ID.Value)

            If Not response.HasError Then

                Return response.Data
            Else
                RuleViolationManager.Throw(response.Error)
            End If

            ' Gives the error path a return value if control ever leaves the Else branch.
            Return Nothing
        End Function

        Protected Overrides Sub OnCommit(dto As JobDTO)
            Dim saved As ServiceResponse = _jobService.SaveJob(dto)

            If saved.HasError Then
                Me.Errors.AddError(saved.Error)
            End If
        End Sub

        Protected Overrides Sub OnCreate(dto As JobDTO)
            ' dto.ScriptID must have a value here, because calling .Value on an empty Nullable
            ' throws InvalidOperationException.
            Dim added As ServiceResponse(Of Guid?) = _jobService.AddJob(New AddJobDTO With {
                .Name = dto.Name,
                .Description = dto.Description,
                .RunAs = dto.RunAs,
                .NotifyOnError = dto.NotifyOnError,
                .NotifyOnSuccess = dto.NotifyOnSuccess,
                .ScriptID = dto.ScriptID.Value,
                .Schedule = dto.Schedule
            })

            If added.HasError Then
                Me.Errors.AddError(added.Error)
            Else
                ' The new ID is written into InnerTarget so later steps see the created record. On
                ' error, the ID is left as it was.
                Me.InnerTarget.Id = added.Data.Value
            End If
        End Sub

    End Class

End Namespace
