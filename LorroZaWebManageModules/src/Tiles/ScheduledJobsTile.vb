' Jobs tile in the Behaviors group; it registers two scripts and sets its own visibility from a
' licensing query to the job service.
Imports LorroZa.Services.Jobs


Namespace Tiles
	Public Class ScheduledJobsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "calendar_clock.png"
			MyBase.Label = "Jobs"
			MyBase.Description = My.Resources.Resources.Module_Jobs_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("jobs", "PDJS.Manage.Jobs.JobsModule")
			MyBase.ModuleScripts.Add("jobs-log", "PDJS.Manage.Jobs.JobsLogModule")
		End Sub

		Public Overrides Sub UpdateState()
			Dim serviceResponse = DirectCast(New JobServiceClient(), IJobService).IsLicensed()

			' The tile is hidden first, so a response with an error leaves it invisible; only an
			' error-free response copies its Data flag into Visible.
			MyBase.Visible = False

			If Not serviceResponse.HasError Then
				MyBase.Visible = serviceResponse.Data
			End If
		End Sub

		#End Region

	End Class
End Namespace
