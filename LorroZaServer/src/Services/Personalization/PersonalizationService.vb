Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports LorroZa.Core.Personalization
Imports LorroZa.Core.Security
Imports LorroZa.Services.Personalization

Namespace Services.Personalization

    Friend NotInheritable Class PersonalizationService
        Inherits ServiceHost(Of IPersonalizationService, PersonalizationService)
        Implements IPersonalizationService

        <SessionOperation()>
        Friend Function LoadPreferences(userID As Integer) As ServiceResponse(Of PreferencesDTO) Implements IPersonalizationService.LoadPreferences

            ' LoadUser throws NotFound, tagged with the requested ID, when no user exists, so no
            ' DTO is built for an unknown user.
            Dim user = LoadUser(userID)
            Dim prefs = user.Preferences
            ' The DTO's OnOpenBehavior is read from GlobalDoubleClickBehavior, and SavePreferences
            ' writes it back to the same property.
            Dim res = New PreferencesDTO With {
                .UserID = userID,
                .IsAdmin = user.IsAdmin(Nothing),
                .ExplorerAncestorDisplayMode = prefs.ExplorerAncestorDisplayMode,
                .OpenLastViewedExplorerFolder = prefs.OpenLastViewedExplorerFolder,
                .OnCreateBehavior = prefs.OnCreateBehavior,
                .OnOpenBehavior = prefs.GlobalDoubleClickBehavior,
                .ScrollBarSize = prefs.ScrollBarSize
            }
            ' XML format settings are included only for admins. For other users the DTO's
            ' XmlFormatSettings keeps whatever value a new PreferencesDTO starts with.
            If res.IsAdmin Then
                '' Make sure every admin has these settings for super users
                If prefs.XmlFormatSettings Is Nothing Then prefs.XmlFormatSettings = New XmlFormatSettings

                ' The default instance is assigned just above when none exists, so the three
                ' values are always read from a non-null object.
                res.XmlFormatSettings = New XmlFormatSettingsDTO With {
                    .IndentChars = prefs.XmlFormatSettings.IndentChars,
                    .IndentSpaces = prefs.XmlFormatSettings.IndentSpaces,
                    .NewLineOnAttributes = prefs.XmlFormatSettings.NewLineOnAttributes
                }
            End If

            Return New ServiceResponse(Of PreferencesDTO)(res)

        End Function

        <SessionOperation()>
        Friend Function SavePreferences(src As PreferencesDTO) As ServiceResponse Implements IPersonalizationService.SavePreferences

            ' Preferences are written to the current session user's record, and src.UserID is not
            ' read. Saving therefore ignores which user the DTO was loaded for.
            Dim prefs = User.GetCurrentUser().Preferences
            prefs.ExplorerAncestorDisplayMode = src.ExplorerAncestorDisplayMode
            prefs.OpenLastViewedExplorerFolder = src.OpenLastViewedExplorerFolder
            prefs.OnCreateBehavior = src.OnCreateBehavior
            prefs.GlobalDoubleClickBehavior = src.OnOpenBehavior
            prefs.ScrollBarSize = src.ScrollBarSize
            ' A supplied XmlFormatSettings replaces the stored object with a new one. When it is
            ' Nothing, the existing settings are kept unchanged.
            If src.XmlFormatSettings IsNot Nothing Then
                prefs.XmlFormatSettings = New XmlFormatSettings With {
                    .IndentChars = src.XmlFormatSettings.IndentChars,
                    .IndentSpaces = src.XmlFormatSettings.IndentSpaces,
                    .NewLineOnAttributes = src.XmlFormatSettings.NewLineOnAttributes
                }
            End If
            Return ServiceResponse.OK

        End Function

        Private Shared Function LoadUser(userID As Integer) As User

            ' The type is fully qualified because the local variable user has the same name as the
            ' User type in case-insensitive Visual Basic.
            Dim user = LorroZa.Core.Security.User.Load(userID)
            If user Is Nothing Then Throw New ServiceException(ServiceErrors.NotFound, "User not found.").AddTag("ID", userID)
            Return user

        End Function

    End Class

End Namespace
