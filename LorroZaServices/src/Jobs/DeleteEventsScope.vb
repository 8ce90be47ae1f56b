Imports System
Namespace Jobs
  ''' <summary>
  ''' Enumerates the lower bound of events to be included in searches as a way to limit the scope of the search.
  ''' </summary>
  Public Enum DeleteEventsScope

    ''' <summary>
    ''' Indicates all events through the beginning of time are included in the search.
    ''' </summary>
    AllTime

    ''' <summary>
    ''' Indicates only events older than one hour are included in the search.
    ''' </summary>
    OlderThanOneHour

    ''' <summary>
    ''' Indicates only events older than one day are included in the search.
    ''' </summary>
    OlderThanOneDay

    ''' <summary>
    ''' Indicates only events older than one week are included in the search.
    ''' </summary>
    OlderThanOneWeek

    ''' <summary>
    ''' Indicates only events older than one month are included in the search.
    ''' </summary>
    OlderThanOneMonth

    ''' <summary>
    ''' Indicates only events older than one year are included in the search.
    ''' </summary>
    OlderThanOneYear

  End Enum

End Namespace
