' Shared base for the hub view controllers. Before each action it reads the "viewStateId" value
' and the paging and sorting info from the request. Its properties then load the view and the view
' state from that ID on first use within a controller instance. Derived actions read these
' properties, so they depend on OnActionExecuting having run first.
Imports System.Web.Mvc
Imports LorroZa.Web.Shared.Modules
Imports LorroZa.Web.Hub.Modules
Imports LorroZa.Core.Queries
Imports LorroZa.Models
Imports LorroZa.Models.Views
Imports LorroZa.Client.Shared

Public Class ViewControllerBase
    Inherits HubAreaController

    Private _pageAndSort As PageAndSortInfo = Nothing
    Private _activeView As LorroZa.Core.Queries.View = Nothing
    Private _activeViewState As ViewStateModel = Nothing
    Private _activeViewStateId As ViewStateId = Nothing

    Public ReadOnly Property ActiveView As LorroZa.Core.Queries.View
        Get
            ' If() with two arguments keeps a view that is already loaded, so GetView runs once
            ' per instance unless it returns Nothing.
            _activeView = If(_activeView, ActiveViewStateId.GetView)
            Return _activeView
        End Get
    End Property

    Public ReadOnly Property ActiveViewState As ViewStateModel
        Get
            ' The loaded view state is wrapped in a new ViewStateModel only on first access, so
            ' every use within one request shares the same model.
            _activeViewState = If(_activeViewState, New ViewStateModel(ActiveViewStateId.GetViewState))
            Return _activeViewState
        End Get
    End Property

    Public ReadOnly Property ActiveViewStateId As ViewStateId
        Get
            Return _activeViewStateId
        End Get
    End Property

    Public ReadOnly Property PageAndSort As PageAndSortInfo
        Get
            Return _pageAndSort
        End Get
    End Property

    Protected Overrides Sub OnActionExecuting(ByVal filterContext As System.Web.Mvc.ActionExecutingContext)
        MyBase.OnActionExecuting(filterContext)

        ' When the request carries no viewStateId, the ID stays Nothing.
        If (filterContext.Controller.ValueProvider.GetValue("viewStateId")) IsNot Nothing Then _
            _activeViewStateId = New ViewStateId(filterContext.Controller.ValueProvider.GetValue("viewStateId").AttemptedValue)

        ' Paging and sorting are bound from the same value provider on every action, including
        ' actions that do not use them.
        _pageAndSort = PageAndSortInfoModelBinder.Bind(filterContext.Controller.ValueProvider, Nothing)
    End Sub

    ''' <summary>
    ''' JSON of the data as JsonNet writes it, but with dates in the older Microsoft form
    ''' ("\/Date(ms)\/") that the framework's own JSON results give.
    ''' </summary>
    Protected Function JsonNetWithLegacyFormatting(data As Object) As ActionResult
        Dim settings As New Newtonsoft.Json.JsonSerializerSettings With {.DateFormatHandling = Newtonsoft.Json.DateFormatHandling.MicrosoftDateFormat}
        Return Content(Newtonsoft.Json.JsonConvert.SerializeObject(data, settings), "application/json")
    End Function
End Class
