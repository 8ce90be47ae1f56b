' Declares the scheduled jobs log tile with its own route and script. Its Description is
' deliberately set to an empty string.
Namespace Tiles
    Public Class ScheduledJobsHistoryTile
        Inherits ModuleTile

        Protected Overrides Sub Initialize()
            Icon = "calendar_clock.png"

            Label = "Scheduled Jobs - Log"

            Description = String.Empty
        End Sub

        Protected Overrides Sub RegisterScripts()
            ModuleScripts.Add("scheduled-jobs-log", "PD.Manage.Modules.JobsLogModule", Nothing)
        End Sub
    End Class
End Namespace
