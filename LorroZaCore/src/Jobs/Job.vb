Imports NHibernate
Imports Sydatra.Data
Imports Sydatra.Data.Entities

Namespace Jobs

  ''' <summary>
  ''' A scheduled job: a rule script run as a user on a schedule, with the mail notifications of its
  ''' runs (table Job). The scheduler (LorroZa.Core.Rules.Jobs.JobManager) registers it by GetKey.
  ''' </summary>
  Public Class Job
    Inherits AuditInfoBase(Of Job, Guid)

    Protected Sub New()
    End Sub

    Public Sub New(name As String, desc As String)
      Me.Name = name
      Me.Description = desc
      Me.Schedule = New JobSchedule()
      Me.Status = LorroZa.Services.Jobs.JobStatus.Idle
    End Sub

#Region " Properties "

    Public Overridable Property Name As String

    Public Overridable Property Description As String

    ''' <summary>
    ''' The user the rules run as; blank takes the system setting jobs.default.run.as.
    ''' </summary>
    Public Overridable Property RunAs As String

    ''' <summary>
    ''' The user or group mailed when a run fails.
    ''' </summary>
    Public Overridable Property NotifyOnError As String

    ''' <summary>
    ''' The user or group mailed when a run succeeds.
    ''' </summary>
    Public Overridable Property NotifyOnSuccess As String

    Public Overridable Property LastRunAt As Date?

    Public Overridable Property NextRunAt As Date?

    Public Overridable Property Status As LorroZa.Services.Jobs.JobStatus

    Public Overridable Property Message As String

    Public Overridable Property Schedule As JobSchedule

    ''' <summary>
    ''' The stored reference of Script.
    ''' </summary>
    Protected Overridable Property ScriptID As Guid?

    Public Overridable Property Script As Rules.RuleScript
      Get
        If Not Me.ScriptID.HasValue Then Return Nothing
        Return Rules.RuleScript.Load(Me.ScriptID.Value)
      End Get
      Set(value As Rules.RuleScript)
        Me.ScriptID = If(value Is Nothing, CType(Nothing, Guid?), value.Id)
      End Set
    End Property

    ''' <summary>
    ''' Only a job that is not paused and not run on demand alone has a trigger.
    ''' </summary>
    Public Overridable ReadOnly Property Enabled As Boolean
      Get
        Return Not Me.Schedule.Paused AndAlso Me.Schedule.Recurrence <> LorroZa.Services.Jobs.Recurrence.OnDemand
      End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' The scheduler's name for the job and its trigger: the job's id.
    ''' </summary>
    Public Overridable Function GetKey() As String
      Return Me.Id.ToString("D")
    End Function

    Public Overridable Sub SetStatus(status As LorroZa.Services.Jobs.JobStatus, Optional message As String = Nothing)
      Me.Status = status
      Me.Message = message
    End Sub

    Public Overridable Sub Warn(message As String)
      Me.SetStatus(LorroZa.Services.Jobs.JobStatus.Warning, message)
    End Sub

    Public Shared Function List() As IList(Of Job)
      Return GetQuery("Job.List").List(Of Job)()
    End Function

#End Region

  End Class

End Namespace
