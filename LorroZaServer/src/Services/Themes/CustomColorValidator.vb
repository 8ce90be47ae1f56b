' Normalizes and checks a custom color before use, replacing its ID, name and description in place
' with trimmed values. On the first broken rule it throws a ServiceException with a custom-color
' error code and resource message. Validate checks the ID, then the name, then the description, so
' a failure leaves later fields untouched.
Imports System.Text.RegularExpressions
Imports Sydatra.Server.Services
Imports LorroZa.Services.Themes

Namespace Services.Themes

    Friend NotInheritable Class CustomColorValidator

        ''' <summary>
        ''' After trimming and lowercasing, an ID must be one or more ASCII letters, digits or
        ''' hyphens: " Brand-Red " becomes "brand-red" and passes, while "brand_red" or "brand red"
        ''' is rejected.
        ''' </summary>
        Private Shared ReadOnly ColorID_Regex As New Regex("^[A-Za-z0-9\-]+$")

        Friend Shared Sub Validate(ByVal color As CustomColorDTO)
            color.ID = ValidateID(color.ID)
            color.Name = ValidateName(color.Name)
            color.Description = ValidateDescription(color.Description)
        End Sub

        Private Shared Function ValidateID(ByVal colorID As String) As String
            If String.IsNullOrWhiteSpace(colorID) Then Throw New ServiceException(ICustomColorService.Error.InvalidID, My.Resources.THEME_COLOR_ID_REQUIRED)
            colorID = colorID.Trim().ToLower()
            If Not ColorID_Regex.IsMatch(colorID) Then Throw New ServiceException(ICustomColorService.Error.InvalidID, My.Resources.THEME_COLOR_ID_INVALID)
            Return colorID
        End Function

        Private Shared Function ValidateName(ByVal name As String) As String
            If String.IsNullOrWhiteSpace(name) Then Throw New ServiceException(ICustomColorService.Error.InvalidName, My.Resources.THEME_COLOR_NAME_REQUIRED)
            name = name.Trim()
            If name.Length > 50 Then Throw New ServiceException(ICustomColorService.Error.InvalidName, My.Resources.THEME_COLOR_NAME_TOO_LONG)
            Return name
        End Function

        Private Shared Function ValidateDescription(ByVal desc As String) As String
            ' A blank description is stored as Nothing rather than an empty string; otherwise the
            ' 1000-character limit applies to the trimmed text.
            If String.IsNullOrWhiteSpace(desc) Then desc = Nothing
            If desc IsNot Nothing Then
                desc = desc.Trim()
                If desc.Length > 1000 Then Throw New ServiceException(ICustomColorService.Error.InvalidDescription, My.Resources.THEME_COLOR_DESC_TOO_LONG)
            End If
            Return desc
        End Function

    End Class

End Namespace
