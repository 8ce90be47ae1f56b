' Exposes identity search to the client. Find returns the view-state id for identity search, and
' Query passes the term to the identity service and returns the results mapped to
' IdentityResultsUIO as JSON. A service error is handed to RuleViolationManager.Throw instead of
' being returned.
Imports System.Web.Mvc
Imports AutoMapper
Imports Sydatra.Client.Web
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports LorroZa.Models
Imports LorroZa.Services
Imports LorroZa.Services.Security
Imports LorroZa.Web
Imports LorroZa.Web.Shared.Modules.Security

Public Class IdentityController
    Inherits SharedAreaController

    <HttpGet()> _
    Public Function Find() As ActionResult
        Return JsonNetResult.GetResult(New With {.viewStateId = QueryUtility.GetViewStateId("IdentitySearch")})
    End Function

    <HttpGet()> _
    Public Function Query(ByVal term As String) As ActionResult
        Dim queryResponse As ServiceResponse(Of IdentityResults) = DirectCast(New IdentityServiceClient(), IIdentityService).Query(term)

        If queryResponse.HasError Then RuleViolationManager.Throw(queryResponse.Error)

        Return JsonNetResult.GetResult(Mapper.Map(Of IdentityResultsUIO)(queryResponse.Data))
    End Function

End Class
