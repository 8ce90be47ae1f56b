Option Strict On
Option Explicit On

Imports System.Net
Imports System.Web.Mvc
Imports Sydatra.Client.Web
Imports Sydatra.Client.Web.Filters
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports LorroZa.Models
Imports LorroZa.Services
Imports LorroZa.Services.Views
Imports LorroZa.Web.Manage.Modules
Imports LorroZa.Web.Shared.Modules

Public Class ViewPublisherController
    Inherits ManageAreaController

#Region " Fields "

    ''' <summary>
    ''' One service client per controller instance, used by every action below.
    ''' </summary>
    Private ReadOnly ViewService As IViewService = _
        New ViewServiceClient

#End Region

#Region " Methods "

    ''' <summary>
    ''' Gets the server data needed to populate the page.
    ''' </summary>
    Function Index() As ActionResult
        ' The view-state id is looked up under the key "ViewPublisher".
        Dim result As Object = New With {.viewStateId = QueryUtility.GetViewStateId( _
            "ViewPublisher")}

        Return JsonNetResult.GetResult(result)
    End Function

    ''' <summary>
    ''' Deletes a view with the specified id.
    ''' </summary>
    ''' <param name="viewId">The id of the view to delete.</param>
    <HttpDelete()> _
    <HandleTransactionless()> _
    Function Delete(ByVal viewId As Integer, ByVal deleteLinked As Boolean) As ActionResult
        ' deleteLinked is passed straight to the service, which decides what else is removed along
        ' with the view.
        Dim response As ServiceResponse = Me.ViewService.DeleteView(viewId, deleteLinked)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

    <HttpPut()> _
    <HandleTransactionless()> _
    Function Duplicate(ByVal viewId As Integer) As ActionResult
        ' CopyView returns the new view id as a nullable integer. If the service gives no id, it
        ' is serialized as null in viewId.
        Dim response As ServiceResponse(Of Integer?) = _
            Me.ViewService.CopyView(viewId)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        Return JsonNetResult.GetResult(New With {.viewId = response.Data})
    End Function

    <HttpPost()> _
    <HandleTransactionless()> _
    Function Reset(ByVal viewIds As List(Of Integer), ByVal userIds As List(Of Integer)) As ActionResult
        ' Missing lists become empty so that each IntegerCollection is built from a list. The
        ' request may then carry empty view or user lists, and the service decides what an empty
        ' list means.
        If viewIds Is Nothing Then viewIds = New List(Of Integer)
        If userIds Is Nothing Then userIds = New List(Of Integer)

        Dim response As ServiceResponse = _
            Me.ViewService.ResetViews(New ViewResetRequest With {.UserIDs = New IntegerCollection(userIds), .ViewIDs = New IntegerCollection(viewIds)})

        If response.HasError Then
            RuleViolationManager.Throw(response.Error)
        End If

        ' A successful reset returns a bare 200 with no body.
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

#End Region

End Class
