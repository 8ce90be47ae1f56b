' Checks and normalizes the fields of a rule script tag, and throws a ServiceException with a
' field-specific error code at the first rule broken. Validate writes the trimmed values back into
' the DTO, so callers keep the cleaned name, color and description.
Imports Sydatra.Core.Internals
Imports Sydatra.Server.Services
Imports LorroZa.Core.Expressions
Imports LorroZa.Core.Rules
Imports LorroZa.Core.Tags
Imports LorroZa.Services.Rules

Namespace Services.Rules
Friend NotInheritable Class RuleScriptTagValidator
    ''' <summary>
    ''' The pattern accepts '#' followed by three or four pairs of hex digits, so "#1A2B3C" and
    ''' "#1A2B3C4D" pass while "#FFF" and "#12345" fail.
    ''' </summary>
    Private Shared ReadOnly ColorPattern As New Pattern("^#(?:[0-9a-fA-F]{2}){3,4}$", "{0} must start with '#' and be followed by six or eight hex digits (0-9, A-F).")

    Friend Shared Sub Validate(tag As RuleScriptTagDTO)
        tag.Name = ValidateName(tag.Name)
        tag.Color = ValidateColor(tag.Color)
        tag.Description = ValidateDescription(tag.Description)
    End Sub

    Friend Shared Function ValidateName(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Throw New ServiceException(IRuleScriptTagService.Error.InvalidName, "Name is required.")
        ' The length limit applies after trimming, so surrounding spaces do not count toward the
        ' 50 characters.
        name = name.Trim()
        If name.Length > 50 Then Throw New ServiceException(IRuleScriptTagService.Error.InvalidName, "Name must be 50 characters or less.")
        If Not Tag.Pattern.IsMatch(name) Then Throw New ServiceException(IRuleScriptTagService.Error.InvalidName, Tag.Pattern.GetMessage("Name"))
        ' The keyword check runs last, so a reserved word that matches the tag pattern is still
        ' rejected.
        If ExpressionEngine.IsKeyword(name) Then Throw New ServiceException(IRuleScriptTagService.Error.InvalidName, "{0} is a reserved keyword.", name)
        Return name
    End Function

    Friend Shared Function ValidateColor(color As String) As String
        If String.IsNullOrWhiteSpace(color) Then Throw New ServiceException(IRuleScriptTagService.Error.InvalidColor, "Color is required.")
        ' For example, " #ff00aa " becomes "#ff00aa" and keeps its letter case.
        color = color.Trim()
        If color.Length > 10 Then Throw New ServiceException(IRuleScriptTagService.Error.InvalidColor, "Color must be {0} characters or less.", 10)
        If Not ColorPattern.IsMatch(color) Then Throw New ServiceException(IRuleScriptTagService.Error.InvalidColor, ColorPattern.GetMessage("Color"))
        Return color
    End Function

    Friend Shared Function ValidateDescription(desc As String) As String
        ' The description is optional, and blank or whitespace-only input comes back as Nothing
        ' instead of an empty string.
        If String.IsNullOrWhiteSpace(desc) Then Return Nothing
        desc = desc.Trim()
        If desc.Length > 1000 Then Throw New ServiceException(IRuleScriptTagService.Error.InvalidDescription, "Description must be {0} characters or less.", 1000)
        Return desc
    End Function
End Class

End Namespace
