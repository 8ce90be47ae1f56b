' Service host that answers task queries and replies by looking tasks up through ServiceTask. Its
' operations run under the ServiceOperation aspect, so a thrown ServiceException reaches the
' caller as an error response.
Imports Sydatra.Services
Imports Sydatra.Services.Tasks
Imports Sydatra.Server.Services.My.Resources

Namespace Tasks

  ''' <summary>
  ''' Provides access to the server's Internal tasks
  ''' </summary>
  Friend NotInheritable Class TaskService

    Inherits ServiceHost(Of ITaskService, TaskService)
    Implements ITaskService

#Region " Methods "

    <ServiceOperation>
    Friend Function GetTaskStatus(taskID As Guid) As ServiceResponse(Of TaskStatusDTO) Implements ITaskService.GetTaskStatus
      Dim stask = ServiceTask.GetTask(taskID)
      ' An unknown ID fails with TaskNotFound, tagged under "ID" with the GUID as a string.
      If stask Is Nothing Then Throw New ServiceException(ITaskService.Error.TaskNotFound, TASK_NOT_FOUND).AddTag("ID", taskID)
      Return stask.GetTaskStatus()
    End Function

    <ServiceOperation>
    Friend Function IsTaskActive(taskID As Guid) As ServiceResponse(Of Boolean) Implements ITaskService.IsTaskActive
      Return ServiceTask.IsTaskActive(taskID)
    End Function

    <ServiceOperation>
    Friend Function NotifyTask(reply As TaskReplyDTO) As ServiceResponse Implements ITaskService.NotifyTask
      Dim stask = ServiceTask.GetTask(reply.TaskID)
      If stask Is Nothing Then Throw New ServiceException(ITaskService.Error.TaskNotFound, TASK_NOT_FOUND).AddTag("ID", reply.TaskID)
      ' A reply the task rejects, shown by NotifyTask returning False, fails with InvalidReply and
      ' no tags.
      If Not stask.NotifyTask(reply) Then Throw New ServiceException(ITaskService.Error.InvalidReply, TASK_INVALID_REPLY)
      Return ServiceResponse.OK
    End Function

#End Region

  End Class



End Namespace
