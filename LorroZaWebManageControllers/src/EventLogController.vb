' Serves the event log screens. The database event list gets its view state ID and can be cleared.
' The application's file log can be located as an app-relative URL or streamed as a download,
' using the path LogConfigurator reports.
Imports System.Net
Imports System.Web.Mvc
Imports Sydatra.Client.Web.Serialization
Imports Sydatra.Logging
Imports LorroZa.Models
Imports LorroZa.Services.Events
Imports System.IO

Public Class EventLogController
    Inherits ManageAreaController

    ' returns the viewstateID for the events list page
    <HttpGet()>
    Public Function Index() As ActionResult
        Return JsonNetResult.GetResult(New With {Key .viewStateId = QueryUtility.GetViewStateId("EventLog")})
    End Function

    ' clear point for database log- not application log
    <HttpDelete()>
    Public Function Clear(ByVal hours As Integer) As ActionResult

        Dim result As ActionResult = Nothing
        ' hours is handed straight to ClearEvents, and the service decides which events are
        ' removed.
        Dim response = _eventLogService.ClearEvents(hours)

        If response.HasError Then
            RuleViolationManager.Throw(response.Error.Message)
        Else
            result = New HttpStatusCodeResult(HttpStatusCode.OK)
        End If
        Return result

    End Function

    <HttpGet()>
    Public Function GetApplicationLogUrl() As ActionResult
        Return JsonNet(New With {Key .url = MapPathReverse(LogConfigurator.GetLogFilePath)})
    End Function

    <HttpGet()>
    Public Function DownloadApplicationLog() As ActionResult

        Dim logFileName As String = LogConfigurator.GetLogFilePath()

        ' FileShare.ReadWrite lets the logger keep writing to the file while it is read, and the
        ' FileStreamResult built below disposes the stream once it has been sent.
        Dim fs As FileStream = System.IO.File.Open(logFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

        Return File(fs, "text/plain", System.IO.Path.GetFileName(logFileName))
    End Function

    Public Function MapPathReverse(path As String) As String
        ' Removes the application root from the path and turns backslashes into slashes. For
        ' example, with root C:\site\ the path C:\site\Logs\app.log gives ~/Logs/app.log, while a
        ' log outside the root keeps its full path after ~/.
        Return String.Format("~/{0}", path.Replace(Request.PhysicalApplicationPath, String.Empty)).Replace("\", "/")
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
