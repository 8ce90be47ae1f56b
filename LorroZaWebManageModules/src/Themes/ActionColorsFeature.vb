' Narrows the inherited theme-colors feature to colors in the "Action" group; the constructor only
' hands the parent context to the base.
Imports LorroZa.Web.Shared.Modules.Themes
Imports LorroZa.Web.UI.FeatureSets

Namespace Themes
    Public Class ActionColorsFeature : Inherits ThemeColorsFeature

        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)
        End Sub

        Protected Overrides Function Include(color As ThemeColorUIO) As Boolean
            ' The comparison is ordinal and case-sensitive, so "action" or a Nothing Group gives
            ' False.
            Return String.Equals(color.Group, "Action")
        End Function

    End Class
End Namespace
