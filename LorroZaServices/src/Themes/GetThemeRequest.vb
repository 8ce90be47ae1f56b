' Defines the request contract for loading a theme by scope and optional ID.
Imports Sydatra
Imports Sydatra.Services
Imports System
Imports System.Runtime.Serialization

Namespace Themes
#Region " GetThemeRequest "

	''' <summary>Stores a request to load a theme.</summary>
	<DataContract(Namespace:="http://schemas.prospects.example/v5.3.0/services")> _
	Public NotInheritable Class GetThemeRequest

#Region " Properties "

		<DataMember> _
		Public Property Scope As ThemeScope

		''' <summary>
		''' ThemeID is nullable, so a request may give only a scope.
		''' </summary>
		<DataMember> _
		Public Property ThemeID As Guid?

#End Region

	End Class

#End Region

End Namespace
