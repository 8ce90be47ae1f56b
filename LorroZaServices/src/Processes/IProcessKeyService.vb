Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Processes
  ''' <summary>
  ''' Provides a set of methods for managing process keys.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IProcessKeyService

#Region " Key SERVICES "

    ''' <summary>
    ''' The members are unnumbered, running from InvalidCustomID 0 to ProcessNotFound 5. KeyNotFound
    ''' is 4 here but 5 in IProcessStageService's Error.
    ''' </summary>
    Enum [Error]
      InvalidCustomID
      InvalidIcon
      InvalidName
      InvalidDescription
      KeyNotFound
      ProcessNotFound
    End Enum

    ''' <summary>
    ''' Loads a key for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadKey(keyID As Integer) As ServiceResponse(Of ProcessKeyDTO)

    ''' <summary>
    ''' Saves changes to a key.
    ''' </summary>
    <OperationContract()>
    Function SaveKey(key As ProcessKeyDTO) As ServiceResponse

    ''' <summary>
    ''' Gets the list of keys for a process.
    ''' </summary>
    <OperationContract()>
    Function ListKeys(procID As Integer) As ServiceResponse(Of ProcessKeyCollection)

#End Region

  End Interface
End Namespace
