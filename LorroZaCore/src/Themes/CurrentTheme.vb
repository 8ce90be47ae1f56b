' Resolves which theme applies to a user in the Hub, Manage and Canvas scopes from ids stored in
' that user's preferences. When a scope has no usable id it falls back to the Hub choice, and then
' to the system default. GetTheme returns one resolved Theme and SetTheme writes an id back into
' the preferences. GetSettings gathers the stored ids and matching editor themes into a
' ThemeSettingsDTO.
Imports LorroZa.Core.Security
Imports LorroZa.Services.Themes


Namespace Themes
''' <summary>
''' Represents the active theme. This class cannot be inherited.
''' </summary>
Public NotInheritable Class CurrentTheme

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Manage and Canvas fall back to the Hub id only when their own id is unset. The chosen id
    ''' must load an enabled theme; otherwise the system default is returned, which also covers a
    ''' missing user. Example: with Canvas unset and Hub pointing at a disabled theme, Canvas
    ''' resolves to Theme.LoadDefault().
    ''' </summary>
    Public Shared Function GetTheme(ByVal scope As ThemeScope, Optional usr As User = Nothing) As Theme

        Dim t As Theme = Nothing

        ' Get the current user if not specified
        If usr Is Nothing Then usr = User.GetCurrentUser

        If usr IsNot Nothing Then

            Dim themeID As Guid? = Nothing

            Select Case scope

                Case ThemeScope.Hub

                    themeID = usr.Preferences.HubThemeID

                Case ThemeScope.Manage

                    themeID = usr.Preferences.ManageThemeID
                    ' if no theme specified in Manage scope, use the Hub theme
                    If Not themeID.HasValue Then themeID = usr.Preferences.HubThemeID

                Case ThemeScope.Canvas

                    themeID = usr.Preferences.CanvasThemeID
                    ' if no theme specified in Canvas scope, use the Hub theme
                    If Not themeID.HasValue Then themeID = usr.Preferences.HubThemeID

            End Select

            If themeID.HasValue Then
                t = Theme.Load(themeID.Value)
                ' theme must exist and be enabled
                If (t Is Nothing) OrElse Not t.IsEnabled Then
                    t = Nothing
                End If
            End If

        End If

        ' if user theme is not found, load the system default
        If t Is Nothing Then t = Theme.LoadDefault()

        Return t

    End Function

    ''' <summary>
    ''' Passing Nothing clears the scope, after which GetTheme falls back to the Hub id. The user
    ''' must resolve to a non-null User, and a scope outside the three cases changes nothing.
    ''' </summary>
    Public Shared Sub SetTheme(ByVal scope As ThemeScope, themeID As Guid?, Optional usr As User = Nothing)

        ' Get the current user if not specified
        If usr Is Nothing Then usr = User.GetCurrentUser

        Select Case scope
            Case ThemeScope.Hub
                usr.Preferences.HubThemeID = themeID
            Case ThemeScope.Manage
                usr.Preferences.ManageThemeID = themeID
            Case ThemeScope.Canvas
                usr.Preferences.CanvasThemeID = themeID
        End Select

    End Sub

    Public Shared Function GetSettings() As ThemeSettingsDTO

        Dim default_theme As Theme = Core.Themes.Theme.LoadDefault
        ' GetCurrentUser must return a user here, since this method has no path for a missing one.
        Dim current_user As Security.User = Security.User.GetCurrentUser()
        Dim dto As New ThemeSettingsDTO With {
            .HubThemeID = current_user.Preferences.HubThemeID,
            .ManageThemeID = current_user.Preferences.ManageThemeID,
            .CanvasThemeID = current_user.Preferences.CanvasThemeID,
            .DefaultThemeID = default_theme.Id,
            .DefaultThemeEditor = default_theme.EditorTheme
        }

        ' Hub
        Dim hub_theme As Theme = default_theme
        ' An unset Hub id keeps the default theme but leaves dto.HubThemeID as Nothing. A missing
        ' or disabled theme is replaced by the default, and the DTO then reports the default's id.
        If dto.HubThemeID.HasValue Then
            hub_theme = Theme.Load(dto.HubThemeID.Value)
            If (hub_theme Is Nothing) OrElse Not hub_theme.IsEnabled Then
                hub_theme = default_theme
                dto.HubThemeID = hub_theme.Id
            End If
        End If

        ' Manage
        Dim manage_theme As Theme = hub_theme
        If dto.ManageThemeID.HasValue Then
            ' An id equal to the Hub's reuses hub_theme without loading it. Any other id falls
            ' back to the Hub theme only when the load returns Nothing, and in that case the DTO
            ' id is rewritten.
            If dto.ManageThemeID.Value <> hub_theme.Id Then
                manage_theme = Theme.Load(dto.ManageThemeID.Value)
                If (manage_theme Is Nothing) Then
                    manage_theme = hub_theme
                    dto.ManageThemeID = manage_theme.Id
                End If
            End If
        End If

        ' Canvas
        Dim canvas_theme As Theme = hub_theme
        If dto.CanvasThemeID.HasValue Then
            If dto.CanvasThemeID.Value <> hub_theme.Id Then
                canvas_theme = Theme.Load(dto.CanvasThemeID.Value)
                If (canvas_theme Is Nothing) Then
                    canvas_theme = hub_theme
                    dto.CanvasThemeID = canvas_theme.Id
                End If
            End If
        End If

        ' Unset scopes still get an editor theme. For example, with Manage unset and Hub valid,
        ' ManageThemeEditor equals the Hub theme's editor while ManageThemeID stays Nothing.
        dto.HubThemeEditor = hub_theme.EditorTheme
        dto.ManageThemeEditor = manage_theme.EditorTheme
        dto.CanvasThemeEditor = canvas_theme.EditorTheme
        Return dto

    End Function

End Class
End Namespace
