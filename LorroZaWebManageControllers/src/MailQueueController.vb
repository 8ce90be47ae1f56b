Imports System.Net
Imports System.Web.Mvc
Imports System.Web.Routing
Imports Sydatra.Client.Tasks
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Services.CrossCutting
Imports LorroZa.Models
Imports LorroZa.Services.Notifications
Imports LorroZa.Core

''' <summary>
''' Endpoints for the outgoing mail queue. Delete and retry answer with a bare 200. Only the
''' settings test starts a task.
''' </summary>
Public Class MailQueueController : Inherits ManageAreaController

    ''' <summary>
    ''' Each controller instance builds its own MailServiceClient here, and every action below calls
    ''' the mail service through this one field.
    ''' </summary>
    Private _mailService As IMailService = New MailServiceClient()

    ''' <summary>
    ''' Index has no verb attribute, so MVC accepts any HTTP verb for it, and it returns only the
    ''' view-state ID for "MailQueue" as JSON.
    ''' </summary>
    Function Index() As ActionResult

        Dim result = New With {
            .viewStateId = QueryUtility.GetViewStateId("MailQueue")
        }

        Return JsonNetResult.GetResult(result)
    End Function

    <HttpDelete>
    Function Delete(id As Guid) As ActionResult

        Dim result = _mailService.DeleteMailRequest(id)
        ' RuleViolationManager.Throw raises the service error, so the 200 below is reached only
        ' when the delete succeeded.
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK)
    End Function

    <HttpDelete>
    Function DeleteAll() As ActionResult

        ' The whole queue is cleared in one call, with no IDs and no confirmation step.
        Dim result = _mailService.DeleteAllMailRequests()
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK)
    End Function

    <HttpPost>
    Function Retry(id As Guid) As ActionResult

        Dim result = _mailService.RetryMailRequest(id)
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK)
    End Function

    <HttpPost>
    Function RetryAll() As ActionResult

        ' No IDs are passed, so the service alone decides which queued requests are retried.
        Dim result = _mailService.RetryAllMailRequests()
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        Return New HttpStatusCodeResult(System.Net.HttpStatusCode.OK)
    End Function

    <HttpPost>
    Function TestMailSettings(sendTo As String) As ActionResult
        ' The test send runs as a task. The response carries its ID so the client can follow the
        ' result.
        Dim result As Sydatra.Services.ServiceResponse(Of Sydatra.Services.Tasks.TaskDTO) = _mailService.TestSettings(sendTo)

        ' A failed start is raised here, so result.Data is read only when the service returned no
        ' error.
        If result.HasError Then
            RuleViolationManager.Throw(result.Error)
        End If

        ' The client gets only the task ID, wrapped in TaskStart, and not the test's outcome.
        Return JsonNet(New TaskStart(result.Data.TaskID))
    End Function
End Class
