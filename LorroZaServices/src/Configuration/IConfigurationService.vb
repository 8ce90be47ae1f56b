' Declares two WCF operations that export and import configuration, both answering with a TaskDTO;
' import takes its source as a plain file path string.
Imports System.ServiceModel
Imports Sydatra.Services

Namespace Configuration

  ''' <summary>
  ''' Defines the configuration service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IConfigurationService

    <OperationContract()>
    Function Export() As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)

    <OperationContract()>
    Function Import(filePath As String) As ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO)

  End Interface

End Namespace
