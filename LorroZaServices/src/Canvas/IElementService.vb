Imports System.ServiceModel
Imports Sydatra.Services

Namespace Canvas

  ''' <summary>
  ''' Defines the element service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IElementService

    <OperationContract()>
    Function GetCachedData(req As ElementRequest) As ServiceResponse(Of ElementDTO)

    ''' <summary>
    ''' Elements are created in bulk from one request and returned as an ElementCollection.
    ''' </summary>
    <OperationContract()>
    Function CreateDesignElements(req As CreateElementsRequest) As ServiceResponse(Of ElementCollection)

    ''' <summary>
    ''' Elements placed in the designer come back with their design defaults loaded.
    ''' </summary>
    <OperationContract()>
    Function InitDesignElements(elements As ElementCollection) As ServiceResponse(Of ElementCollection)

    <OperationContract()>
    Function DeleteDesignElements(req As DeleteElementsRequest) As ServiceResponse

    <OperationContract()>
    Function ValidateElement(element As ElementDTO) As ServiceResponse(Of ElementDTO)

    ''' <summary>
    ''' Specifies element service errors.
    ''' </summary>
    Enum [Error]
      ''' <summary>
      ''' Codes are local to this contract, so read them with the service that returned them.
      ''' </summary>
      DocumentNotFound = 1
      ElementNotFound = 2
    End Enum

  End Interface

End Namespace
