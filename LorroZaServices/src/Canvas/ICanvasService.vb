' Declares the WCF operations for loading a document to show and for a design session that loads,
' saves, then closes, commits or reverts a design document. Commit and revert address the document
' by its Guid, but closing takes a separate session Guid.
Imports System.ServiceModel
Imports Sydatra.Services

Namespace Canvas

  ''' <summary>
  ''' Defines the canvas service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface ICanvasService

    <OperationContract()>
    Function LoadActualDocument(req As DocumentRequest) As ServiceResponse(Of DocumentDTO)

    <OperationContract()>
    Function LoadDesignDocument(docID As Guid) As ServiceResponse(Of DesignerDTO)

    ''' <summary>
    ''' Saving sends the whole DocumentDTO, while commit and revert need only the document Guid.
    ''' </summary>
    <OperationContract()>
    Function SaveDesignDocument(doc As DocumentDTO) As ServiceResponse(Of SaveResponse)

    <OperationContract()>
    Function CloseDesignSession(sessionID As Guid) As ServiceResponse

    <OperationContract()>
    Function CommitDesignDocument(docID As Guid) As ServiceResponse

    <OperationContract()>
    Function RevertDesignDocument(docID As Guid) As ServiceResponse

    ''' <summary>
    ''' Specifies canvas service errors.
    ''' </summary>
    Enum [Error]
      ''' <summary>
      ''' These codes are this service's own: EntityNotActive is 5 here but 4 in the form service's
      ''' enum.
      ''' </summary>
      DocumentNotFound = 1
      InvalidVariable = 2
      ScriptCompileFailed = 3
      ScriptExecuteFailed = 4
      EntityNotActive = 5
      EntityInRecycleBin = 6
    End Enum

  End Interface

End Namespace
