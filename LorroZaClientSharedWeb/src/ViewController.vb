' View configuration endpoints. It returns view-state ids from the view service, reads and writes
' the current user's column finder preferences, and resets or commits the active view state. Two
' of the three column finder fields are stored under preferences of opposite sense, so the UIO and
' preference names disagree.
Imports System.Web.Mvc
Imports LorroZa.Models
Imports LorroZa.Services
Imports LorroZa.Services.Views
Imports LorroZa.Web
Imports LorroZa.Core
Imports LorroZa.Core.Sessions
Imports System.Net
Imports Sydatra.Client.Web
Imports LorroZa.Services.Views.Personal
Imports Sydatra.Services

Public Class ViewController
    Inherits ViewConfigurationController

    Dim _viewService As IViewService = New ViewServiceClient
    Dim _personalViewService As IPersonalViewService = New PersonalViewServiceClient

    <HttpGet()>
    Function GetViewStateIds() As ActionResult
        Dim viewStateIds As ServiceResponse(Of ViewStateIDs)

        viewStateIds = _viewService.GetViewStateIDs

        If viewStateIds.HasError Then RuleViolationManager.Throw(viewStateIds.Error)

        ' The error is raised before Data is serialized.
        Return JsonNet(viewStateIds.Data)
    End Function

    <HttpPost()>
    Public Function SetColumnFinderSettings(ByVal args As ColumnFinderSettingUIO) As ActionResult
        Dim currentUser As LorroZa.Core.Security.User = LorroZa.Core.Security.User.GetCurrentUser

        ' Condense is stored negated as QuerySearchExpandResults, and Include passes through Not
        ' into QuerySearchCategoryExclude; Search is copied unchanged.
        currentUser.Preferences.QuerySearchExpandResults = Not args.Condense
        currentUser.Preferences.QuerySearchColumnMatch = args.Search
        currentUser.Preferences.QuerySearchCategoryExclude = Not args.Include
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpGet()>
    Public Function GetColumnFinderSettings() As ActionResult
        Dim currentUser As LorroZa.Core.Security.User = LorroZa.Core.Security.User.GetCurrentUser
        ' Reads back with the same negations that SetColumnFinderSettings applies.
        Dim settings = New ColumnFinderSettingUIO With {.Condense = Not currentUser.Preferences.QuerySearchExpandResults, .Include = Not currentUser.Preferences.QuerySearchCategoryExclude, .Search = currentUser.Preferences.QuerySearchColumnMatch}

        Return Serialization.JsonNetResult.GetResult(settings)
    End Function

    <HttpPost()>
    Function Reset() As ActionResult
        ' Reset the active view
        Dim viewId As Integer = ActiveViewState.ViewState.View.Id

        ' The id comes from the active view state, so Reset always targets the view that is
        ' currently active.
        _personalViewService.Reset(viewId)

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPost()>
    Function Commit() As ActionResult
        ActiveViewState.Commit()
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    Public Class ColumnFinderSettingUIO

        Public Property Condense As Boolean
        Public Property Include As Integer
        Public Property Search As Integer

    End Class

End Class
