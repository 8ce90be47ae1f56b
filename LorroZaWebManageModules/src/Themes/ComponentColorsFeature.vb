' Narrows the inherited theme-colors feature to colors in the "Component" group, and adds a load
' condition tied to whether the target is extended.
Imports LorroZa.Web.Shared.Modules.Themes
Imports LorroZa.Web.UI.FeatureSets

Namespace Themes
    Public Class ComponentColorsFeature : Inherits ThemeColorsFeature

        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)
        End Sub

        ''' <summary>
        ''' This loads only when Target.IsExtended is True; the base condition is replaced here, not
        ''' combined, since MyBase is never consulted.
        ''' </summary>
        Public Overrides Function MeetsLoadConditions() As Boolean
            Return Target.IsExtended
        End Function

        Protected Overrides Function Include(color As ThemeColorUIO) As Boolean
            Return String.Equals(color.Group, "Component")
        End Function

    End Class
End Namespace
