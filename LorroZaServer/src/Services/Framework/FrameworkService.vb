Imports Sydatra
Imports Sydatra.Core.Security
Imports Sydatra.Data
Imports Sydatra.Services
Imports Sydatra.Server.Services

Imports LorroZa.Core
Imports LorroZa.Core.Settings
Imports LorroZa.Core.Personalization
Imports LorroZa.Core.Security
Imports LorroZa.Core.Queries
Imports LorroZa.Server.Security
Imports LorroZa.Services.Framework

Namespace Services.Framework

    Friend NotInheritable Class FrameworkService
        Inherits ServiceHost(Of IFrameworkService, FrameworkService)
        Implements IFrameworkService

        ''' <summary>
        ''' Setting key read as a string and copied into the DTO's SupportURL.
        ''' </summary>
        Private Const SUPPORT_URL As String = "support.url"
        ''' <summary>
        ''' Setting key for a boolean that, when true, hides the entity-type list from users who are
        ''' not admins (see GetEntityTypes).
        ''' </summary>
        Private Const WEB_UI_TOOLBAR_ENTITY_ADMINONLY As String = "web.ui.framework.toolbar.entity.adminonly"

        ''' <summary>
        ''' Builds the whole framework payload in one call. CurrentUser and IsNewAdminsOnly must be
        ''' filled in before GetEntityTypes runs, because that method reads both back from the DTO
        ''' rather than recomputing them.
        ''' </summary>
        <SessionOperation>
        Friend Function GetFrameworkData() As ServiceResponse(Of FrameworkDTO) Implements IFrameworkService.GetFrameworkData

            ' setup

            Dim data = New FrameworkDTO()
            ' The same account object feeds the user DTO, the ACL checks in GetEntityTypes and the
            ' recent-entity and recent-view preferences below.
            Dim account = LorroZa.Core.Security.User.GetCurrentUser()

            ' framework

            data.CurrentUser = Convert(account)
            data.ApplicationID = Application.ID
            data.ApplicationName = Application.Name
            data.IsLocalAuth = SecuritySettings.IsLocalAuth
            data.IsNewAdminsOnly = SystemSetting.GetBooleanValue(WEB_UI_TOOLBAR_ENTITY_ADMINONLY)
            data.SupportURL = SystemSetting.GetStringValue(SUPPORT_URL)

            ' entity types

            data.EntityTypes = GetEntityTypes(account, data)

            ' user preferences

            data.RecentEntities = account.Preferences.RecentEntities.GetValues()
            ' Recent entities and views come from the current user's stored preferences, so they
            ' differ per account.
            data.RecentViews = account.Preferences.RecentViews.GetValues()

            ' Views are not filtered by user or permission, unlike entity types.
            data.Views = GetViews()


            Return New ServiceResponse(Of FrameworkDTO)(data)

        End Function

        ''' <summary>
        ''' Reads the stored login theme through GetTheme and wraps it in a response.
        ''' </summary>
        <SessionOperation>
        Friend Function LoadLoginTheme() As ServiceResponse(Of LoginThemeDTO) Implements IFrameworkService.LoadLoginTheme
            Return New ServiceResponse(Of LoginThemeDTO)(GetTheme())
        End Function

        ''' <summary>
        ''' Builds a new LoginTheme from the three DTO fields and saves it. Nothing else from the
        ''' DTO is persisted.
        ''' </summary>
        <SessionOperation>
        Friend Function SaveLoginTheme(src As LoginThemeDTO) As ServiceResponse Implements IFrameworkService.SaveLoginTheme
            Dim theme = New LoginTheme() With {
                .BackgroundColor = src.BackgroundColor,
                .BackgroundImage = src.BackgroundImage,
                .TextColor = src.TextColor
            }
            theme.Save()
            Return ServiceResponse.OK
        End Function

        '----------------------------------------------------------------------------------------------------
        ' methods
        '----------------------------------------------------------------------------------------------------

        Private Shared Function Convert(src As LorroZa.Core.Security.User) As CurrentUserDTO
            ' IsAdmin() is evaluated once here. GetEntityTypes then relies on the stored DTO flag
            ' instead of calling it again.
            Return New CurrentUserDTO() With _
                {
                    .ID = src.Id,
                    .AccountName = src.Name,
                    .DisplayName = src.DisplayName,
                    .IsAdmin = src.IsAdmin()
                }
        End Function

        ''' <summary>
        ''' Returns the entity-type shortcuts the user may create. For example, with IsNewAdminsOnly
        ''' true and a non-admin user the result is empty. With it false, the same user gets only
        ''' the shortcuts whose ACL grants permission 65536 to the account, while an admin gets
        ''' every shortcut.
        ''' </summary>
        Private Shared Function GetEntityTypes(account As LorroZa.Core.Security.User, data As FrameworkDTO) As EntityTypeCollection
            Dim types = New EntityTypeCollection()

            ' Short-circuits the whole loop for non-admins when the admin-only setting is on, so
            ' no ACL lookups are done in that case.
            If Not data.IsNewAdminsOnly OrElse data.CurrentUser.IsAdmin Then
                For Each shortcut In EntityType.ListShortcuts()
                    ' Admins bypass the per-shortcut ACL check entirely.
                    If data.CurrentUser.IsAdmin OrElse shortcut.ACL.HasPermissions(65536, account) Then
                        Dim dto = New EntityTypeDTO() With _
                            {
                                .ID = shortcut.Id,
                                .Icon = shortcut.Icon,
                                .Name = shortcut.Name,
                                .Description = shortcut.Description
                            }
                        types.Add(dto)
                    End If
                Next shortcut
            End If

            Return types
        End Function

        ''' <summary>
        ''' Maps the loaded LoginTheme's background colour, background image and text colour onto
        ''' the DTO.
        ''' </summary>
        Private Shared Function GetTheme() As LoginThemeDTO
            Dim theme = LoginTheme.Load()
            Return New LoginThemeDTO() _
                With _
                    {
                        .BackgroundColor = theme.BackgroundColor,
                        .BackgroundImage = theme.BackgroundImage,
                        .TextColor = theme.TextColor
                    }
        End Function

        ''' <summary>
        ''' Copies every view shortcut's ID, name and description. Views carry no icon, unlike
        ''' entity types.
        ''' </summary>
        Private Shared Function GetViews() As ViewCollection
            Dim views = New ViewCollection()

            For Each shortcut In View.ListShortcuts()
                Dim dto = New ViewDTO() With _
                    {
                        .ID = shortcut.Id,
                        .Name = shortcut.Name,
                        .Description = shortcut.Description
                    }
                views.Add(dto)
            Next

            Return views
        End Function

    End Class

End Namespace
