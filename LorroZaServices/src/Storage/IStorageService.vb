' Checks, loads and saves the repository setup, packs files or a folder through tasks, and
' replaces a file, returning a plain Integer.
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Storage

   <ServiceModel.ServiceContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
   Public Interface IStorageService

      ''' <summary>
      ''' FileNotFound is set to 1, so values run 1 to 6 and the default 0 names no member.
      ''' EntityInRecycleBin is 6 here but 9 in IReportService.Error.
      ''' </summary>
      Enum [Error]
         FileNotFound = 1
         InvalidExtension
         PermissionDenied
         RepositoryNotConfigured
         EntityNotActive
         EntityInRecycleBin
      End Enum

      <ServiceModel.OperationContract>
      Function CheckRepository() As ServiceResponse

      <ServiceModel.OperationContract>
      Function LoadRepository() As ServiceResponse(Of RepositoryDTO)

      <ServiceModel.OperationContract>
      Function SaveRepository(repo As RepositoryDTO) As ServiceResponse

      <ServiceModel.OperationContract>
      Function PackFiles(req As PackFilesRequest) As ServiceResponse(Of TaskDTO)

      <ServiceModel.OperationContract>
      Function PackFolder(req As PackFolderRequest) As ServiceResponse(Of TaskDTO)

      <ServiceModel.OperationContract>
      Function ReplaceFile(req As ReplaceRequest) As ServiceResponse(Of Integer)

   End Interface

End Namespace
