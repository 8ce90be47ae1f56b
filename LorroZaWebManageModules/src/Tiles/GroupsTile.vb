' Groups tile in the Users and Groups group; it sets icon, label and resource description and
' registers one client script.
Namespace Tiles
	Public Class GroupsTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "users_relation.png"
			MyBase.Label = "Groups"
			MyBase.Description = My.Resources.Resources.Module_Groups_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("groups", "PDJS.Manage.Security.Groups.GroupsModule")
		End Sub

		#End Region


	End Class
End Namespace
