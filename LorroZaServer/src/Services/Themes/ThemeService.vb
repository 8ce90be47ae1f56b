' Handles theme management for the service host: creating, copying, renaming, deleting, enabling,
' importing and exporting themes, and reading their colors and the current selection. Operations
' that take a theme id resolve it through LoadThemeX, which throws a ThemeNotFound service error
' rather than returning Nothing. Validation and name-uniqueness checks run before a theme is
' changed. Import and color-update work goes to task classes, and the caller gets a TaskDTO back.
' Failures reach the caller as a ServiceException carrying an error code and a localized message.
Imports System.IO
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core
Imports LorroZa.Core.Security
Imports Sydatra.Services.Contracts
Imports Sydatra.Services.Tasks
Imports LorroZa.Core.Themes
Imports LorroZa.Services.Themes

Namespace Services.Themes
	''' <summary>
	''' Every operation here is marked SessionOperation except UpdateColors, which is marked
	''' ServiceOperation.
	''' </summary>
	Friend NotInheritable Class ThemeService
		Inherits ServiceHost(Of IThemeService, ThemeService)
		Implements IThemeService

#Region "Public Methods"

	<SessionOperation>
	Friend Function AddTheme(src As ThemeDTO) As ServiceResponse(Of Guid?) Implements IThemeService.AddTheme
		' Validation runs first, so a malformed DTO is rejected before the name lookup.
		ThemeValidator.Validate(src)

		' A duplicate name fails with CreateFailed before any Theme is constructed.
		If Theme.Exists(src.Name) Then Throw New ServiceException(ServiceErrorCode.CreateFailed, My.Resources.THEME_NAME_NOT_UNIQUE)

		Dim newTheme As New Theme(src.Name, src.Description)
		newTheme.EditorTheme = src.EditorTheme
		newTheme.SetState(src.IsDefault, src.IsEnabled)
		newTheme.IsDark = src.IsDark
		newTheme.IsExtended = src.IsExtended

		' Colors are applied before Persist, and the Id returned is read only after persisting.
		newTheme.SaveColors(src)
		newTheme.Persist()

		Return New ServiceResponse(Of Guid?)(newTheme.Id)
	End Function

	<SessionOperation>
	Friend Function CopyTheme(themeID As Guid, name As String) As ServiceResponse(Of Guid?) Implements IThemeService.CopyTheme
		' The name returned by ValidateName replaces the argument, so the uniqueness check and the
		' copy both use the validated value.
		name = ThemeValidator.ValidateName(name)

		If Theme.Exists(name) Then Throw New ServiceException(ServiceErrorCode.CreateFailed, My.Resources.THEME_NAME_NOT_UNIQUE)

		' The source theme must exist, or LoadThemeX throws ThemeNotFound before anything is
		' copied.
		Dim copiedTheme = Theme.Copy(LoadThemeX(themeID), name)
		Return New ServiceResponse(Of Guid?)(copiedTheme.Id)
	End Function

	<SessionOperation>
	Friend Function DeleteTheme(themeID As Guid) As ServiceResponse Implements IThemeService.DeleteTheme
		Dim targetTheme = LoadThemeX(themeID)

		' The default theme is protected: it must stop being the default before it can be deleted.
		If targetTheme.IsDefault Then Throw New ServiceException(ServiceErrorCode.CannotDeleteDefault, My.Resources.THEME_CANNOT_DELETE_DEFAULT)

		targetTheme.Delete()
		Return ServiceResponse.OK
	End Function

	<SessionOperation>
	Friend Function LoadTheme(themeID As Guid) As ServiceResponse(Of ThemeDTO) Implements IThemeService.LoadTheme
		' These flags differ from GetTheme, which passes (True, True, False), so the two calls can
		' build different DTOs for the same theme.
		Return New ServiceResponse(Of ThemeDTO)(LoadThemeX(themeID).ToThemeDTO(True, False, False))
	End Function

	<SessionOperation>
	Friend Function SaveTheme(src As ThemeDTO) As ServiceResponse Implements IThemeService.SaveTheme
		Dim themeID = src.ID
		' src.ID is nullable and .Value throws if it is empty. Loading before validating means an
		' unknown id reports ThemeNotFound even when the DTO is also invalid.
		Dim targetTheme = LoadThemeX(themeID.Value)

		ThemeValidator.Validate(src)

		' The comparison ignores case, so renaming "Dark" to "dark" skips the uniqueness check.
		' Any other new name must not already exist.
		If Not String.Equals(src.Name, targetTheme.Name, StringComparison.OrdinalIgnoreCase) Then
			If Theme.Exists(src.Name) Then Throw New ServiceException(ServiceErrorCode.CreateFailed, My.Resources.THEME_NAME_NOT_UNIQUE)
			targetTheme.Name = src.Name
		End If

		targetTheme.Description = src.Description
		targetTheme.EditorTheme = src.EditorTheme
		targetTheme.IsDark = src.IsDark
		targetTheme.IsExtended = src.IsExtended
		targetTheme.SaveColors(src)
		' The state is set after colors and the other properties, which matches the order AddTheme
		' uses.
		targetTheme.SetState(src.IsDefault, src.IsEnabled)

		Return ServiceResponse.OK
	End Function

	<SessionOperation>
	Friend Function SetEnabled(themeID As Guid, enabled As Boolean) As ServiceResponse Implements IThemeService.SetEnabled
		Dim targetTheme = LoadThemeX(themeID)

		' Only disabling is blocked for the default theme. Enabling it, or toggling any other
		' theme, is allowed.
		If targetTheme.IsDefault AndAlso Not enabled Then Throw New ServiceException(ServiceErrorCode.CannotModifyDefaultState, My.Resources.THEME_CANNOT_BE_DISABLED)

		targetTheme.IsEnabled = enabled

		Return ServiceResponse.OK
	End Function

#End Region

#Region "Import & Export"

	<SessionOperation>
	Friend Function ExportTheme(themeID As Guid) As ServiceResponse(Of ExportResponse) Implements IThemeService.ExportTheme
		Dim export = ThemeExporter.Export(LoadThemeX(themeID))
		Return New ServiceResponse(Of ExportResponse)(export)
	End Function

	<SessionOperation>
	Friend Function ImportTheme(req As ThemeImportRequest) As ServiceResponse(Of TaskDTO) Implements IThemeService.ImportTheme
		Dim extension = Path.GetExtension(req.FilePath)
		' GetExtension keeps the dot, and this comparison is ordinal and case-sensitive, so
		' "x.THEME" is rejected.
		If String.Equals(extension, ".theme") = False Then
			Throw New ServiceException(ServiceErrorCode.InvalidThemeImport, My.Resources.THEME_IMPORT_INVALID_EXTENSION)
		End If

		Dim themeID As Guid? = Nothing
		' The lookup is by name. A match either fails with ThemeImportConflict or, when Overwrite
		' is set, passes its id to the task. With no match, themeID stays Nothing.
		Dim existing = Theme.Load(req.ThemeName)

		If Not existing Is Nothing Then
			If req.Overwrite = False Then Throw New ServiceException(ServiceErrorCode.ThemeImportConflict, My.Resources.THEME_IMPORT_NAME_NOT_UNIQUE)
			themeID = existing.Id
		End If

		Dim task = ImportThemeTask.Run(req, themeID)

		Return New ServiceResponse(Of TaskDTO)(task)
	End Function

#End Region

#Region "Custom Colors"

	<SessionOperation>
	Friend Function ResetColors(themeID As Guid) As ServiceResponse Implements IThemeService.ResetColors
		LoadThemeX(themeID).RestoreColors()
		Return ServiceResponse.OK
	End Function

	<ServiceOperation>
	Friend Function UpdateColors(themeID As Guid, text As String) As ServiceResponse(Of TaskDTO) Implements IThemeService.UpdateColors
		Dim task = UpdateColorsTask.Run(themeID, text)
		Return New ServiceResponse(Of TaskDTO)(task)
	End Function

#End Region

#Region "Object Fetching"

	<SessionOperation>
	Friend Function GetColors() As ServiceResponse(Of ThemeColorCollection) Implements IThemeService.GetColors
		' Colors are appended in the order custom, branding, system and theme, with Nothing passed
		' to each conversion.
		Dim colors = New ThemeColorCollection()

		For Each color In ThemeColors.GetCustomColors().Values
			colors.Add(color.ToThemeColorDTO(Nothing))
		Next

		For Each color In ThemeColors.GetBrandingColors().Values
			colors.Add(color.ToThemeColorDTO(Nothing))
		Next

		For Each color In ThemeColors.GetSystemColors().Values
			colors.Add(color.ToThemeColorDTO(Nothing))
		Next

		For Each color In ThemeColors.GetThemeColors().Values
			colors.Add(color.ToThemeColorDTO(Nothing))
		Next

		Return New ServiceResponse(Of ThemeColorCollection)(colors)
	End Function

	<SessionOperation>
	Friend Function GetColorValues(themeID As Guid) As ServiceResponse(Of String) Implements IThemeService.GetColorValues
		Dim values = LoadThemeX(themeID).GetColorValues()
		Return New ServiceResponse(Of String)(values)
	End Function

	<SessionOperation>
	Friend Function ListThemes(enabledOnly As Boolean) As ServiceResponse(Of ThemeCollection) Implements IThemeService.ListThemes
		' Only the source list changes with enabledOnly. The conversion to ThemeCollection is the
		' same either way.
		Dim themes = If(enabledOnly, Theme.ListEnabled(), Theme.List()).ToThemeCollection()
		Return New ServiceResponse(Of ThemeCollection)(themes)
	End Function

	<SessionOperation>
	Friend Function GetSettings() As ServiceResponse(Of ThemeSettingsDTO) Implements IThemeService.GetSettings
		Dim settings = CurrentTheme.GetSettings()
		Return New ServiceResponse(Of ThemeSettingsDTO)(settings)
	End Function

	<SessionOperation>
	Friend Function GetTheme(req As GetThemeRequest) As ServiceResponse(Of ThemeDTO) Implements IThemeService.GetTheme
		Dim targetTheme As Theme

		' An explicit id takes precedence. Without one, the theme currently set for req.Scope is
		' returned.
		If Not req.ThemeID Is Nothing Then
			targetTheme = LoadThemeX(req.ThemeID.Value)
		Else
			targetTheme = CurrentTheme.GetTheme(req.Scope, Nothing)
		End If

		Dim dto = targetTheme.ToThemeDTO(True, True, False)
		Return New ServiceResponse(Of ThemeDTO)(dto)
	End Function

	<SessionOperation>
	Friend Function SetTheme(scope As ThemeScope, themeID? As Guid) As ServiceResponse Implements IThemeService.SetTheme
		' themeID is passed on unchanged, including when it is Nothing.
		CurrentTheme.SetTheme(scope, themeID, Nothing)
		Return ServiceResponse.OK
	End Function

#End Region

#Region "Local Methods"

	''' <summary>
	''' This turns a missing theme into ThemeNotFound, so callers never handle Nothing themselves.
	''' </summary>
	Private Shared Function LoadThemeX(themeID As Guid) As Theme
		Dim loadedTheme = Theme.Load(themeID)
		If loadedTheme Is Nothing Then Throw New ServiceException(ServiceErrorCode.ThemeNotFound, My.Resources.THEME_NOT_FOUND)

		Return loadedTheme
	End Function

#End Region

	End Class
End Namespace
