' Serializable theme settings exchanged with the client, split into nested UI and login sections
' whose colours and background image are held as plain strings.
Imports System.Runtime.Serialization
Imports Sydatra.Services

Namespace Framework

	<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
	Public NotInheritable Class ThemeDTO

		<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
		Public NotInheritable Class UIThemeDTO

			<DataMember>
			Public Property BackgroundColor As String

			<DataMember>
			Public Property TextColor As String

		End Class

		<DataContract(Namespace:="http://schemas.garvira.com/v5.3.0/services")>
		Public NotInheritable Class LoginThemeDTO

			<DataMember>
			Public Property BackgroundColor As String

			<DataMember>
			Public Property BackgroundImage As String

			<DataMember>
			Public Property TextColor As String

		End Class

		''' <summary>
		''' Both sections start as empty instances when a ThemeDTO is built with New, so callers can
		''' set their values without a null check.
		''' </summary>
		<DataMember>
		Public Property UI As UIThemeDTO = New UIThemeDTO

		<DataMember>
		Public Property Login As LoginThemeDTO = New LoginThemeDTO

	End Class

End Namespace
