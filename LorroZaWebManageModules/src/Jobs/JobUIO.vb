' Holds the view-side shape of a job and its schedule. A job carries identity, run-as and
' notification settings, the script it runs, run times, status and audit fields. The schedule
' holds a recurrence kind and optional date parts, weekdays, an increment and an expression.
Imports LorroZa.Services.Jobs
Imports LorroZa.Web.UI.FeatureSets

Namespace Jobs

    Public Class JobScheduleUIO

        Public Property Paused As Boolean
        Public Property StartAt As Date?
        Public Property EndAt As Date?
        Public Property Summary As String

        Public Property Recurrence As Recurrence
        Public Property Year As Integer?
        Public Property Month As Integer?
        Public Property Day As Integer?
        Public Property Hour As Integer?
        ''' <summary>
        ''' Unlike Year through Hour, Minute is not nullable, so when it is unset it reads as 0
        ''' rather than Nothing.
        ''' </summary>
        Public Property Minute As Integer
        Public Property Days As Weekdays?
        Public Property Increment As Integer?
        Public Property Expression As String

    End Class

    Public Class JobUIO

        Public Property Id As Guid
        Public Property Name As String
        Public Property Description As String
        Public Property RunAs As String
        Public Property RunAsDefault As String
        Public Property Message As String
        Public Property NotifyOnError As String
        Public Property NotifyOnSuccess As String


        Public Property ScriptId As Guid?
        Public Property ScriptName As String

        Public Property LastRunAt As Date?
        Public Property NextRunAt As Date?
        Public Property Status As JobStatus
        ''' <summary>
        ''' Initialized to an empty schedule, so Schedule is not Nothing on a freshly constructed
        ''' job.
        ''' </summary>
        Public Property Schedule As New JobScheduleUIO

        Public Property CreatedBy As String
        Public Property CreatedDate As Date
        Public Property ChangedBy As String
        Public Property ChangedDate As Date?

    End Class

End Namespace
