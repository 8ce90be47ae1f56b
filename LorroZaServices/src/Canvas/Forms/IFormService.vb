' Declares the WCF operations for creating and editing entities, files and list data, for lookups
' and form info, and for validating and submitting forms, with each reply wrapped in a
' ServiceResponse. Most operations take a single request object, while the three query operations
' take an ID and a search text. The nested Error enum numbers the failures this contract can
' report.
Imports System.ServiceModel
Imports Sydatra.Services

Namespace Canvas.Forms

  ''' <summary>
  ''' Defines the form service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IFormService

    <OperationContract()>
    Function CreateEntity(req As CreateEntityRequest) As ServiceResponse(Of EntityResponse)

    <OperationContract()>
    Function CreateFile(req As CreateFileRequest) As ServiceResponse(Of FileResponse)

    <OperationContract()>
    Function CreateListData(req As CreateListDataRequest) As ServiceResponse(Of ListDataResponse)

    ''' <summary>
    ''' Unlike the create and edit calls for list data, deleting list data answers with a TaskDTO
    ''' rather than a ListDataResponse.
    ''' </summary>
    <OperationContract()>
    Function DeleteListData(req As DeleteListDataRequest) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)

    <OperationContract()>
    Function EditEntity(req As EditEntityRequest) As ServiceResponse(Of EntityResponse)

    <OperationContract()>
    Function EditFile(req As EditFileRequest) As ServiceResponse(Of FileResponse)

    <OperationContract()>
    Function EditListData(req As EditListDataRequest) As ServiceResponse(Of ListDataResponse)

    <OperationContract()>
    Function GetFormInfo(req As FormInfoRequest) As ServiceResponse(Of FormInfoDTO)

    ''' <summary>
    ''' QueryEntities and QueryUsers base the search on a view ID, while QueryParents bases it on a
    ''' child type ID.
    ''' </summary>
    <OperationContract()>
    Function QueryEntities(viewID As Integer, text As String) As ServiceResponse(Of EntityResults)

    <OperationContract()>
    Function QueryParents(childTypeID As Integer, text As String) As ServiceResponse(Of EntityResults)

    <OperationContract()>
    Function QueryUsers(viewID As Integer, text As String) As ServiceResponse(Of UserResults)

    ''' <summary>
    ''' Submitting a form shares the EntityResponse reply type with the entity create and edit
    ''' calls.
    ''' </summary>
    <OperationContract()>
    Function SubmitForm(req As SubmitFormRequest) As ServiceResponse(Of EntityResponse)

    <OperationContract()>
    Function ValidateForm(req As ValidateRequest) As ServiceResponse(Of ValidateResponse)

    ''' <summary>
    ''' Specifies form service errors.
    ''' </summary>
    Enum [Error]
      ''' <summary>
      ''' Values run from 1 with no gaps, so 0 has no name and an Error field left at its default
      ''' matches no member.
      ''' </summary>
      DocumentNotValid = 1
      ElementNotFound = 2
      EntityNotFound = 3
      EntityNotActive = 4
      EntityInRecycleBin = 5
      EntityTypeNotFound = 6
      EntityTypeNotValid = 7
      EntityTypeRequired = 8
      FileNotFound = 9
      FolderNotFound = 10
      DocTypeNotFound = 11
      DocTypeNotAllowed = 12
      InvalidFileName = 13
      ExtensionNotFound = 14
      ListDataRequired = 15
      ParentFieldRequired = 16
      ParentNotFound = 17
      ParentNotValid = 18
      ParentRequired = 19
      ReparentNotAllowed = 20
      IdentityNotFound = 21
      PermissionDenied = 22
      InvalidVariable = 23
      ScriptCompileFailed = 24
      ScriptExecuteFailed = 25
      ViewNotFound = 26
      LicenseReadOnly = 27
      ListDataCreateNotAllowed = 28
      ListDataUpdateNotAllowed = 29
    End Enum

  End Interface

End Namespace
