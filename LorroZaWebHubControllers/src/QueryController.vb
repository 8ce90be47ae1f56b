Imports System.Web.Mvc
Imports Sydatra.Services
Imports AutoMapper
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services.Queries

''' <summary>
''' Every action in this controller skips the license check.
''' </summary>
<IgnoreLicenseCheck>
Public Class QueryController
    Inherits HubAreaController

    Private _queryService As IQueryService = New QueryServiceClient

    <HttpGet>
    Function FindAnchor(request As FindAnchorPathsRequest) As ActionResult
        Dim responseData = _queryService.FindAnchorPaths(request)
        If responseData.HasError Then RuleViolationManager.Throw(responseData.Error)
        Return JsonNetResult.GetResult(responseData.Data)
    End Function

<HttpGet>
Function FindColumn(request As FindColumnsRequest) As ActionResult
Dim responseData = _queryService.FindColumns(request)
If responseData.HasError Then RuleViolationManager.Throw(responseData.Error)
Return JsonNetResult.GetResult(responseData.Data)
End Function

<HttpGet>
Function FindColumnsDialog() As ActionResult
        ' The maximum ancestor depth is wrapped in an anonymous object, so the JSON carries it as
        ' a single maxDepth property.
        Dim maxDepth = _queryService.GetMaxAncestorDepth().Data

Return JsonNetResult.GetResult(New With {maxDepth})
End Function

    <HttpGet>
    Function FindFilterableColumn(request As FindColumnsRequest) As ActionResult
        Dim responseData = _queryService.FindFilterableColumns(request)
        If responseData.HasError Then RuleViolationManager.Throw(responseData.Error)
        Return JsonNetResult.GetResult(responseData.Data)
    End Function
End Class
