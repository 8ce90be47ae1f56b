Imports Sydatra.Services

Namespace Events

	Public NotInheritable Class EventServiceClient
		Inherits ServiceClient(Of IEventService)
		Implements IEventService

		Public Function AddEvent(ByVal req As AddEventDTO) As ServiceResponse Implements IEventService.AddEvent
			Return Invoke(
				Function(service) service.AddEvent(
					req:=req
				)
			)
		End Function
		''' <summary>
		''' The hours argument is passed by position, unlike the named arguments elsewhere, so it
		''' binds to the first parameter of IEventService.ClearEvents.
		''' </summary>
		Public Function ClearEvents(ByVal hours As Integer) As ServiceResponse Implements IEventService.ClearEvents
			Return Invoke(
				Function(service) service.ClearEvents(
					hours
				)
			)
		End Function

		''' <summary>
		''' The eventID is a Long to match EventDTO.EventID.
		''' </summary>
		Public Function GetEvent(ByVal eventID As Long) As ServiceResponse(Of EventDTO) Implements IEventService.GetEvent
			Return Invoke(
				Function(service) service.GetEvent(
					eventID:=eventID
				)
			)
		End Function

	End Class

End Namespace
