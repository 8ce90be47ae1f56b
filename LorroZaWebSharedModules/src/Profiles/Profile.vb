' Builds a per-request user profile for the web layer from the current user's identity, recent
' entities and views, theme settings and mapped preferences. Profile.Instance creates one Profile
' on first use in a request and keeps it in HttpContext.Items, so later reads in that request
' share the same object. Constructing a Profile first builds ProfileIdentity, ProfileRecent and
' ProfileThemes through property initializers, then loads preferences. Each part reads
' CurrentEnvironment or calls a service, and every service error checked here is raised through
' RuleViolationManager.
Imports AutoMapper
Imports Sydatra.Services
Imports LorroZa.Services.Personalization
Imports LorroZa.Web.Shared.Modules.Framework
Imports LorroZa.Web.Shared.Modules.Personalization

Namespace Profiles

	Public NotInheritable Class RecentItem

		Public Property Id() As String
		Public Property Name() As String
		Public Property Description() As String

	End Class

	Public NotInheritable Class RecentItemCollection
		Inherits List(Of RecentItem)

	End Class

	''' <summary>
	''' Copies the framework's recent entities and recent views into its own lists in the
	''' framework's order, keeping only Id, Name and Description.
	''' </summary>
	Public Class ProfileRecent

		Public Property Entities As RecentItemCollection = New RecentItemCollection
		Public Property Views As RecentItemCollection = New RecentItemCollection

		Public Sub New()

			Dim framework As FrameworkUIO = CurrentEnvironment.Instance.Framework

			framework.RecentEntities.ForEach(Sub(item)
												 Me.Entities.Add(New RecentItem With {.Description = item.Description,
																					  .Id = item.Id,
																					  .Name = item.Name})
											 End Sub)

			framework.RecentViews.ForEach(Sub(item)
											  Me.Views.Add(New RecentItem With {.Description = item.Description,
																				.Id = item.Id,
																				.Name = item.Name})
										  End Sub)

		End Sub

	End Class

	''' <summary>
	''' Snapshot of the current framework user's id, names and admin flag, taken once at
	''' construction; later changes to that user do not show here.
	''' </summary>
	Public Class ProfileIdentity

		Public Property Id() As Integer
		Public Property AccountName() As String
		Public Property DisplayName() As String
		Public Property IsAdmin() As Boolean

		Public Sub New()
			Load()
		End Sub

		Private Sub Load()
			With CurrentEnvironment.Instance.Framework.CurrentUser
				Me.Id = .Id
				Me.AccountName = .AccountName
				Me.DisplayName = .DisplayName
				Me.IsAdmin = .IsAdmin
			End With
		End Sub

	End Class

	''' <summary>
	''' Holds theme ids and editors from the theme service settings, plus the dark flag and the CSS
	''' class that follows from it for the hub and manage themes; construction makes three service
	''' calls.
	''' </summary>
	Public Class ProfileThemes

		Private Const THEME_CLASS_DARK As String = "-veldemex-theme-dark"
		Private Const THEME_CLASS_LIGHT As String = "-veldemex-theme-light"

		Public Property Canvas() As System.Nullable(Of Guid)

		Public Property Hub() As System.Nullable(Of Guid)
		Public Property HubClass() As String
		Public Property HubIsDark() As Boolean
		Public Property HubEditor() As String

		Public Property Manage() As System.Nullable(Of Guid)
		Public Property ManageClass() As String
		Public Property ManageIsDark() As Boolean
		Public Property ManageEditor() As String

		Public Property [Default]() As System.Nullable(Of Guid)
		Public Property DefaultEditor() As String

		Public Sub New()
			Load()
		End Sub

		''' <summary>
		''' The settings call is checked for errors. The two theme lookups below are checked the same way
		''' and rely on Hub and Manage already being set here.
		''' </summary>
		Private Sub Load()
			Dim serviceResponse As ServiceResponse(Of Services.Themes.ThemeSettingsDTO) = New Services.Themes.ThemeServiceClient().GetSettings()

			If serviceResponse.HasError Then RuleViolationManager.Throw(serviceResponse.Error)

			With serviceResponse.Data
				Me.Canvas = .CanvasThemeID
				Me.Hub = .HubThemeID
				Me.HubEditor = .HubThemeEditor
				Me.Manage = .ManageThemeID
				Me.ManageEditor = .ManageThemeEditor
				Me.Default = .DefaultThemeID
				Me.DefaultEditor = .DefaultThemeEditor
			End With

			GetHubThemeInformation()
			GetManageThemeInformation()
		End Sub

		Private Sub GetHubThemeInformation()
			Dim serviceResponse As ServiceResponse(Of Services.Themes.ThemeDTO) = New Services.Themes.ThemeServiceClient().GetTheme(New Services.Themes.GetThemeRequest With {.ThemeID = Me.Hub})

			If serviceResponse.HasError Then RuleViolationManager.Throw(serviceResponse.Error)

			Me.HubIsDark = serviceResponse.Data.IsDark
			' Example: a hub theme with IsDark True gives HubIsDark True and HubClass equal to the
			' dark class constant, and False gives the light one.
			Me.HubClass = If(serviceResponse.Data.IsDark, THEME_CLASS_DARK, THEME_CLASS_LIGHT)
		End Sub

		Private Sub GetManageThemeInformation()
			Dim serviceResponse As ServiceResponse(Of Services.Themes.ThemeDTO) = New Services.Themes.ThemeServiceClient().GetTheme(New Services.Themes.GetThemeRequest With {.ThemeID = Me.Manage})

			If serviceResponse.HasError Then RuleViolationManager.Throw(serviceResponse.Error)

			Me.ManageIsDark = serviceResponse.Data.IsDark
			Me.ManageClass = If(serviceResponse.Data.IsDark, THEME_CLASS_DARK, THEME_CLASS_LIGHT)
		End Sub

	End Class

	Public Class Profile

		''' <summary>
		''' Field initializers run before the constructor body in VB, so this client is set by the
		''' time Load uses it.
		''' </summary>
		Private _personalizatonService As IPersonalizationService = New PersonalizationServiceClient

		''' <summary>
		''' The first read in a request builds a Profile, running every service call in its
		''' construction, and stores it under this key; later reads in the same request return that
		''' object, and a new request starts over. Needs a current HttpContext.
		''' </summary>
		Public Shared ReadOnly Property Instance() As Profile
			Get
				EnsureInstance()
				Return CType(System.Web.HttpContext.Current.Items("VeldemexProfile"), Profile)
			End Get
		End Property

		''' <summary>
		''' Identity, Recent and Themes are built by these initializers before the constructor's
		''' Load runs, so their loads happen before preferences are fetched.
		''' </summary>
		Public Property Identity() As ProfileIdentity = New ProfileIdentity
		Public Property Preferences() As PreferencesUIO
		Public Property Recent() As ProfileRecent = New ProfileRecent
		Public Property Themes() As ProfileThemes = New ProfileThemes

		Public Sub New()
			Load()
		End Sub

		Private Sub Load()
			Dim serviceResponse As ServiceResponse(Of PreferencesDTO) =
					_personalizatonService.LoadPreferences(Client.Shared.ClientEnvironment.User.ID)

			If serviceResponse.HasError Then
				RuleViolationManager.Throw(serviceResponse.Error)
			End If

			' AutoMapper's static Mapper turns the preferences DTO into the UI object, which needs
			' a registered map from PreferencesDTO to PreferencesUIO.
			Preferences = Mapper.Map(Of PreferencesUIO)(serviceResponse.Data)
		End Sub

		Private Shared Sub EnsureInstance()
			If Not System.Web.HttpContext.Current.Items.Contains("VeldemexProfile") Then
				System.Web.HttpContext.Current.Items("VeldemexProfile") = New Profile
			End If
		End Sub

	End Class

End Namespace
