' Defines the Active Directory tile: its icon, label and resource description, one registered
' client script, and a load condition tied to the environment's authentication mode.
Imports Sydatra.Client.Environment

Namespace Tiles
	Public Class ActiveDirectoryTile
		Inherits ModuleTile

		#Region " Base Class "

		Protected Overrides Sub Initialize()
			MyBase.Icon = "arrows_circle.png"
			MyBase.Label = "Active Directory"
			MyBase.Description = My.Resources.Resources.Module_ActiveDirectory_Description
		End Sub

		Protected Overrides Sub RegisterScripts()
			MyBase.ModuleScripts.Add("active-directory", "PDJS.Manage.ActiveDirectory.ActiveDirectoryModule")
		End Sub

		''' <summary>
		''' Returns True only when ClientEnvironment reports the ActiveDirectory or the
		''' ActiveDirectoryForms authentication mode; any other mode keeps this tile from loading.
		''' </summary>
		Public Overrides Function MeetsLoadConditions() As Boolean
			Return (ClientEnvironment.AuthenticationMode = ClientEnvironment.AuthenticationModes.ActiveDirectory Or ClientEnvironment.AuthenticationMode = ClientEnvironment.AuthenticationModes.ActiveDirectoryForms)
		End Function

		#End Region

		#Region " Constructors "

		#End Region

	End Class
End Namespace
