' Reports tile in the Views and Reports group, setting icon, label and resource description and
' registering one client script.
Namespace Tiles
	Public Class ReportsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "document_text.png"
			MyBase.Label = "Reports"
			MyBase.Description = My.Resources.Resources.Module_Reports_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("reports", "PDJS.Manage.Reports.ReportsModule")
		End Sub

		#End Region

	End Class
End Namespace
