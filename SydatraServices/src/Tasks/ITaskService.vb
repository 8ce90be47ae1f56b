' Declares the WCF task contract for querying a task's status or activity by ID and for sending a
' reply to it, each result wrapped in a ServiceResponse.
Imports System.ServiceModel
Imports Sydatra.Services.Tasks

Namespace Tasks

    <ServiceContract(Namespace:=ServicesNamespace)>
    Public Interface ITaskService

        <OperationContract>
        Function GetTaskStatus(taskID As Guid) As ServiceResponse(Of TaskStatusDTO)

        <OperationContract>
        Function IsTaskActive(taskID As Guid) As ServiceResponse(Of Boolean)

        <OperationContract>
        Function NotifyTask(reply As TaskReplyDTO) As ServiceResponse

        ''' <summary> Error codes for service invocation </summary>
        Enum [Error] As Integer
            ''' <summary>
            ''' Codes start at zero.
            ''' </summary>
            TaskNotFound = 0
            InvalidReply = 1
        End Enum

    End Interface

End Namespace
