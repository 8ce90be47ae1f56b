Imports Sydatra.Core
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core.Events
Imports LorroZa.Services.Events

Namespace Services.Events

  ''' <summary>
  ''' Provides methods for managing events in the system log.
  ''' </summary>
  Friend NotInheritable Class EventService
    Inherits ServiceHost(Of IEventService, EventService)
    Implements IEventService

#Region " Service Methods "

    ''' <summary>
    ''' Adds an event to the system log.
    ''' </summary>
    ''' <param name="src">An <see cref="AddEventDTO"/> object containing the event information.</param>
    ''' <returns>A <see cref="ServiceResponse"/> object.</returns>
    ''' <remarks>
    ''' This method does not require a session context and will succeed even if
    ''' the session has not been properly authenticated.  It is designed to
    ''' capture errors that otherwise would be prevented by the authentication
    ''' filter with no response back to the user other than a generic "denied"
    ''' or "not authenticated" error response.
    ''' </remarks>
    <ServiceOperation>
    Friend Function AddEvent(src As AddEventDTO) As ServiceResponse Implements IEventService.AddEvent

      ' The date is stamped by the server on receipt, and the user name comes from the current
      ' security context, so the caller cannot set either.
      EventLog.AddEvent(New EventLogEntry() With {
        .EventDate = DateTime.Now,
        .Level = src.Level,
        .Category = src.Category,
        .Message = src.Message,
        .Details = src.Details,
        .URL = src.URL,
        .UserAgent = src.UserAgent,
        .UserName = Sydatra.Core.Security.CurrentUser.GetName()
      })
      Return ServiceResponse.OK

    End Function

    ''' <summary>
    ''' Removes events from the system log.
    ''' </summary>
    ''' <param name="hours">The number of hours to keep in the system log.</param>
    ''' <returns>A <see cref="ServiceResponse"/> object.</returns>
    <SessionOperation>
    Friend Function ClearEvents(hours As Integer) As ServiceResponse Implements IEventService.ClearEvents

      EventLog.PurgeEvents(hours)
      Return ServiceResponse.OK

    End Function

    ''' <summary>
    ''' Retrieves a log event from the system log.
    ''' </summary>
    ''' <param name="eventID">The ID of the log event to retrieve.</param>
    ''' <returns>A <see cref="ServiceResponse(Of EventDTO)"/> object.</returns>
    <SessionOperation>
    Friend Function GetEvent(eventID As Long) As ServiceResponse(Of EventDTO) Implements IEventService.GetEvent

      ' Load event entity.
      Dim target = EventLog.GetEvent(eventID)
      ' The event ID is passed for use in the resource message.
      If target Is Nothing Then Throw New ServiceException(EventErr.NotFound, My.Resources.EVENT_NOT_FOUND, eventID)

      ' Populate return object.
      Dim result As New EventDTO
      result.EventID = target.Id
      result.EventDate = target.EventDate
      ' The level is stored as a number and returned as the EventLevel member name; a number with
      ' no matching member comes back as its digits.
      result.Level = CType(target.Level, EventLevel).ToString
      result.Category = target.Category
      result.Message = target.Message
      result.Details = target.Details
      result.URL = target.URL
      result.UserAgent = target.UserAgent
      result.UserName = target.UserName

      ' Return result.
      Return New ServiceResponse(Of EventDTO)(result)

    End Function

#End Region

  End Class

End Namespace
