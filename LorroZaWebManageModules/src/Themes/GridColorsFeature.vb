' Shows only the theme colors whose Group is exactly "Grid", and loads only when the target theme
' has IsExtended set. All other behavior comes from ThemeColorsFeature.
Imports LorroZa.Web.Shared.Modules.Themes
Imports LorroZa.Web.UI.FeatureSets

Namespace Themes
Public Class GridColorsFeature
    Inherits ThemeColorsFeature
    Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub
    Public Overrides Function MeetsLoadConditions() As Boolean
        Return Target.IsExtended
    End Function

    Protected Overrides Function Include(color As ThemeColorUIO) As Boolean
        Return String.Equals(color.Group, "Grid")
    End Function
End Class
End Namespace
