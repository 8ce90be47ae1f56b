' Hub endpoints that load, check and store column filters on the active view state, with no
' license query. Each filter action builds a FilterUtil from the filter's ID and the underlying
' view state. Save and AddInline follow the same steps: they validate, add the converted model to
' ColumnFilters and save. filter.id and model.Id name the same member, because Visual Basic
' ignores case.
Imports System.Web.Mvc
Imports System.Net
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Hub.Modules
Imports LorroZa.Models
Imports LorroZa.Models.View.Filters
Imports LorroZa.Models.Views
Imports Filter = LorroZa.Models.View.Filters.Filter

<IgnoreLicenseCheck>
Public Class ViewFilterController
    Inherits ViewControllerBase

    <HttpPost>
    Public Function Load(ByVal filter As Filter) As ActionResult
        Dim util As New FilterUtil(filter.id, ActiveViewState.ViewState)
        ' Fill is given the posted filter, and that same object is then returned as JSON.
        util.Fill(filter)

        Return JsonNet(filter)
    End Function

    <HttpPost>
    Public Function Save(ByVal filter As Filter) As ActionResult
        Dim util As New FilterUtil(filter.id, ActiveViewState.ViewState)
        util.Validate(filter)
        ActiveViewState.ColumnFilters.Add(util.ToModel(filter))
        ActiveViewState.Save()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost>
    Public Function Validate(ByVal filter As Filter) As ActionResult
        Dim util As New FilterUtil(filter.id, ActiveViewState.ViewState)
        ' Validate only runs the utility's check and answers 200 OK when it returns; nothing is
        ' added or saved.
        util.Validate(filter)
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost>
    Public Function AddInline(ByVal model As Filter) As ActionResult
        Dim util As New FilterUtil(model.Id, ActiveViewState.ViewState)
        util.Validate(model)
        ActiveViewState.ColumnFilters.Add(util.ToModel(model))
        ActiveViewState.Save()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpDelete()>
    Public Function RemoveInline(ByVal columnId As String) As ActionResult
        ' Inline filters are removed by column ID, and ClearInline drops them all; both save
        ' straight away.
        ActiveViewState.ColumnFilters.Remove(columnId)
        ActiveViewState.Save()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpDelete()>
    Public Function ClearInline() As ActionResult
        ActiveViewState.ColumnFilters.Clear()
        ActiveViewState.Save()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    ''' <summary>
    ''' depth has no default here, so a request must supply it for binding to succeed.
    ''' </summary>
    <HttpGet>
    Public Function SearchDesign(ByVal term As String, ByVal depth As Integer) As ActionResult
        Dim args As New FindViewComponentsArgs With {
           .depth = depth, .term = term, .info = PageAndSort
        }

        Return Json(ActiveViewState.Finder.FindDesignFilters(args).ToDictionary, JsonRequestBehavior.AllowGet)
    End Function

    <HttpGet>
    Public Function SearchBounds(ByVal term As String, ByVal depth As Integer, ByVal info As PageAndSortInfo) As ActionResult
        Dim args As New FindViewComponentsArgs With {
          .depth = depth, .term = term, .info = PageAndSort
        }

        Return Json(ActiveViewState.Finder.FindBoundsFilters(args).ToDictionary, JsonRequestBehavior.AllowGet)
    End Function

End Class
