' Theme and branding data: an applied theme's CSS and dark flag, plus named branding colors.
Namespace Themes

	Public Class AppliedThemeUIO

		Public Property Id As Guid
		Public Property Css As String
		Public Property EditorTheme As String
		Public Property IsDark As Boolean

	End Class

	Public Class BrandingUIO

		''' <summary>
		''' Nothing until assigned; keys use the default case-sensitive string comparison.
		''' </summary>
		Public Property Colors As BrandingColorCollectionUIO

	End Class

	Public Class BrandingColorCollectionUIO : Inherits Dictionary(Of String, BrandingColorUIO)
	End Class

End Namespace
