' Exposes the three recycle-bin operations as service calls. Each one first runs
' SecurityManager.CheckReadOnly with a NotAuthorized error, then starts the matching task and
' wraps only the new task's id in a ServiceResponse. The outcome, messages and any deleted ids are
' followed through the task afterwards, not through this response.
Imports Sydatra.Server.Services
Imports LorroZa.Server.Security
Imports Svc = LorroZa.Services.RecycleBin

Namespace Services.RecycleBin


    Friend NotInheritable Class RecycleBinService
        Inherits ServiceHost(Of Svc.IRecycleBinService, RecycleBinService)
        Implements Svc.IRecycleBinService

        ''' <summary>
        ''' Returns as soon as the task is started. The ids that were actually deleted appear later
        ''' in the task status tags.
        ''' </summary>
        <ServiceOperation()> _
        Friend Function DeleteEntities(req As Svc.DeleteRequest) As Sydatra.Services.ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements Svc.IRecycleBinService.DeleteEntities
            SecurityManager.CheckReadOnly(ServiceError.NotAuthorized)
            Dim task As Sydatra.Services.Tasks.TaskDTO = DeleteTask.Run(req)
            Return New Sydatra.Services.ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)(task)
        End Function

        <ServiceOperation()> _
        Friend Function PurgeEntities(req As Svc.PurgeRequest) As Sydatra.Services.ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements Svc.IRecycleBinService.PurgeEntities
            SecurityManager.CheckReadOnly(ServiceError.NotAuthorized)
            Dim task As Sydatra.Services.Tasks.TaskDTO = PurgeTask.Run(req)
            Return New Sydatra.Services.ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)(task)
        End Function

        <ServiceOperation()> _
        Friend Function RestoreEntities(req As Svc.RestoreRequest) As Sydatra.Services.ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) Implements Svc.IRecycleBinService.RestoreEntities
            SecurityManager.CheckReadOnly(ServiceError.NotAuthorized)
            Dim task As Sydatra.Services.Tasks.TaskDTO = RestoreTask.Run(req)
            Return New Sydatra.Services.ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)(task)
        End Function

    End Class

End Namespace
