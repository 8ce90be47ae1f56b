Imports System.Web.Mvc
Imports Sydatra.Client.Web
Imports Sydatra.Services.Tasks
Imports LorroZa.Web
Imports System.Net

Public Class TaskController
    Inherits SharedAreaController

    Dim _taskService As ITaskService = New TaskServiceClient

    ''' <summary>
    ''' Status answers GET requests only, and passes the task's Guid straight to the task service.
    ''' </summary>
    <HttpGet()>
    Function Status(ByVal id As Guid) As ActionResult
        Dim result = _taskService.GetTaskStatus(id)

        ' A reported service error goes to RuleViolationManager.Throw before any response is
        ' built.
        If result.HasError Then RuleViolationManager.Throw(result.Error)

        Return Serialization.JsonNetResult.GetResult(result.Data)
    End Function

    ''' <summary>
    ''' Notify answers POST requests only, and forwards the posted reply to the task service as it
    ''' is.
    ''' </summary>
    <HttpPost()>
    Function Notify(ByVal reply As TaskReplyDTO) As ActionResult
        Dim result = _taskService.NotifyTask(reply)

        If result.HasError Then RuleViolationManager.Throw(result.Error)

        ' On success the response is a bare 200 with no body.
        Return New HttpStatusCodeResult(HttpStatusCode.OK)
    End Function

End Class
