Imports LorroZa.Web.UI.Canvas.Elements.Charts.Editors
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Namespace Charts
    ''' <summary>
    ''' Edits the value-axis title, label, line and grid-line colors and the title position.
    ''' </summary>
    <ResourceAssignment(GetType(CanvasRx), "ChartValueAxisStyle")>
    Public Class ValueAxisStyleFeature
        Inherits AxisStyleFeature

#Region " Const Variables "

        ''' <summary>
        ''' These theme ids are passed as DefaultId to the ColorEditor attributes below, one per
        ''' color property.
        ''' </summary>
        Const TITLE_TEXT_COLOR As String = "veldemex-theme-canvas-chart-value-axis-title-text-color"
        Const LABEL_TEXT_COLOR As String = "veldemex-theme-canvas-chart-value-axis-label-text-color"
        Const AXIS_LINE_COLOR As String = "veldemex-theme-canvas-chart-value-axis-line-color"
        Const MAJOR_GRID_LINE_COLOR As String = "veldemex-theme-canvas-chart-value-axis-major-grid-line-color"
        Const MINOR_GRID_LINE_COLOR As String = "veldemex-theme-canvas-chart-value-axis-minor-grid-line-color"


#End Region

#Region " Public Properties "

        ''' <summary>
        ''' TitleColor and TitlePosition take Order 2 and 5, while the label, line and two grid-line
        ''' colors each take Order 1, in the same way the series feature restarts numbering for each
        ''' group.
        ''' </summary>
        <Order(2)>
        <ColorEditor(DefaultId:=TITLE_TEXT_COLOR)>
        Public Property TitleColor As String

        <Order(5)>
        <DataVizVPositionEditor>
        Public Property TitlePosition As String

        <Order(1)>
        <ColorEditor(DefaultId:=LABEL_TEXT_COLOR)>
        Public Property LabelColor As String

        <Order(1)>
        <ColorEditor(DefaultId:=AXIS_LINE_COLOR)>
        Public Property LineColor As String

        <Order(1)>
        <ColorEditor(DefaultId:=MAJOR_GRID_LINE_COLOR)>
        Public Property MajorGridLinesColor As String

        <Order(1)>
        <ColorEditor(DefaultId:=MINOR_GRID_LINE_COLOR)>
        Public Property MinorGridLinesColor As String

#End Region

#Region " Constructors "

        ''' <summary>
        ''' The parent context goes straight to the base constructor, which is where Target comes
        ''' from for Load and Save.
        ''' </summary>
        Public Sub New(ByVal parent As TargetContext)

            MyBase.New(parent)
        End Sub

#End Region

#Region " Feature Implementation "

        Public Overrides Sub Load()

            ' Shared axis settings go through the base helper. Only the value-axis specific values
            ' are handled here.
            LoadAxisStyle(Target.Style.ValueAxis)

            ' Each read goes through a nested sub-object (Title, Labels, Line, MajorGridLines,
            ' MinorGridLines), so all of these must be non-null on Target.Style.ValueAxis before
            ' Load runs.
            TitleColor = Target.Style.ValueAxis.Title.Color
            TitlePosition = Target.Style.ValueAxis.Title.Position
            LabelColor = Target.Style.ValueAxis.Labels.Color
            LineColor = Target.Style.ValueAxis.Line.Color
            MajorGridLinesColor = Target.Style.ValueAxis.MajorGridLines.Color
            MinorGridLinesColor = Target.Style.ValueAxis.MinorGridLines.Color

        End Sub

        Public Overrides Sub Save()

            ' This mirrors Load property for property, so a load/save round trip leaves the axis
            ' unchanged.
            SaveAxisStyle(Target.Style.ValueAxis)

            ' These assignments run after SaveAxisStyle, so if the base helper writes any of the
            ' same values, the ones set here are the ones kept.
            Target.Style.ValueAxis.Title.Color = TitleColor
            Target.Style.ValueAxis.Title.Position = TitlePosition
            Target.Style.ValueAxis.Labels.Color = LabelColor
            Target.Style.ValueAxis.Line.Color = LineColor
            Target.Style.ValueAxis.MajorGridLines.Color = MajorGridLinesColor
            Target.Style.ValueAxis.MinorGridLines.Color = MinorGridLinesColor

        End Sub

        ''' <summary>
        ''' The feature is not loaded when SeriesType is "pie".
        ''' </summary>
        Public Overrides Function MeetsLoadConditions() As Boolean

            ' VB string comparison treats Nothing as an empty string, so a chart with no
            ' SeriesType still loads this feature; only the exact value "pie" excludes it.
            Return Target.SeriesType <> "pie"

        End Function

#End Region

    End Class
End Namespace
