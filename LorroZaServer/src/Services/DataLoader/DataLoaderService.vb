Imports System.IO
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.DataLoader
Imports LorroZa.Core.Settings
Imports LorroZa.Server.DataLoader
Imports LorroZa.Server.Security
Imports LorroZa.Services.DataLoader

Namespace Services.DataLoader

  Friend NotInheritable Class DataLoaderService
    Inherits ServiceHost(Of IDataLoaderService, DataLoaderService)
    Implements IDataLoaderService

    ''' <summary>
    ''' Validation runs in a fixed order (access check, name present, name at most 250 characters,
    ''' Excel extension) and a job is started only after all of it passes; the first failure is
    ''' thrown as a ServiceException with its code.
    ''' </summary>
    <ServiceOperation()> Friend Function CreateJob(req As DataLoaderRequest) As ServiceResponse(Of TaskDTO) Implements IDataLoaderService.CreateJob

      SecurityManager.CheckReadOnly(AppFunctions.DataLoader, Nothing)

      If String.IsNullOrWhiteSpace(req.Name) Then Throw New ServiceException(CoreDirectorCodes.DATA_LOADER_NAME_REQUIRED, My.Resources.DATA_LOADER_NAME_REQUIRED)

      If req.Name.Length > 250 Then Throw New ServiceException(CoreDirectorCodes.DATA_LOADER_NAME_TOO_LONG, My.Resources.DATA_LOADER_NAME_TOO_LONG, 250)

      Dim ext as String = System.IO.Path.GetExtension(req.Name)

      ' The extension comparison ignores case, so "Book.XLSX" and "a.xlsm" pass, while "data.xls"
      ' or a name with no extension (GetExtension returns an empty string) is rejected.
      If Not String.Equals(ext, ".xlsx", StringComparison.OrdinalIgnoreCase) AndAlso Not String.Equals(ext, ".xlsm", StringComparison.OrdinalIgnoreCase) Then Throw New ServiceException(CoreDirectorCodes.DATA_LOADER_INVALID_EXTENSION, My.Resources.DATA_LOADER_INVALID_EXTENSION)

      Dim task = DataLoaderTask.Run(req, False)

      ' The response carries the task returned by DataLoaderTask.Run rather than the job itself.
      Return New ServiceResponse(Of TaskDTO)(task)
    End Function

    <SessionOperation()> Friend Function DeleteAllJobs() As ServiceResponse Implements IDataLoaderService.DeleteAllJobs
      DataLoaderJob.DeleteAll()
      Return ServiceResponse.OK
    End Function

    <SessionOperation()> Friend Function DeleteJobs(req As DeleteJobRequest) As ServiceResponse Implements IDataLoaderService.DeleteJobs
      ' Several IDs go to the bulk DeleteJobs call, which this method gives no Running check; one
      ' ID is loaded and refused while Running; an empty list deletes nothing and still returns
      ' OK.
      If req.JobIDs.Count > 1 Then
        DataLoaderJob.DeleteJobs(req.JobIDs)
      ElseIf req.JobIDs.Count > 0 Then
        ' LoadJob throws the not-found error if the ID does not match a job.
        Dim job = LoadJob(req.JobIDs.First)
        If job.JobStatus = DataLoaderStatus.Running Then Throw New ServiceException(CoreDirectorCodes.DATA_LOADER_DELETE_NOT_ALLOWED, My.Resources.DATA_LOADER_DELETE_NOT_ALLOWED)

        job.Delete()
      End If
      Return ServiceResponse.OK
    End Function
    <SessionOperation()> Friend Function GetOutputFile(id As Guid) As ServiceResponse(Of ExportResponse) Implements IDataLoaderService.GetOutputFile
      Dim job = LoadJob(id)
      Dim ext As String = System.IO.Path.GetExtension(job.SourceName)
      ' The download is named "Output" with the source's extension, so a source "Sales.xlsm" gives
      ' "Output.xlsm", while the bytes go to a new GUID-named file in the shared folder.
      Dim response As New ExportResponse With {.FileName = System.IO.Path.ChangeExtension("Output", ext), .FilePath = GetSharedFilePath(ext), .MimeType = "application/vnd.ms-excel"}

      job.WriteOutputTo(response.FilePath)

      Return New ServiceResponse(Of ExportResponse)(response)
    End Function
    <SessionOperation()> Friend Function GetSourceFile(id As Guid) As ServiceResponse(Of ExportResponse) Implements IDataLoaderService.GetSourceFile
      Dim job = LoadJob(id)

      Dim ext As String = System.IO.Path.GetExtension(job.SourceName)

      ' Unlike the output file, the source is offered under its original uploaded name.
      Dim response As New ExportResponse With {.FileName = job.SourceName, .FilePath = GetSharedFilePath(ext), .MimeType = "application/vnd.ms-excel"}

      job.WriteSourceTo(response.FilePath)

      Return New ServiceResponse(Of ExportResponse)(response)
    End Function
    ''' <summary>
    ''' Turns a missing job into the DATA_LOADER_JOB_NOT_FOUND error, so callers never receive
    ''' Nothing.
    ''' </summary>
    Private Shared Function LoadJob(id As Guid) As DataLoaderJob
      Dim job As DataLoaderJob = DataLoaderJob.Load(id)

      If job Is Nothing Then Throw New ServiceException(CoreDirectorCodes.DATA_LOADER_JOB_NOT_FOUND, My.Resources.DATA_LOADER_JOB_NOT_FOUND)
      Return job
    End Function
    ''' <summary>
    ''' Needs the shared folder setting to be non-blank and creates the folder if it is absent; the
    ''' uppercase GUID name keeps concurrent exports from writing to the same file.
    ''' </summary>
    Private Shared Function GetSharedFilePath(ext As String) As String
      Dim sharedFolder As String = SystemSetting.GetSharedFolder()
      If String.IsNullOrWhiteSpace(sharedFolder) Then Throw New ServiceException(CoreDirectorCodes.WORK_DIRECTORY_NOT_FOUND, "Application Work Directory is not set.")
      Directory.CreateDirectory(sharedFolder)
      Dim fileName = System.IO.Path.ChangeExtension(Guid.NewGuid.ToString.ToUpper, ext)
      Return System.IO.Path.Combine(sharedFolder, fileName)
    End Function

  End Class
End Namespace
