' Proxy for the data loader service. Every method passes Invoke a lambda that calls the same-named
' IDataLoaderService operation with its arguments unchanged. Jobs are created from a
' DataLoaderRequest and come back as a TaskDTO response. Later calls address them by Guid or by a
' DeleteJobRequest.
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks

Namespace DataLoader

    Public NotInheritable Class DataLoaderServiceClient
        Inherits ServiceClient(Of IDataLoaderService)
        Implements IDataLoaderService

#Region " Public Methods "

        Public Function CreateJob(req As DataLoaderRequest) As ServiceResponse(Of TaskDTO) Implements IDataLoaderService.CreateJob
            Return Me.Invoke(Function(service) service.CreateJob(req))
        End Function

        Public Function DeleteAllJobs() As ServiceResponse Implements IDataLoaderService.DeleteAllJobs
            Return Me.Invoke(Function(service) service.DeleteAllJobs)
        End Function

        ''' <summary>
        ''' Removes only the jobs whose IDs are listed in the request, in contrast to DeleteAllJobs,
        ''' which takes no arguments.
        ''' </summary>
        Public Function DeleteJobs(req As DeleteJobRequest) As ServiceResponse Implements IDataLoaderService.DeleteJobs
            Return Me.Invoke(Function(service) service.DeleteJobs(req))
        End Function

        Public Function GetOutputFile(id As System.Guid) As ServiceResponse(Of ExportResponse) Implements IDataLoaderService.GetOutputFile
            Return Me.Invoke(Function(service) service.GetOutputFile(id))
        End Function

        ''' <summary>
        ''' Same shape as GetOutputFile: it takes a Guid and answers with an ExportResponse.
        ''' </summary>
        Public Function GetSourceFile(id As System.Guid) As ServiceResponse(Of ExportResponse) Implements IDataLoaderService.GetSourceFile
            Return Me.Invoke(Function(service) service.GetSourceFile(id))
        End Function

#End Region

    End Class

End Namespace
