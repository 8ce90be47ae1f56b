Imports Sydatra.Data
Imports Sydatra.Data.Entities
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Jobs

Namespace Jobs

  ''' <summary>
  ''' One run of a job, with its outcome (table Job_Event). A run starts as a success; alerts make
  ''' it Alerted and Fail makes it Failed.
  ''' </summary>
  Public Class JobEvent
    Inherits PersistableBase(Of JobEvent, Guid)

    Private Const SETTING_RUN_AS As String = "jobs.default.run.as"

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The run is made as runAs, else as the job's Run As user, else as the default of the
    ''' system setting jobs.default.run.as.
    ''' </summary>
    Public Sub New(job As Job, initiatedBy As String, Optional runAs As String = Nothing)
      Me.Job = job
      Me.InitiatedBy = initiatedBy
      If String.IsNullOrWhiteSpace(runAs) Then runAs = job.RunAs
      If String.IsNullOrWhiteSpace(runAs) Then runAs = SystemSetting.GetStringValue(SETTING_RUN_AS)
      Me.RunAs = runAs
      Me.DateStarted = Date.Now
      Me.Status = JobEventStatus.Success
    End Sub

#Region " Properties "

    Public Overridable Property Job As Job

    Public Overridable Property InitiatedBy As String

    Public Overridable Property RunAs As String

    Public Overridable ReadOnly Property ExecutedAs As String
      Get
        Return Me.RunAs
      End Get
    End Property

    Public Overridable Property DateStarted As Date

    Public Overridable Property DateCompleted As Date?

    Public Overridable Property Status As JobEventStatus

    Public Overridable Property Message As String

    Public Overridable Property Details As String

    Public Overridable Property NotificationDetails As String

    ''' <summary>
    ''' The rules' alerts, one a line.
    ''' </summary>
    Public Overridable Property Alerts As String

    ''' <summary>
    ''' The rules' errors, one a line.
    ''' </summary>
    Public Overridable Property Errors As String

    Public Overridable ReadOnly Property Failed As Boolean
      Get
        Return Me.Status = JobEventStatus.Failure
      End Get
    End Property

#End Region

#Region " Methods "

    Public Overridable Sub Fail(ex As Exception)
      Me.Fail(ex.Message, ex.ToString())
    End Sub

    Public Overridable Sub Fail(message As String, details As String)
      Me.Status = JobEventStatus.Failure
      Me.Message = message
      Me.Details = details
    End Sub

    Public Overridable Sub SetAlerts(alerts As IEnumerable(Of String))
      Me.Alerts = String.Join(vbCrLf, alerts)
      If Me.Status = JobEventStatus.Success Then Me.Status = JobEventStatus.Warning
    End Sub

    Public Overridable Sub SetErrors(errors As IEnumerable(Of String))
      Me.Errors = String.Join(vbCrLf, errors)
    End Sub

#End Region

  End Class

End Namespace
