Imports LorroZa.Services.Storage
Imports LorroZa.Server.Services.Files
Imports LorroZa.Core.Files
Imports LorroZa.Server.Services
Imports Sydatra.Core.Tasks
Imports Sydatra.Data
Imports Sydatra.Server.Services
Imports Sydatra.Server.Services.Tasks
Imports Sydatra.Services
Imports Sydatra.Services.Tasks

Namespace Services.Storage

  ''' <summary>
  ''' Service operations that check, read and update the file repository settings. They also start
  ''' background zip-packaging tasks and replace the content of a single stored file.
  ''' </summary>
  Friend NotInheritable Class StorageService
    Inherits ServiceHost(Of IStorageService, StorageService)
    Implements IStorageService

#Region "Methods"

    'checks the repository configuration:
    <SessionOperation()> Friend Function CheckRepository() As ServiceResponse Implements IStorageService.CheckRepository
      ' CheckConfiguration returns the problem as an exception instead of throwing it. Its message
      ' goes back to the client in the "Details" tag of a Configuration error.
      Dim ex As Exception = FileRepository.Load().CheckConfiguration()
      If (ex IsNot Nothing) Then
        Throw New ServiceException(ServiceError.Configuration, "File Repository has not been configured.").AddTag("Details", ex.Message)
      End If
      Return ServiceResponse.OK
    End Function

    'loads the FileRepository object and returns it to the client as an RepositoryDTO:
    <SessionOperation()> Friend Function LoadRepository() As ServiceResponse(Of RepositoryDTO) Implements IStorageService.LoadRepository
      ' Maps repository fields onto the DTO. RecoveryAge is exposed under the name
      ' RecoveryAgeDays.
      Dim repos As FileRepository = FileRepository.Load()
      Dim dto As RepositoryDTO = New RepositoryDTO()
      dto.RootPath = repos.RootPath
      dto.FilesPerContainer = repos.FilesPerContainer
      dto.RecoveryAgeDays = repos.RecoveryAge
      Return New ServiceResponse(Of RepositoryDTO)(dto)
    End Function

    'saves the repository settings (contained in the RepositoryDTO) into the FileRepository object:
    <SessionOperation()> Friend Function SaveRepository(ByVal src As RepositoryDTO) As ServiceResponse Implements IStorageService.SaveRepository
      ' This is the reverse of LoadRepository's mapping. The three DTO fields are copied onto the
      ' freshly loaded repository object.
      Dim repos As FileRepository = FileRepository.Load()
      repos.RootPath = src.RootPath
      repos.FilesPerContainer = src.FilesPerContainer
      repos.RecoveryAge = src.RecoveryAgeDays
      Return ServiceResponse.OK
    End Function

    'packages files in the repository shared folder:
    <ServiceOperation()> Friend Function PackFiles(ByVal req As PackFilesRequest) As Sydatra.Services.ServiceResponse(Of TaskDTO) Implements IStorageService.PackFiles
      ' Packing runs as a task, so the response holds only the task DTO. PackFilesTask opens its
      ' own CoreSession inside the callback.
      Dim taskDTO As TaskDTO = PackFilesTask.Run(req)
      Return New ServiceResponse(Of TaskDTO)(taskDTO)
    End Function

    'packages folder contents in the repository shared folder:
    <ServiceOperation()> Friend Function PackFolder(ByVal req As PackFolderRequest) As Sydatra.Services.ServiceResponse(Of TaskDTO) Implements IStorageService.PackFolder
      ' This works like PackFiles. The client follows the task through its Id and reads the "path"
      ' tag from the task status once the task completes.
      Dim taskDTO As TaskDTO = PackFolderTask.Run(req)
      Return New ServiceResponse(Of TaskDTO)(taskDTO)
    End Function

    'replaces a single base file in the file repository:
    <SessionOperation()> Friend Function ReplaceFile(ByVal req As ReplaceRequest) As Sydatra.Services.ServiceResponse(Of Integer) Implements IStorageService.ReplaceFile
      ' The repository configuration is checked first, so no file is loaded or replaced while the
      ' repository is not configured.
      Dim exception As Exception = FileRepository.Load().CheckConfiguration()
      If (exception IsNot Nothing) Then
        Throw New ServiceException(ServiceError.Configuration, "File Repository has not been configured.").AddTag("Details", exception.Message)
      End If
      Dim item As LorroZa.Core.Files.File = LorroZa.Core.Files.File.Load(req.FileID)
      If (item Is Nothing) Then
        Throw New ServiceException(ServiceError.DoesNotExist, "File not found.")
      End If
      ' Status and permission are checked on the file's parent entity, not on the file itself.
      Dim ent As LorroZa.Core.EntityBase = CType(item, LorroZa.Core.EntityBase).GetParent()
      ' The checks run in a fixed order: parent status first, then the ReplaceFile permission,
      ' then the extension. The first one that fails decides which error is thrown.
      CheckStatus(ent) 'throws error if folder is not active.
      If (Not ent.ACL.HasPermissions(Global.LorroZa.Services.Security.Permissions.Entity.ReplaceFile, Nothing)) Then
        Throw New ServiceException(ServiceError.DoesNotExist, "You do not have permission to replace files.")
      ElseIf (Not String.Equals(IO.Path.GetExtension(req.FileName), item.Extension, StringComparison.OrdinalIgnoreCase)) Then
        Throw New ServiceException(ServiceError.InvalidFileType, "Files can only be replaced by a file with the same extension.")
      End If
      ' req.FilePath supplies the new content, while req.FileName is used only for the extension
      ' check. The response echoes the requested FileID.
      FileRepository.ReplaceFile(req.FilePath, item)
      Return New ServiceResponse(Of Integer)(req.FileID)
    End Function

    'test to see if entity is active:
    Private Shared Sub CheckStatus(ByVal ent As LorroZa.Core.EntityBase)
      ' An entity that is not active is reported as InActive when its InActive flag is set.
      ' Otherwise it is treated as deleted and reported as being in the Recycle Bin.
      If (Not ent.IsActive) Then
        If (ent.InActive) Then
          Throw New ServiceException(ServiceError.InActive, "{0} is not active.", ent.Name)
        Else
          Throw New ServiceException(ServiceError.Deleted, "{0} is in the Recycle Bin.", ent.Name)
        End If
      End If
    End Sub

#End Region

  End Class

End Namespace
