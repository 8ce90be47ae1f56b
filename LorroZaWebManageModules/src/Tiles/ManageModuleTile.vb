' Tile whose only override lets it load just for users who hold the Administrators or System
' Administrators role; EnsureList places it in no group.
Imports LorroZa.Client.Shared


Namespace Tiles

	Public Class ManageModuleTile
		Inherits ModuleTile

		#Region " Base Class "

		Public Overrides Function MeetsLoadConditions() As Boolean
			Return (ClientEnvironment.User.Roles.Contains("Administrators") OrElse ClientEnvironment.User.Roles.Contains("System Administrators"))
		End Function

		#End Region

	End Class
End Namespace
