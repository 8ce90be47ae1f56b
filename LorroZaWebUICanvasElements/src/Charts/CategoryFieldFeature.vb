Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.Canvas.Elements.Charts.Editors
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Charts

    ''' <summary>
    ''' Edits a chart category field's sort direction and the text shown for its empty values.
    ''' </summary>
    <MacroEditor()>
    <ResourceAssignment(GetType(CanvasRx), "ChartCategoryField")>
    Public Class CategoryFieldFeature
        Inherits FieldFeatureBase(Of CategoryField)

        ''' <summary>
        ''' The editor works on the text "asc" or "desc", while the chart field stores a Boolean.
        ''' Save treats any value other than exactly "asc" as descending, so Nothing or "ASC" both
        ''' clear SortAscending.
        ''' </summary>
        <SortDirectionEditor()>
        Public Property SortDirection As String

        <StringEditor()>
        Public Property NullValue As String

        Public Sub New(ByVal parent As TargetContext)
            MyBase.New(parent)
        End Sub

        Public Overrides Sub Load()
            ' Turns the Boolean into text: True gives "asc" and False gives "desc". A field that
            ' was never edited therefore opens as "asc", because SortAscending defaults to True.
            SortDirection = If(Target.SortAscending, "asc", "desc")
            NullValue = Target.NullValue
        End Sub

        Public Overrides Sub Save()
            Target.SortAscending = (SortDirection = "asc")
            Target.NullValue = NullValue
        End Sub

    End Class

End Namespace
