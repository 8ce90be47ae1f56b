' Services
Imports System.Runtime.Serialization

Namespace Framework

	''' <summary>
	''' Name sets the contract name to LoginTheme instead of the class name.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", Name:="LoginTheme")>
	Public NotInheritable Class LoginThemeDTO

		''' <summary>
		''' The colors and the image are plain strings, and nothing here checks their format.
		''' </summary>
		<DataMember()>
		Public Property BackgroundColor As String

		<DataMember()>
		Public Property BackgroundImage As String

		<DataMember()>
		Public Property TextColor As String

	End Class

End Namespace
