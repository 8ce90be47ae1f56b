' Declares WCF operations that create data loader jobs, delete them by request or all at once, and
' fetch a job's source or output file by Guid. Creating a job answers with a TaskDTO, the file
' fetches with an ExportResponse, and the deletes with a bare ServiceResponse.
Imports System.ServiceModel
Imports Sydatra.Services

Namespace DataLoader

  ''' <summary>
  ''' Defines the data loader service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IDataLoaderService

    <OperationContract()>
    Function CreateJob(req As DataLoaderRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)

    <OperationContract()>
    Function DeleteAllJobs() As ServiceResponse

    <OperationContract()>
    Function DeleteJobs(req As DeleteJobRequest) As ServiceResponse

    <OperationContract()>
    Function GetOutputFile(id As Guid) As ServiceResponse(Of Sydatra.Services.Contracts.ExportResponse)

    <OperationContract()>
    Function GetSourceFile(id As Guid) As ServiceResponse(Of Sydatra.Services.Contracts.ExportResponse)

    ''' <summary>
    ''' Specifies data loader service errors.
    ''' </summary>
    Enum [Error]
      JobNotFound = 1
      ''' <summary>
      ''' No member has the value 2, so the codes run 1 and then 3 to 9.
      ''' </summary>
      NameRequired = 3
      NameTooLong = 4
      InvalidExtension = 5
      InvalidSource = 6
      DeleteNotAllowed = 7
      LicenseReadOnly = 8
      WorkDirectoryNotSet = 9
    End Enum

  End Interface

End Namespace
