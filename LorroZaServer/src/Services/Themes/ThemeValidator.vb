' Normalizes a theme's name, description and editor theme in place, trimming each and throwing a
' ServiceException with a theme error code and resource message when a rule is broken. The name
' and editor theme are required and capped at 50 characters after trimming; the description is
' optional, becomes Nothing when blank, and is capped at 1000. ValidateName is Friend so a name
' can also be checked on its own.
Imports Sydatra.Server.Services
Imports LorroZa.Services.Themes

Namespace Services.Themes

    Friend NotInheritable Class ThemeValidator

        ''' <summary>
        ''' Fields are checked in this order and each is reassigned as it passes, so a failure on a
        ''' later field leaves earlier ones already trimmed.
        ''' </summary>
        Friend Shared Sub Validate(ByVal src As ThemeDTO)
            src.Name = ValidateName(src.Name)
            src.Description = ValidateDescription(src.Description)
            src.EditorTheme = ValidateEditorTheme(src.EditorTheme)
        End Sub

        Friend Shared Function ValidateName(ByVal name As String) As String
            If String.IsNullOrWhiteSpace(name) Then Throw New ServiceException(IThemeService.Error.InvalidName, My.Resources.THEME_NAME_REQUIRED)
            name = name.Trim()
            If name.Length > 50 Then Throw New ServiceException(IThemeService.Error.InvalidName, My.Resources.THEME_NAME_TOO_LONG)
            Return name
        End Function

        Private Shared Function ValidateDescription(ByVal desc As String) As String
            If String.IsNullOrWhiteSpace(desc) Then desc = Nothing
            If desc IsNot Nothing Then
                desc = desc.Trim()
                If desc.Length > 1000 Then Throw New ServiceException(IThemeService.Error.InvalidDescription, My.Resources.THEME_DESC_TOO_LONG)
            End If
            Return desc
        End Function

        Private Shared Function ValidateEditorTheme(ByVal name As String) As String
            If String.IsNullOrWhiteSpace(name) Then Throw New ServiceException(IThemeService.Error.InvalidEditorTheme, My.Resources.THEME_EDITOR_REQUIRED)
            name = name.Trim()
            If name.Length > 50 Then Throw New ServiceException(IThemeService.Error.InvalidEditorTheme, My.Resources.THEME_EDITOR_TOO_LONG)
            Return name
        End Function

    End Class

End Namespace
