' Users tile, first in the Users and Groups group, with icon, label, resource description and one
' registered client script.
Namespace Tiles
	Public Class UsersTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize
			MyBase.Icon = "users.png"
			MyBase.Label = "Users"
			MyBase.Description = My.Resources.Resources.Module_Users_Description
		End Sub

		Protected Overrides Sub RegisterScripts
			MyBase.ModuleScripts.Add("users", "PDJS.Manage.Security.Users.UsersModule")
		End Sub

		#End Region

	End Class
End Namespace
