' Forwards each IRecycleBinService method to the matching service operation through a lambda
' passed to the inherited Invoke, along with the caller's request. Delete, purge and restore all
' return a ServiceResponse(Of TaskDTO) rather than a direct result.
Imports Sydatra.Services
Imports Sydatra.Services.Interfaces
Imports Sydatra.Services.Tasks
Imports System.ServiceModel


Namespace RecycleBin

    Public NotInheritable Class RecycleBinServiceClient
        Inherits ServiceClient(Of IRecycleBinService)
        Implements IRecycleBinService

        Public Function DeleteEntities(req As DeleteRequest) As ServiceResponse(Of TaskDTO) Implements IRecycleBinService.DeleteEntities
            ' The unqualified Invoke resolves to the same inherited method that the other two
            ' calls reach through MyBase.
            Return Invoke(Function(service As IRecycleBinService) service.DeleteEntities(req))
        End Function

        Public Function PurgeEntities(req As PurgeRequest) As ServiceResponse(Of TaskDTO) Implements IRecycleBinService.PurgeEntities
            Return MyBase.Invoke(Function(service As IRecycleBinService) service.PurgeEntities(req))
        End Function

        Public Function RestoreEntities(req As RestoreRequest) As ServiceResponse(Of TaskDTO) Implements IRecycleBinService.RestoreEntities
            Return MyBase.Invoke(Function(service As IRecycleBinService) service.RestoreEntities(req))
        End Function
    End Class

End Namespace
