Imports System
Namespace Jobs
  ''' <summary>
  ''' Enumerates the possible activity status for a job.
  ''' </summary>
  Public Enum JobStatus

    ''' <summary>
    ''' Indicates the job is not running.
    ''' </summary>
    Idle

    ''' <summary>
    ''' Indicates the job is currently running.
    ''' </summary>
    Running

    ''' <summary>
    ''' Indicates the last completed run was a success.
    ''' </summary>
    Success

    ''' <summary>
    ''' Indicates the last completed run ended with warnings.
    ''' </summary>
    Warning

    ''' <summary>
    ''' Indicates the last completed run failed.
    ''' </summary>
    Failure

    ' Other names that the callers use.
    Ready = Idle
    OK = Idle
    Working = Running
    Completed = Success
    Attention = Warning
    Failed = Failure

  End Enum

End Namespace
