' Outcomes a job reports: running, success, warnings or exception.
Namespace Jobs
Public Enum JobStatus
    Running
    Success
    Warnings
    Exception
  End Enum

End Namespace
