' Each method wraps a lambda that calls the same-named IResourceService operation with the
' caller's argument, captured unchanged. It passes that lambda to the base ServiceClient's Invoke
' and returns whatever ServiceResponse comes back. Delete, move, pack and unpack each answer with
' a TaskDTO, while GetPaths answers with a StringCollection. No method checks its argument, so
' Nothing is passed straight to the service.
Imports System.ServiceModel
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports Sydatra.Services.Collections

Namespace Resources

  ' Defines the <see cref="ResourceServiceClient" />
  Public NotInheritable Class ResourceServiceClient
    Inherits ServiceClient(Of IResourceService)
    Implements IResourceService

#Region " Public Methods "

    Public Function DeleteResources(req As DeleteRequest) As ServiceResponse(Of TaskDTO) Implements LorroZa.Services.Resources.IResourceService.DeleteResources
      Return Invoke(Function(service) service.DeleteResources(req))
    End Function

    Public Function GetPaths(resourceIDs As GuidCollection) As ServiceResponse(Of StringCollection) Implements LorroZa.Services.Resources.IResourceService.GetPaths
      Return Invoke(Function(service) service.GetPaths(resourceIDs))
    End Function


    Public Function MoveResources(req As MoveRequest) As ServiceResponse(Of TaskDTO) Implements IResourceService.MoveResources
      Return Invoke(Function(service) service.MoveResources(req))
    End Function

    Public Function PackResources(req As PackRequest) As ServiceResponse(Of TaskDTO) Implements IResourceService.PackResources
      Return Invoke(Function(service) service.PackResources(req))
    End Function


    Public Function UnPackResources(req As UnPackRequest) As ServiceResponse(Of TaskDTO) Implements IResourceService.UnPackResources
      Return Invoke(Function(service) service.UnPackResources(req))
    End Function

#End Region

  End Class

End Namespace
