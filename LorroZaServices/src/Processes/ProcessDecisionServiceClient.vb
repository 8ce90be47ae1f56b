' Client-side proxy for the decision service. Each method captures its argument in a lambda and
' hands it to the inherited Invoke, which runs it against an IProcessDecisionService and returns
' that call's response. Because the class also implements the interface, callers can use it
' wherever the service contract is expected.
Imports System.ServiceModel
Imports Sydatra
Imports Sydatra.Services
Imports Sydatra.Services.Collections

Imports LorroZa.Services.Rules

Namespace Processes

   Public NotInheritable Class ProcessDecisionServiceClient

      Inherits ServiceClient(Of IProcessDecisionService)
      Implements IProcessDecisionService

#Region " IProcessDecisions Members "

      Function LoadDecision(decID As Integer) As ServiceResponse(Of ProcessDecisionDTO) Implements IProcessDecisionService.LoadDecision
         Return MyBase.Invoke(Of ServiceResponse(Of ProcessDecisionDTO))(Function(service) service.LoadDecision(decID))
      End Function

      ''' <summary>
      ''' Returns the non-generic ServiceResponse, so a save brings no payload back.
      ''' </summary>
      Function SaveDecision(dec As ProcessDecisionDTO) As ServiceResponse Implements IProcessDecisionService.SaveDecision
         Return MyBase.Invoke(Of ServiceResponse)(Function(service) service.SaveDecision(dec))
      End Function

      ''' <summary>
      ''' Decisions are listed per stage, not per process.
      ''' </summary>
      Function ListDecisions(stageID As Integer) As ServiceResponse(Of ProcessDecisionCollection) Implements IProcessDecisionService.ListDecisions
         Return MyBase.Invoke(Of ServiceResponse(Of ProcessDecisionCollection))(Function(service) service.ListDecisions(stageID))
      End Function

      Function ExecuteDecision(req As ExecuteDecisionRequest) As ServiceResponse(Of ScriptResponse) Implements IProcessDecisionService.ExecuteDecision
         Return MyBase.Invoke(Of ServiceResponse(Of ScriptResponse))(Function(service) service.ExecuteDecision(req))
      End Function

#End Region

   End Class

End Namespace
