' Copies chart axis and legend styling back and forth between a chart's style object and flat
' editable properties, with one property for each style setting. AxisStyleFeature holds the
' settings shared by axes, and its LoadAxisStyle and SaveAxisStyle mirror each other field for
' field. CategoryAxisStyleFeature runs them against Target.Style.CategoryAxis and then handles
' colours and title position itself. ChartLegendStyleFeature does the same for Target.Style.Legend
' without the shared base. In each feature, Load fills properties from the target and Save writes
' them back, so a new setting must be added to both methods to round-trip.
Imports System
Imports System.ComponentModel
Imports LorroZa.Web.UI.Canvas.Elements.Charts.Editors
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers
Imports LorroZa.Web.UI.Queries

Namespace Charts
''' <summary>
''' Declares no Load or Save override of its own; a subclass chooses which AxisStyle to pass to
''' LoadAxisStyle and SaveAxisStyle and adds the per-axis colour properties.
''' </summary>
Public MustInherit Class AxisStyleFeature
    Inherits ChartFeature

    Protected Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub


    ''' <summary>
    ''' Order numbers restart within each group (title, labels, line, major grid, minor grid) and
    ''' leave gaps: title skips 2 and 5, labels skip 1, line skips 1, and each grid group skips 1.
    ''' CategoryAxisStyleFeature fills those slots with its colour and position properties.
    ''' </summary>
    <StringEditor(Max:=50), Order(1)> _
    Public Property TitleText As String

    <DataVizFontNameEditor, Order(3)> _
    Public Property TitleFontName As String

    <DataVizFontSizeEditor, Order(4)> _
    Public Property TitleFontSize As String

    <DataVizRotationEditor, Order(6)> _
    Public Property TitleRotation As Integer

    <BooleanEditor, Order(7)> _
    Public Property TitleVisible As Boolean

    <DataVizFontNameEditor, Order(2)> _
    Public Property LabelFontName As String

    <DataVizFontSizeEditor, Order(3)> _
    Public Property LabelFontSize As String

    <DataVizRotationEditor, Order(4)> _
    Public Property LabelRotation As Integer

    <BooleanEditor, Order(5)> _
    Public Property LabelVisible As Boolean

    <DataVizBorderWidthEditor, Order(2)> _
    Public Property LineWidth As Integer

    <DataVizDashTypeEditor, Order(2)> _
    Public Property MajorGridDashType As String

    <BooleanEditor, Order(3)> _
    Public Property MajorGridLinesVisible As Boolean

    <BooleanEditor, Order(4)> _
    Public Property MajorTickMarks As Boolean

    <DataVizDashTypeEditor, Order(2)> _
    Public Property MinorGridDashType As String

    <BooleanEditor, Order(3)> _
    Public Property MinorGridLinesVisible As Boolean

    <BooleanEditor, Order(4)> _
    Public Property MinorTickMarks As Boolean

    ''' <summary>
    ''' Reads each shared setting from the five sub-objects Title, Labels, Line, MajorGridLines and
    ''' MinorGridLines, which are dereferenced without a Nothing check; colours and title position
    ''' are left to the subclass.
    ''' </summary>
    Protected Sub LoadAxisStyle(target As AxisStyle)

        TitleFontName = target.Title.FontName
        TitleFontSize = target.Title.FontSize
        TitleRotation = target.Title.Rotation
        TitleText = target.Title.Text
        TitleVisible = target.Title.Visible

        LabelFontName = target.Labels.FontName
        LabelFontSize = target.Labels.FontSize
        LabelRotation = target.Labels.Rotation
        LabelVisible = target.Labels.Visible

        LineWidth = target.Line.Width

        MajorGridDashType = target.MajorGridLines.DashType
        ' Tick-mark flags come from the grid-line objects, so the major tick marks and the major
        ' grid visibility share one source object.
        MajorTickMarks = target.MajorGridLines.TickMarks
        MajorGridLinesVisible = target.MajorGridLines.Visible

        MinorGridDashType = target.MinorGridLines.DashType
        MinorTickMarks = target.MinorGridLines.TickMarks
        MinorGridLinesVisible = target.MinorGridLines.Visible

    End Sub

    ''' <summary>
    ''' Inverse of LoadAxisStyle: each property read there is written back to the same member here,
    ''' so the two lists must be kept in step.
    ''' </summary>
    Protected Sub SaveAxisStyle(target As AxisStyle)
        target.Title.FontName = TitleFontName
        target.Title.FontSize = TitleFontSize
        target.Title.Rotation = TitleRotation
        target.Title.Text = TitleText
        target.Title.Visible = TitleVisible

        target.Labels.FontName = LabelFontName
        target.Labels.FontSize = LabelFontSize
        target.Labels.Rotation = LabelRotation
        target.Labels.Visible = LabelVisible

        target.Line.Width = LineWidth

        target.MajorGridLines.DashType = MajorGridDashType
        target.MajorGridLines.TickMarks = MajorTickMarks
        target.MajorGridLines.Visible = MajorGridLinesVisible

        target.MinorGridLines.DashType = MinorGridDashType
        target.MinorGridLines.TickMarks = MinorTickMarks
        target.MinorGridLines.Visible = MinorGridLinesVisible
    End Sub
End Class

<ResourceAssignment(GetType(CanvasRx), "ChartCategoryAxisStyle")>
Public Class CategoryAxisStyleFeature
    Inherits AxisStyleFeature


    ''' <summary>
    ''' Theme resource keys, used only as the DefaultId of the matching ColorEditor attribute below.
    ''' </summary>
    Private Const TITLE_TEXT_COLOR = "veldemex-theme-canvas-chart-category-axis-title-text-color"
    Private Const LABEL_TEXT_COLOR = "veldemex-theme-canvas-chart-category-axis-label-text-color"
    Private Const AXIS_LINE_COLOR = "veldemex-theme-canvas-chart-category-axis-line-color"
    Private Const MAJOR_GRID_LINE_COLOR = "veldemex-theme-canvas-chart-category-axis-major-grid-line-color"
    Private Const MINOR_GRID_LINE_COLOR = "veldemex-theme-canvas-chart-category-axis-minor-grid-line-color"

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    <ColorEditor(DefaultId:=TITLE_TEXT_COLOR), Order(2)> _
    Public Property TitleColor As String
    <DataVizHAlignEditor, Order(5)> _
    Public Property TitlePosition As String
    <ColorEditor(DefaultId:=LABEL_TEXT_COLOR), Order(1)> _
    Public Property LabelColor As String
    <ColorEditor(DefaultId:=AXIS_LINE_COLOR), Order(1)> _
    Public Property LineColor As String
    <ColorEditor(DefaultId:=MAJOR_GRID_LINE_COLOR), Order(1)> _
    Public Property MajorGridLinesColor As String
    <ColorEditor(DefaultId:=MINOR_GRID_LINE_COLOR), Order(1)> _
    Public Property MinorGridLinesColor As String

    ''' <summary>
    ''' The shared fields are loaded first through the base, then the five colours and the title
    ''' position that the base does not cover.
    ''' </summary>
    Public Overrides Sub Load()

        LoadAxisStyle(Target.Style.CategoryAxis)
        TitleColor = Target.Style.CategoryAxis.Title.Color
        TitlePosition = Target.Style.CategoryAxis.Title.Position
        LabelColor = Target.Style.CategoryAxis.Labels.Color
        LineColor = Target.Style.CategoryAxis.Line.Color
        MajorGridLinesColor = Target.Style.CategoryAxis.MajorGridLines.Color
        MinorGridLinesColor = Target.Style.CategoryAxis.MinorGridLines.Color
    End Sub

    ''' <summary>
    ''' Mirrors Load against the same CategoryAxis object, writing the shared fields first and the
    ''' subclass-only ones after.
    ''' </summary>
    Public Overrides Sub Save()
        SaveAxisStyle(Target.Style.CategoryAxis)
        Target.Style.CategoryAxis.Title.Color = TitleColor
        Target.Style.CategoryAxis.Title.Position = TitlePosition
        Target.Style.CategoryAxis.Labels.Color = LabelColor
        Target.Style.CategoryAxis.Line.Color = LineColor
        Target.Style.CategoryAxis.MajorGridLines.Color = MajorGridLinesColor
        Target.Style.CategoryAxis.MinorGridLines.Color = MinorGridLinesColor
    End Sub

    ''' <summary>
    ''' Returns False only when SeriesType equals "pie". For example, a "bar" chart gives True and a
    ''' "pie" chart gives False.
    ''' </summary>
    Public Overrides Function MeetsLoadConditions() As Boolean

        Return Target.SeriesType <> "pie"

    End Function

End Class

<ResourceAssignment(GetType(CanvasRx), "ChartLegendStyle")>
Public Class ChartLegendStyleFeature

    Inherits ChartFeature

    ''' <summary>
    ''' Theme resource key used as the default for LabelColor's ColorEditor.
    ''' </summary>
    Private Const LABEL_TEXT_COLOR = "veldemex-theme-canvas-chart-legend-label-text-color"

    Public Sub New(parent As TargetContext)
        MyBase.New(parent)
    End Sub

    ''' <summary>
    ''' Unlike the axis properties, the legend properties carry no Order attribute.
    ''' </summary>
    <DataVizPositionEditor> _
    Public Property Position As String
    <BooleanEditor> _
    Public Property Visible As Boolean

    <ColorEditor(DefaultId:=LABEL_TEXT_COLOR)> _
    Public Property LabelColor As String

    <DataVizFontNameEditor> _
    Public Property LabelFontName As String

    <DataVizFontSizeEditor> _
    Public Property LabelFontSize As String

    ''' <summary>
    ''' Reads Position, Visible and three label settings from Target.Style.Legend, which must be
    ''' non-Nothing, as must its Labels.
    ''' </summary>
    Public Overrides Sub Load()
        Position = Target.Style.Legend.Position
        Visible = Target.Style.Legend.Visible
        LabelColor = Target.Style.Legend.Labels.Color
        LabelFontName = Target.Style.Legend.Labels.FontName
        LabelFontSize = Target.Style.Legend.Labels.FontSize
    End Sub

    ''' <summary>
    ''' The With block evaluates Target.Style.Legend once and writes the same five members that Load
    ''' reads.
    ''' </summary>
    Public Overrides Sub Save()
        With Target.Style.Legend
            .Position = Position
            .Visible = Visible
            .Labels.Color = LabelColor
            .Labels.FontName = LabelFontName
            .Labels.FontSize = LabelFontSize
        End With
    End Sub
End Class
End Namespace
