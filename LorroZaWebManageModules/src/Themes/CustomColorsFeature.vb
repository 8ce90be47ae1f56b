Imports LorroZa.Web.Shared.Modules.Themes
Imports LorroZa.Web.UI.FeatureSets

Namespace Themes

    ''' <summary>
    ''' CUSTOM COLORS FEATURE - BUSINESS LOGIC
    ''' </summary>
    Public Class CustomColorsFeature
        Inherits ThemeColorsFeature

        ''' <summary>
        ''' Initializes a new instance of the <see cref="CustomColorsFeature" /> class.
        ''' </summary>
        ''' <param name="parent">The parent.</param>
        Public Sub New(ByVal parent As TargetContext)

            MyBase.New(parent)

        End Sub

        ''' <summary>
        ''' Determines whether this instance [can load for this target] .
        ''' </summary>
        ''' <returns><c>true</c> if this instance [can load for this target] , <c>false</c> otherwise.</returns>
        Public Overrides Function MeetsLoadConditions() As Boolean

            ' The feature loads only when at least one of the target's colours is custom, so a
            ' theme with no colours, or only non-custom ones, never offers it.
            Return Me.Target.Colors.Values.Where(Function(c) c.IsCustom).Any()

        End Function

        ''' <summary>
        ''' Includes the specified color.
        ''' </summary>
        ''' <param name="color">The color.</param>
        ''' <returns>System.Boolean.</returns>
        Protected Overrides Function Include(ByVal color As ThemeColorUIO) As Boolean

            ' Only custom colours are shown. This uses the same IsCustom test as
            ' MeetsLoadConditions, so change both together.
            Return color.IsCustom

        End Function

    End Class

End Namespace
