Imports System
Imports System.ServiceModel
Imports Sydatra.Services
Imports LorroZa.Services.Rules
Namespace Processes

  <ServiceContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IProcessDecisionService

    ''' <summary>
    ''' The members are unnumbered, so InvalidCustomID is 0, the default of the type, and
    ''' ScriptExecuteFailed ends at 12. StageNotFound is 5 here but 4 in IProcessStageService's
    ''' Error.
    ''' </summary>
    Enum [Error]
      InvalidCustomID
      InvalidName
      InvalidDescription
      DecisionNotFound
      ExpressionNotFound
      StageNotFound
      StatusNotFound
      EntityNotFound
      InvalidDecision
      PermissionDenied
      ProcessNotAssigned
      ScriptCompileFailed
      ScriptExecuteFailed
    End Enum

    ''' <summary>
    ''' Loads a decision for editing.
    ''' </summary>
    <OperationContract()>
    Function LoadDecision(decID As Integer) As ServiceResponse(Of ProcessDecisionDTO)

    ''' <summary>
    ''' Saves changes to a decision.
    ''' </summary>
    <OperationContract()>
    Function SaveDecision(dec As ProcessDecisionDTO) As ServiceResponse

    ''' <summary>
    ''' Gets a list of decisions associated with a stage.
    ''' </summary>
    <OperationContract()>
    Function ListDecisions(stageID As Integer) As ServiceResponse(Of ProcessDecisionCollection)

    ''' <summary>
    ''' Executes a decision on an entity.
    ''' </summary>
    <OperationContract()>
    Function ExecuteDecision(req As ExecuteDecisionRequest) As ServiceResponse(Of ScriptResponse)

  End Interface
End Namespace
