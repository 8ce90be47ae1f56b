' Imports scheduled jobs from the file's jobs section, creating one Job per job element inside a
' single data session. PreImport hands a query over the Job table to PreImportCheck. Import loads
' the job expression map once and passes it to every AddJob call for the schedule summaries. Each
' job is persisted before its file id is registered. Outside console runs, each job is then
' flushed and handed to the job manager.
Imports Sydatra.Data
Imports LorroZa.Core

Namespace Handlers
   Friend NotInheritable Class JobHandler
      Inherits ImportHandler

      Friend Sub New(task As ImportTask)
         MyBase.New(task)
      End Sub
      Friend Overrides Sub PreImport(root As XElement)

         Dim cmd As String = "SELECT * FROM [dbo].[Job]"
         PreImportCheck(cmd, "Found Jobs.")
      End Sub
      Friend Overrides Sub Import(root As XElement)

         Dim elements = root.<jobs>.<job>
         If Not elements.Any() Then Return

         AddInfo("Importing Jobs ...")

         Using New DataSession()
            Dim map = Jobs.JobExpressions.Load()
            For Each element In elements
               AddJob(element, map)
            Next
         End Using
      End Sub
      Private Sub AddJob(e As XElement, map As Jobs.JobExpressions)

         Dim name = GetString(e.<name>)
         Dim desc = GetString(e.<desc>)

         SetAction("Creating Job: {0} ...", name)

         Dim item As New Jobs.Job(name, desc)
         item.RunAs = GetString(e.<runAs>)
         item.NotifyOnError = GetString(e.<onError>)
         item.NotifyOnSuccess = GetString(e.<onSuccess>)
         item.Script = LoadRuleScript(e)

         item.Schedule.Paused = ParseBoolean(e.@paused, False)
         item.Schedule.StartAt = GetDate(e.<startAt>)
         item.Schedule.EndAt = GetDate(e.<endAt>)
         ' Recurrence and Minute are unwrapped with .Value, while the other schedule parts are
         ' assigned as read, so those two elements must be present.
         item.Schedule.Recurrence = GetEnum(Of Services.Jobs.Recurrence)(e.<recur>).Value
         item.Schedule.Year = GetInteger(e.<year>)
         item.Schedule.Month = GetInteger(e.<month>)
         item.Schedule.Day = GetInteger(e.<day>)
         item.Schedule.Hour = GetInteger(e.<hour>)
         item.Schedule.Minute = GetInteger(e.<min>).Value
         item.Schedule.Days = GetEnum(Of Services.Jobs.Weekdays)(e.<days>)
         item.Schedule.Increment = GetInteger(e.<inc>)
         item.Schedule.Expression = GetString(e.<expr>)
         item.Schedule.UpdateSummary(map)

         item.Persist()

         ' Registering after Persist maps the file's job GUID to the id the new job received.
         ' Guid.Parse throws if the id attribute is missing or malformed, and by then the job is
         ' already persisted.
         Dim id = Guid.Parse(e.@id)
         Task.RegisterID(Of Jobs.Job)(id, item.Id)

         If Not Task.IsConsole Then

            'Need to flush to ensure it can be scheduled
            CurrentSession.Flush()

            'Run Job if necessary
            Rules.Jobs.JobManager.ScheduleJob(item)
         End If
      End Sub
      ''' <summary>
      ''' The script element must hold a GUID, otherwise Guid.Parse throws before the job is
      ''' persisted.
      ''' </summary>
      Private Function LoadRuleScript(e As XElement) As Rules.RuleScript

         Dim id = Guid.Parse(GetString(e.<script>))
         Return Task.LoadRuleScript(id, True)
      End Function
   End Class
End Namespace
