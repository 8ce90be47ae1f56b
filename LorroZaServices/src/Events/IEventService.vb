Imports System.ServiceModel
Imports Sydatra.Services

Namespace Events

  ''' <summary>
  ''' Defines the event service contract.
  ''' </summary>
  <ServiceContract([Namespace]:="http://schemas.vendor.example/v5.3.0/services")>
  Public Interface IEventService

    <OperationContract()>
    Function AddEvent(req As AddEventDTO) As ServiceResponse

    ''' <summary>
    ''' The age limit is given in whole hours.
    ''' </summary>
    <OperationContract()>
    Function ClearEvents(hours As Integer) As ServiceResponse

    ''' <summary>
    ''' Event IDs are Long, unlike the Integer IDs used elsewhere.
    ''' </summary>
    <OperationContract()>
    Function GetEvent(eventID As Long) As ServiceResponse(Of EventDTO)

    ''' <summary>
    ''' Specifies event service errors.
    ''' </summary>
    Enum [Error]
      EventNotFound = 1
    End Enum

  End Interface

End Namespace
