' Hub endpoints that query, export and manage the active view state, with no license query. Query
' and QueryAdHoc run the view with the request's paging and sorting and return JSON with legacy
' Microsoft date formatting, while GetConfiguration uses plain JsonNet. Save, Reset and Undo act
' on the view state directly. Delete and Categorize go through ViewModel instead.
Imports System.Web.Mvc
Imports System.Net
Imports System.IO
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Models
Imports LorroZa.Models.Views
Imports LorroZa.Services
Imports LorroZa.Services.Views.Personal
Imports LorroZa.Services.Views.Shared
Imports Sydatra.Services
Imports LorroZa.Client.Shared

<IgnoreLicenseCheck>
Public Class ViewController
    Inherits ViewControllerBase

    Private _personalViewService As IPersonalViewService

    Public Sub New()
        MyBase.New()

        _personalViewService = New PersonalViewServiceClient
    End Sub

    <HttpPost>
    Public Function Query(Optional contextualFilters As List(Of ContextFilterModel) = Nothing) As ActionResult
        Return JsonNetWithLegacyFormatting(ActiveViewState.ExecuteQuery(PageAndSort, contextualFilters).ToDictionary)
    End Function

    <HttpPost>
    Public Function QueryAdHoc(Optional query As AdHocQuery = Nothing) As ActionResult
        Return JsonNetWithLegacyFormatting(ActiveViewState.ExecuteAdHocQuery(PageAndSort, query).ToDictionary)
    End Function

    <HttpGet>
    Public Function GetConfiguration() As ActionResult
        Return JsonNet(ActiveViewState.GetConfiguration)
    End Function

    ''' <summary>
    ''' An omitted format or title arrives as False or Nothing and is passed to Export unchanged.
    ''' </summary>
    Public Function Export(ByVal contextualFilters As List(Of ContextFilterModel), Optional format As Boolean = Nothing, Optional title As String = Nothing) As ActionResult
        Dim output As ActionResult = Nothing

        Try
            ' Slashes, backslashes and colons in the current time become underscores so the stamp fits
            ' a file name, e.g. "12:30:05" gives "12_30_05".
            output = File(ActiveViewState.Export(contextualFilters, format, title), "application/vnd.ms-excel", $"Export_{Now.ToString.Replace("/", "_").Replace("\", "_").Replace(":", "_")}.xlsx")
        Catch ex As Exception
            ' Any export failure reaches RuleViolationManager.Throw with its message only, so the
            ' original exception type and stack are dropped.
            RuleViolationManager.Throw(ex.Message)
        End Try

        Return output
    End Function

    <HttpPost>
    Public Function Save() As ActionResult
        ActiveViewState.Commit()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost>
    Public Function Reset() As ActionResult
        ' Reset reverts the underlying view state to its source, whereas Undo calls Revert on the
        ' wrapping model.
        ActiveViewState.ViewState.RevertToSource()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost>
    Public Function Undo() As ActionResult
        ActiveViewState.Revert()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost>
    Public Function Delete(ByVal id As Integer, Optional unlink As Boolean = Nothing) As ActionResult
        ' ViewModel.Delete receives the inverse of unlink, so an omitted unlink (False) passes
        ' True.
        ViewModel.Delete(id, Not (unlink))
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost>
    Public Function Categorize(ByVal viewIds As List(Of Integer), ByVal category As String) As ActionResult
        ViewModel.Categorize(viewIds, category)
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

End Class
