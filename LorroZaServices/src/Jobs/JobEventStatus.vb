Imports System
Namespace Jobs
  ''' <summary>
  ''' Enumerates the possible run completion status types for a job event.
  ''' </summary>
  Public Enum JobEventStatus

    ''' <summary>
    ''' Indicates the job completed successfully.
    ''' </summary>
    Success

    ''' <summary>
    ''' Indicates the job completed with warnings.
    ''' </summary>
    Warning

    ''' <summary>
    ''' Indicates the job failed.
    ''' </summary>
    Failure

    ' Other names that the callers use.
    Alerted = Warning
    Failed = Failure

  End Enum

End Namespace
