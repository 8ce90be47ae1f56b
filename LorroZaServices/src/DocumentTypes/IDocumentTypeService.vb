' Declares WCF operations that add, save, delete and load document types, either singly, for an
' IntegerCollection of IDs, or as the default for an entity and folder pair. Add wraps a nullable
' Integer in its response, while save and delete return a bare ServiceResponse. The nested Error
' enum numbers failures from 1 to 12 without gaps.
Imports System.ServiceModel
Imports Sydatra.Services

Namespace DocumentTypes

  ''' <summary>
  ''' Defines the document type service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IDocumentTypeService

    <OperationContract()>
    Function AddDocumentType(docType As DocumentTypeDTO) As ServiceResponse(Of Integer?)

    <OperationContract()>
    Function DeleteDocumentType(docTypeID As Integer) As ServiceResponse

    ''' <summary>
    ''' LoadDefault needs both an entity ID and a folder ID and gives back a single DocumentTypeDTO.
    ''' </summary>
    <OperationContract()>
    Function LoadDefault(entityID As Integer, folderID As Integer) As ServiceResponse(Of DocumentTypeDTO)

    <OperationContract()>
    Function LoadDocumentType(docTypeID As Integer) As ServiceResponse(Of DocumentTypeDTO)

    <OperationContract()>
    Function LoadDocumentTypes(docTypeIDs As Sydatra.Services.Collections.IntegerCollection) As ServiceResponse(Of DocumentTypeCollection)

    <OperationContract()>
    Function SaveDocumentType(docType As DocumentTypeDTO) As ServiceResponse

    ''' <summary>
    ''' Specifies document type service errors.
    ''' </summary>
    Enum [Error]
      DeleteNotAllowed = 1
      DocumentTypeInUse = 2
      DocumentTypeNotFound = 3
      EntityNotFound = 4
      FolderNotFound = 5
      InvalidCategory = 6
      InvalidCustomID = 7
      InvalidDescription = 8
      InvalidName = 9
      PermissionDenied = 10
      RepositoryNotConfigured = 11
      LicenseReadOnly = 12
    End Enum

  End Interface

End Namespace
