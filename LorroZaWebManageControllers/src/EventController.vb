' Returns the full details of one logged event as JSON, read through the event service client
' created in the constructor. A service error is raised from its message text only.
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports LorroZa.Services.Events

Public Class EventController
    Inherits ManageAreaController

    ' To get an event's properties
    <HttpPost()>
    Public Function Properties(ByVal eventID As Long) As ActionResult

        ' The event ID is a Long, and the Data of the service reply is serialised unchanged.
        Dim response = _eventLogService.GetEvent(eventID)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error.Message)
        End If
        Return JsonNetResult.GetResult(response.Data)

    End Function
    '***********************************************************************************************************
    'Variables
    '***********************************************************************************************************
    Private _eventLogService As IEventService

    '***********************************************************************************************************
    'Constructor
    '***********************************************************************************************************
    Public Sub New()
        MyBase.New

        _eventLogService = New EventServiceClient
    End Sub

End Class
