Imports System
Namespace Jobs
  ''' <summary>
  ''' Enumerates the possible preset schedules.
  ''' </summary>
  Public Enum Recurrence

    ''' <summary>
    ''' Indicates the schedule runs only once on a given day.
    ''' </summary>
    Once

    ''' <summary>
    ''' Indicates the schedule runs each year on the given day and month.
    ''' </summary>
    Yearly

    ''' <summary>
    ''' Indicates the schedule runs each month on the given day.
    ''' </summary>
    Monthly

    ''' <summary>
    ''' Indicates the schedule runs each week on the given day of the week.
    ''' </summary>
    Weekly

    ''' <summary>
    ''' Indicates the schedule runs every day at the given time.
    ''' </summary>
    Daily

    ''' <summary>
    ''' Indicates the schedule runs every hour at the given time of the hour.
    ''' </summary>
    Hourly

    ''' <summary>
    ''' Indicates the schedule runs at an hour interval within the day specified by a custom expression.
    ''' </summary>
    Custom

    ''' <summary>
    ''' Indicates the schedule only runs on demand.
    ''' </summary>
    OnDemand

  End Enum

End Namespace
