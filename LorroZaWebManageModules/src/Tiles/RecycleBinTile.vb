Namespace Tiles
	''' <summary>
	''' Listed last in the "Entities" group.
	''' </summary>
	Public Class RecycleBinTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "garbage_half_full.png"
			MyBase.Label = "Recycle Bin"
			' Description comes from the project resources, while Icon and Label are fixed strings
			' here.
			MyBase.Description = My.Resources.Resources.Module_RecycleBin_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			' The first argument is the route that GetScriptDictionary uses as its key, so
			' changing it changes the lookup.
			MyBase.ModuleScripts.Add("recycle-bin", "PDJS.Manage.RecycleBin.RecycleBinModule")
		End Sub

		#End Region

	End Class
End Namespace
