' Edits a legend field's sort direction and null-value text, turning the stored boolean order into
' an "asc" or "desc" string for the editor and back on save.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.Canvas.Elements.Charts.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Charts
    <MacroEditor()>
    <ResourceAssignment(GetType(CanvasRx), "ChartLegendField")>
    Public Class LegendFieldFeature
        Inherits FieldFeatureBase(Of LegendField)

#Region " Public Properties "

        <SortDirectionEditor()>
        Public Property SortDirection As String

        <StringEditor()>
        Public Property NullValue As String

#End Region

#Region " Constructors "

        Public Sub New(ByVal parent As TargetContext)

            MyBase.New(parent)
        End Sub

#End Region

#Region " Feature Implementation "

        Public Overrides Sub Load()

            SortDirection = If(Target.SortAscending, "asc", "desc")
            NullValue = Target.NullValue

        End Sub

        Public Overrides Sub Save()

            ' Any value other than "asc", including Nothing, saves as descending; the 1 or 0
            ' converts to True or False on assignment.
            Target.SortAscending = If(SortDirection = "asc", 1, 0)
            Target.NullValue = NullValue

        End Sub

#End Region

    End Class
End Namespace
