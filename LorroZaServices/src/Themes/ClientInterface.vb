' Defines the data contracts exchanged with a theme service, together with a client that forwards
' every theme operation to that service. ThemeDTO holds a color collection keyed by color ID and a
' list of swatches, and ThemeCollection carries lists of themes. ThemeColorDTO builds CSS
' custom-property text from its ID and Value. ThemeServiceClient keeps no state of its own; each
' method hands a lambda to the base Invoke, which supplies the IThemeService instance and produces
' the ServiceResponse.
Imports System.Runtime.Serialization

Imports Sydatra.Services
Imports Sydatra.Services.Collections
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks

Namespace Themes
	''' <summary>
	''' Each scope pairs a theme ID with an editor string. The Hub, Manage and Canvas IDs are
	''' nullable, but DefaultThemeID is not, so only the three scoped IDs can be absent.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ThemeSettingsDTO
		<DataMember>
		Public Property HubThemeID As Guid?

		<DataMember>
		Public Property HubThemeEditor As String

		<DataMember>
		Public Property ManageThemeID As Guid?

		<DataMember>
		Public Property ManageThemeEditor As String

		<DataMember>
		Public Property CanvasThemeID As Guid?

		<DataMember>
		Public Property CanvasThemeEditor As String

		<DataMember>
		Public Property DefaultThemeID As Guid

		<DataMember>
		Public Property DefaultThemeEditor As String
	End Class

	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ThemeColorDTO
		<DataMember>
		Public Property ID As String

		<DataMember>
		Public Property Name As String

		<DataMember>
		Public Property Category As String

		<DataMember>
		Public Property [Group] As String

		<DataMember>
		Public Property Description As String

		<DataMember>
		Public Property AllowTheme As Boolean

		<DataMember>
		Public Property AllowTransparent As Boolean

		<DataMember>
		Public Property IsAssignable As Boolean

		<DataMember>
		Public Property IsCustom As Boolean

		<DataMember>
		Public Property IsRequired As Boolean

		<DataMember>
		Public Property Value As String

		<DataMember>
		Public Property HSL As HSLColorDTO

		''' <summary>
		''' Joins Group, Category and Name with single spaces and skips null or blank parts. For
		''' example, Group "Header", Category Nothing and Name "Text" give "Header Text", and all
		''' three blank give an empty string.
		''' </summary>
		Public ReadOnly Property UniqueName As String
			Get
				Return String.Join(" ", {Me.Group, Me.Category, Me.Name}.Where(Function(v) Not String.IsNullOrWhiteSpace(v)))
			End Get
		End Property

		''' <summary>
		''' Prefixes the ID with two dashes to make a CSS custom-property name. With ID "accent" and
		''' Value "#fff", VarID is "--accent", VarDef is "--accent: #fff;" and VarRef is
		''' "var(--accent)".
		''' </summary>
		Public ReadOnly Property VarID As String
			Get
				Return $"--{Me.ID}"
			End Get
		End Property

		Public ReadOnly Property VarDef As String
			Get
				Return $"{Me.VarID}: {Me.VarValue};"
			End Get
		End Property

		Public ReadOnly Property VarRef As String
			Get
				Return $"var({Me.VarID})"
			End Get
		End Property

		''' <summary>
		''' VarDef depends on this property, so it never emits an empty declaration. A blank Value
		''' turns "--accent" into "--accent: inherit;".
		''' </summary>
		Public ReadOnly Property VarValue As String
			Get
				If String.IsNullOrWhiteSpace(Me.Value) Then
					Return "inherit"
				Else
					Return Me.Value
				End If
			End Get
		End Property
	End Class

	''' <summary>
	''' Colors are keyed by their ID and serialized as Item entries, each holding a Key and a Color
	''' element.
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Item", KeyName:="Key", ValueName:="Color")>
	Public NotInheritable Class ThemeColorCollection
		Inherits Dictionary(Of String, ThemeColorDTO)

		Public Sub New()
			' Keys are compared ordinally without regard to case, so "Accent" and "accent" refer
			' to the same entry.
			MyBase.New(StringComparer.OrdinalIgnoreCase)
		End Sub

		''' <summary>
		''' Assigns through the indexer, so a second color with the same ID replaces the first
		''' instead of throwing as Dictionary.Add would. A color whose ID is Nothing is rejected by
		''' the dictionary with ArgumentNullException.
		''' </summary>
		Public Overloads Sub Add(color As ThemeColorDTO)
			MyBase.Item(color.ID) = color
		End Sub
	End Class

	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ThemeImportRequest
		<DataMember>
		Public Property FilePath As String

		<DataMember>
		Public Property ThemeName As String

		<DataMember>
		Public Property Overwrite As Boolean
	End Class

	''' <summary>
	''' Each method captures its arguments in a closure and leaves channel handling and response
	''' wrapping to the base Invoke. A new operation must be added both here and on IThemeService.
	''' </summary>
	Public NotInheritable Class ThemeServiceClient
		Inherits Sydatra.Services.ServiceClient(Of IThemeService)
		Implements IThemeService

		Public Function AddTheme(theme As ThemeDTO) As ServiceResponse(Of Guid?) Implements IThemeService.AddTheme
			Return MyBase.Invoke(Function(service) service.AddTheme(theme))
		End Function

		Public Function CopyTheme(themeID As Guid, name As String) As ServiceResponse(Of Guid?) Implements IThemeService.CopyTheme
			Return MyBase.Invoke(Function(service) service.CopyTheme(themeID, name))
		End Function

		Public Function DeleteTheme(themeID As Guid) As ServiceResponse Implements IThemeService.DeleteTheme
			Return MyBase.Invoke(Function(service) service.DeleteTheme(themeID))
		End Function

		Public Function LoadTheme(themeID As Guid) As ServiceResponse(Of ThemeDTO) Implements IThemeService.LoadTheme
			Return MyBase.Invoke(Function(service) service.LoadTheme(themeID))
		End Function

		Public Function SaveTheme(theme As ThemeDTO) As ServiceResponse Implements IThemeService.SaveTheme
			Return MyBase.Invoke(Function(service) service.SaveTheme(theme))
		End Function

		Public Function SetEnabled(themeID As Guid, enabled As Boolean) As ServiceResponse Implements IThemeService.SetEnabled
			Return MyBase.Invoke(Function(service) service.SetEnabled(themeID, enabled))
		End Function

		Public Function ExportTheme(themeID As Guid) As ServiceResponse(Of ExportResponse) Implements IThemeService.ExportTheme
			Return MyBase.Invoke(Function(service) service.ExportTheme(themeID))
		End Function

		Public Function ImportTheme(req As ThemeImportRequest) As ServiceResponse(Of TaskDTO) Implements IThemeService.ImportTheme
			Return MyBase.Invoke(Function(service) service.ImportTheme(req))
		End Function

		Public Function ResetColors(themeID As Guid) As ServiceResponse Implements IThemeService.ResetColors
			Return MyBase.Invoke(Function(service) service.ResetColors(themeID))
		End Function

		Public Function UpdateColors(themeID As Guid, text As String) As ServiceResponse(Of TaskDTO) Implements IThemeService.UpdateColors
			Return MyBase.Invoke(Function(service) service.UpdateColors(themeID, text))
		End Function

		Public Function GetColors() As ServiceResponse(Of ThemeColorCollection) Implements IThemeService.GetColors
			Return MyBase.Invoke(Function(service) service.GetColors())
		End Function

		Public Function GetColorValues(themeID As Guid) As ServiceResponse(Of String) Implements IThemeService.GetColorValues
			Return MyBase.Invoke(Function(service) service.GetColorValues(themeID))
		End Function

		Public Function ListThemes(enabledOnly As Boolean) As ServiceResponse(Of ThemeCollection) Implements IThemeService.ListThemes
			Return MyBase.Invoke(Function(service) service.ListThemes(enabledOnly))
		End Function

		Public Function GetSettings() As ServiceResponse(Of ThemeSettingsDTO) Implements IThemeService.GetSettings
			Return MyBase.Invoke(Function(service) service.GetSettings())
		End Function

		Public Function GetTheme(req As GetThemeRequest) As ServiceResponse(Of ThemeDTO) Implements IThemeService.GetTheme
			Return MyBase.Invoke(Function(service) service.GetTheme(req))
		End Function

		Public Function SetTheme(scope As ThemeScope, themeID As Guid?) As ServiceResponse Implements IThemeService.SetTheme
			Return MyBase.Invoke(Function(service) service.SetTheme(scope, themeID))
		End Function
	End Class

	''' <summary>
	''' ID is nullable, so a theme can be represented before it has an identifier.
	''' </summary>
	<DataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services")>
	Public NotInheritable Class ThemeDTO
		<DataMember>
		Public Property ID As Guid?

		<DataMember>
		Public Property Name As String

		<DataMember>
		Public Property Description As String

		<DataMember>
		Public Property EditorTheme As String

		<DataMember>
		Public Property IsBuiltIn As Boolean

		<DataMember>
		Public Property IsDefault As Boolean

		<DataMember>
		Public Property IsEnabled As Boolean

		<DataMember>
		Public Property IsDark As Boolean

		<DataMember>
		Public Property IsExtended As Boolean

		''' <summary>
		''' These initializers run only for instances created with New. DataContractSerializer does
		''' not run constructors or initializers, so a deserialized ThemeDTO gets Colors and
		''' Swatches only from the payload.
		''' </summary>
		<DataMember>
		Public Property Colors As ThemeColorCollection = New ThemeColorCollection

		<DataMember>
		Public Property Swatches As New StringCollection
	End Class

	''' <summary>
	''' Themes are serialized in list order, each as a Theme element.
	''' </summary>
	<CollectionDataContract(Namespace:="http://schemas.vendor.example/v5.3.0/services", ItemName:="Theme")>
	Public NotInheritable Class ThemeCollection
		Inherits List(Of ThemeDTO)
	End Class
End Namespace
