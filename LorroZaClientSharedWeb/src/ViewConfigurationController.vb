Imports LorroZa.Models.Views
Imports System.Web.Mvc
Imports LorroZa.Models
Imports LorroZa.Core.Queries

''' <summary>
''' This is the base for view-configuration controllers. OnActionExecuting captures viewStateId and
''' the paging and sorting values before each action. ActiveViewState is then built lazily, once per
''' controller instance, from whichever id is available.
''' </summary>
Public Class ViewConfigurationController : Inherits SharedAreaController

    Private _activeViewStateId As ViewStateId = Nothing
    Private _activeViewState As ViewStateModel = Nothing
    Private _activeView As View = Nothing
    Private _pageAndSort As PageAndSortInfo

    Protected ReadOnly Property ActiveView As View
        Get
            ' The View is loaded on first read and cached. It depends on the id that
            ' OnActionExecuting set.
            _activeView = If(_activeView, ActiveViewStateId.GetView())
            Return _activeView
        End Get
    End Property

    Protected ReadOnly Property ActiveViewState As ViewStateModel
        Get
            EnsureViewState()
            Return _activeViewState
        End Get
    End Property

    Protected ReadOnly Property ActiveViewStateId As ViewStateId
        Get
            Return _activeViewStateId
        End Get
    End Property

    Protected ReadOnly Property PageAndSort As PageAndSortInfo
        Get
            Return _pageAndSort
        End Get
    End Property

    Protected ReadOnly Property ViewStateId As String
        Get
            ' This reads only the query string. OnActionExecuting uses the value provider instead,
            ' which also covers form and route values.
            Return ControllerContext.HttpContext.Request.QueryString("ViewStateId")
        End Get
    End Property

#Region " OnActionExecuting "

    Protected Overrides Sub OnActionExecuting(filterContext As ActionExecutingContext)
        MyBase.OnActionExecuting(filterContext)
        ' Because the lookup goes through the controller's value provider, a viewStateId sent in a
        ' POST body is found as well.
        Dim pair As ValueProviderResult = filterContext.Controller.ValueProvider.GetValue("viewStateId")

        ' Without a viewStateId param, ActiveViewState gets created based on the query string param.
        If Not pair Is Nothing Then _activeViewStateId = New ViewStateId(pair.AttemptedValue)

        ' Handles paging and sort parameters.
        _pageAndSort = PageAndSortInfoModelBinder.Bind(filterContext.Controller.ValueProvider, Nothing)
    End Sub

#End Region

#Region " Methods "

    Private Sub EnsureViewState()
        ' The view state is built once; later reads of ActiveViewState reuse it.
        If _activeViewState Is Nothing Then

            ' No view state id, so fall back to the query string.
            If ActiveViewStateId Is Nothing Then
                ' With no captured id, a ViewStateId is built from the query-string value and its
                ' view state is loaded.
                _activeViewState = New ViewStateModel(New ViewStateId(ViewStateId).GetViewState)

            Else
                ' With a captured id, the model is built directly from that id.
                _activeViewState = New ViewStateModel(ActiveViewStateId)

            End If

        End If
    End Sub

#End Region

End Class
