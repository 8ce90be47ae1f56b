Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Processes
  ''' <summary>
  ''' Provides a set of methods for managing process statuses.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IProcessStatusService

#Region " Status SERVICES "

    ''' <summary>
    ''' The members are unnumbered, running from InvalidCustomID 0 to ProcessNotFound 6.
    ''' StatusNotFound is 4 here but 6 in IProcessDecisionService's Error, so a value must be read
    ''' against this enum.
    ''' </summary>
    Enum [Error]
      InvalidCustomID
      InvalidIcon
      InvalidName
      InvalidDescription
      StatusNotFound
      StatusInUse
      ProcessNotFound
    End Enum

    ''' <summary>
    ''' Adds a new status.
    ''' </summary>
    <OperationContract()>
    Function AddStatus(status As ProcessStatusDTO) As ServiceResponse(Of Integer?)

    ''' <summary>
    ''' Deletes a status.
    ''' </summary>
    <OperationContract()>
    Function DeleteStatus(statusID As Integer) As ServiceResponse

    ''' <summary>
    ''' Loads a status for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadStatus(statusID As Integer) As ServiceResponse(Of ProcessStatusDTO)

    ''' <summary>
    ''' Saves changes to a status.
    ''' </summary>
    <OperationContract()>
    Function SaveStatus(status As ProcessStatusDTO) As ServiceResponse

    ''' <summary>
    ''' Gets the list of statuses for a process.
    ''' </summary>
    <OperationContract()>
    Function ListStatuses(req As ListStatusesRequest) As ServiceResponse(Of ProcessStatusCollection)

#End Region

  End Interface
End Namespace
