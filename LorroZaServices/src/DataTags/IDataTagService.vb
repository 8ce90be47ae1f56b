Imports System.ServiceModel
Imports Sydatra.Services

Namespace DataTags

  ''' <summary>
  ''' Defines the data tag service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IDataTagService

    ''' <summary>
    ''' Takes one DataTagRequest and returns the resulting text as a plain String.
    ''' </summary>
    <OperationContract()>
    Function ReplaceTags(req As DataTagRequest) As ServiceResponse(Of String)

  End Interface

End Namespace
