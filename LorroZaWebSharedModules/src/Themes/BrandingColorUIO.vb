Namespace Themes

	''' <summary>
	''' One branding color field, mapped by name from the service's BrandingColorDTO. Id is the
	''' key in BrandingColorCollectionUIO; Value holds the color.
	''' </summary>
	Public Class BrandingColorUIO

		Public Property Id As String
		Public Property Category As String
		Public Property Name As String
		Public Property Description As String
		Public Property Value As String

	End Class

End Namespace
