Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Namespace Processes
  ''' <summary>
  ''' Provides a set of methods for managing process stages.
  ''' </summary>
  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IProcessStageService

#Region " Stage SERVICES "

    ''' <summary>
    ''' The members are unnumbered, running from InvalidCustomID 0 to KeyNotFound 5. The first four
    ''' members hold the same values in the key and status services, but from value 4 on the lists
    ''' differ.
    ''' </summary>
    Enum [Error]
      InvalidCustomID
      InvalidIcon
      InvalidName
      InvalidDescription
      StageNotFound
      KeyNotFound
    End Enum

    ''' <summary>
    ''' Loads a stage for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadStage(stageID As Integer) As ServiceResponse(Of ProcessStageDTO)

    ''' <summary>
    ''' Saves changes to a stage.
    ''' </summary>
    <OperationContract()>
    Function SaveStage(stage As ProcessStageDTO) As ServiceResponse

    ''' <summary>
    ''' Gets the list of stages for a key.
    ''' </summary>
    <OperationContract()>
    Function ListStages(keyID As Integer) As ServiceResponse(Of ProcessStageCollection)

#End Region

  End Interface
End Namespace
