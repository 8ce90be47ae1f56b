Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Processes
  ''' <summary>
  ''' Provides a set of methods for managing processes.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IProcessService

#Region " Process SERVICES "

    ''' <summary>
    ''' Unlike the Error enums of the key, stage and status services, this one has no
    ''' InvalidCustomID. As a result InvalidIcon is 0 rather than 1, and InvalidName is 1 rather
    ''' than 2. ProcessNotFound is 8 here, 5 in the key service and 6 in the status service.
    ''' </summary>
    Enum [Error]
      InvalidIcon
      InvalidName
      InvalidDescription
      InvalidType
      NodeInUse
      NodeNotFound
      ParentRequired
      ProcessInUse
      ProcessNotFound
      ''' <summary>
      ''' EntityTypeNotFound is last at 9. Members appended after it keep the earlier values.
      ''' </summary>
      EntityTypeNotFound
    End Enum

    ''' <summary>
    ''' Adds a new process.
    ''' </summary>
    <OperationContract()>
    Function AddProcess(proc As ProcessDTO) As ServiceResponse(Of Integer?)

    ''' <summary>
    ''' Deletes the specified process.
    ''' </summary>
    <OperationContract()>
    Function DeleteProcess(procID As Integer) As ServiceResponse

    ''' <summary>
    ''' Loads a process for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadProcess(procID As Integer) As ServiceResponse(Of ProcessDTO)

    ''' <summary>
    ''' Saves changes to a process.
    ''' </summary>
    <OperationContract()>
    Function SaveProcess(proc As ProcessDTO) As ServiceResponse

    ''' <summary>
    ''' Gets the collection of processes that are available for a specific entity type.
    ''' </summary>
    <OperationContract()>
    Function ListProcesses(entTypeID As Integer) As ServiceResponse(Of ProcessCollection)

#End Region

#Region " Tree SERVICES "

    ''' <summary>
    ''' Adds a process tree node.
    ''' </summary>
    <OperationContract()>
    Function AddProcessNode(node As ProcessTreeNodeDTO) As ServiceResponse(Of Integer?)

    ''' <summary>
    ''' Deletes the specified tree node.
    ''' </summary>
    <OperationContract()>
    Function DeleteProcessNode(node As ProcessTreeNodeDTO) As ServiceResponse

    ''' <summary>
    ''' Gets the tree configuration for a process.
    ''' </summary>
    <OperationContract()>
    Function LoadProcessTree(procID As Integer) As ServiceResponse(Of ProcessTreeNodeDTO)

    ''' <summary>
    ''' Moves one or more nodes before, after, or into the target node.
    ''' </summary>
    <OperationContract()>
    Function MoveProcessNode(req As MoveRequest) As ServiceResponse

#End Region

  End Interface
End Namespace
