Imports System.Web.Mvc
Imports Sydatra.Services
Imports AutoMapper
Imports LorroZa.Web.Hub.Modules.Search
Imports LorroZa.Services.Search

Public Class SearchController
    Inherits HubAreaController

    ''' <summary>
    ''' Every search asks the service for 25 results per page, while page defaults to 0.
    ''' </summary>
    Const PageSize As Integer = 25
    Private _searchService As ISearchService = New SearchServiceClient

    ''' <summary>
    ''' Index and Query run the same search: Index renders the results view, and Query returns the
    ''' same SearchResultsUIO as JSON.
    ''' </summary>
    Function Index(term As String, Optional page As Integer = 0, Optional filter As Integer? = Nothing) As ActionResult
        Dim results = ExecuteSearch(term, page, filter)
        Return View("~/Views/Search/Index.vbhtml", results)
    End Function

    Function Query(term As String, Optional page As Integer = 0, Optional filter As Integer? = Nothing) As ActionResult
        Dim results = ExecuteSearch(term, page, filter)
        Return JsonNet(results)
    End Function

    ''' <summary>
    ''' filterId stays Nothing when the caller gives no filter. A service error is raised before
    ''' mapping, so a SearchResultsUIO is returned only for a successful response.
    ''' </summary>
    Private Function ExecuteSearch(searchTerm As String, pageIndex As Integer, filterId As Integer?) As SearchResultsUIO
        Dim response = _searchService.Search(New SearchRequest With
        {
            .Keyword = searchTerm,
            .PageSize = PageSize,
            .PageIndex = pageIndex,
            .FilterID = filterId
        })

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return Mapper.Map(Of SearchResultsUIO)(response.Data)
    End Function

End Class
