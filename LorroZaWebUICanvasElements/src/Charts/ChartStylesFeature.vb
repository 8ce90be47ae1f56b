Imports LorroZa.Services.Canvas.Charts
Imports LorroZa.Web.UI.Canvas.Elements.Charts.Editors
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors

Namespace Charts
    ''' <summary>
    ''' Shows a chart's title, chart-area and plot-area styling as editable properties. Each
    ''' property carries an editor attribute and an Order that sets its place within its group. Load
    ''' copies the values from Target.Style into plain backing fields, and Save writes those same
    ''' fields back into the same style object. The setters do no checking, so whatever an editor or
    ''' Load stores is what Save writes. SetInitializationData adds one extra entry to the
    ''' dictionary it is given: a fixed list of chart series types under the key "seriesTypes".
    ''' </summary>
    <ResourceResolvers.ResourceAssignment(GetType(CanvasRx), "Chart")>
    Public Class ChartStylesFeature
        Inherits ChartFeature

        ''' <summary>
        ''' These are theme colour IDs passed to ColorEditor as DefaultID. Attribute arguments must
        ''' be constant expressions, which is why these are Const.
        ''' </summary>
        Private Const TITLE_TEXT_COLOR As String = "veldemex-theme-canvas-chart-title-text-color"
        ''' <summary>
        ''' Together with TITLE_TEXT_COLOR, these constants give each colour property its own
        ''' default ID, and only the ColorEditor attributes use them; the font, alignment, width and
        ''' margin editors get no default from this class.
        ''' </summary>
        Private Const AREA_BACK_COLOR As String = "veldemex-theme-canvas-chart-area-back-color"
        Private Const AREA_BORDER_COLOR As String = "veldemex-theme-canvas-chart-area-border-color"
        Private Const PLOT_BACK_COLOR As String = "veldemex-theme-canvas-chart-plot-back-color"
        Private Const PLOT_BORDER_COLOR As String = "veldemex-theme-canvas-chart-plot-border-color"

        ''' <summary>
        ''' Only passes the context to ChartFeature and fills in no property. Until Load runs, the
        ''' string properties are Nothing, the Integer ones are 0 and TitleVisible is False.
        ''' </summary>
        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        Private _TitleColor As String
        ''' <summary>
        ''' Order restarts at 1 in each of the title, chart area and plot area groups, so the values
        ''' repeat across the class.
        ''' </summary>
        <Modifiers.Order(1)>
        <ColorEditor(DefaultID:=TITLE_TEXT_COLOR)>
        Public Property TitleColor As String
            Get
                Return _TitleColor
            End Get
            Set(value As String)
                _TitleColor = value
            End Set
        End Property

        Private _TitleFontName As String
        <Modifiers.Order(2)>
        <DataVizFontNameEditor>
        Public Property TitleFontName As String
            Get
                Return _TitleFontName
            End Get
            Set(value As String)
                _TitleFontName = value
            End Set
        End Property

        ''' <summary>
        ''' Font size is kept as a String, like font name. Load and Save therefore copy it unchanged
        ''' without parsing, so a value such as "14" or "14px" goes through as written.
        ''' </summary>
        Private _TitleFontSize As String
        <Modifiers.Order(3)>
        <DataVizFontSizeEditor>
        Public Property TitleFontSize As String
            Get
                Return _TitleFontSize
            End Get
            Set(value As String)
                _TitleFontSize = value
            End Set
        End Property

        ''' <summary>
        ''' TitlePosition uses the vertical-alignment editor and maps to Title.Position. TitleAlign,
        ''' below, uses the horizontal editor and maps to Title.Align.
        ''' </summary>
        Private _TitlePosition As String
        <Modifiers.Order(4)>
        <DataVizVAlignEditor>
        Public Property TitlePosition As String
            Get
                Return _TitlePosition
            End Get
            Set(value As String)
                _TitlePosition = value
            End Set
        End Property

        Private _TitleAlign As String
        <Modifiers.Order(5)>
        <DataVizHAlignEditor>
        Public Property TitleAlign As String
            Get
                Return _TitleAlign
            End Get
            Set(value As String)
                _TitleAlign = value
            End Set
        End Property

        ''' <summary>
        ''' Being a Boolean, this reads False rather than Nothing before Load. A Save before any
        ''' Load would therefore hide the title.
        ''' </summary>
        Private _TitleVisible As Boolean
        <Modifiers.Order(6)>
        <BooleanEditor>
        Public Property TitleVisible As Boolean
            Get
                Return _TitleVisible
            End Get
            Set(value As Boolean)
                _TitleVisible = value
            End Set
        End Property

        Private _AreaBackColor As String
        <Modifiers.Order(1)>
        <ColorEditor(DefaultID:=AREA_BACK_COLOR)>
        Public Property AreaBackColor As String
            Get
                Return _AreaBackColor
            End Get
            Set(value As String)
                _AreaBackColor = value
            End Set
        End Property

        Private _AreaBorderColor As String
        <Modifiers.Order(2)>
        <ColorEditor(DefaultID:=AREA_BORDER_COLOR)>
        Public Property AreaBorderColor As String
            Get
                Return _AreaBorderColor
            End Get
            Set(value As String)
                _AreaBorderColor = value
            End Set
        End Property

        ''' <summary>
        ''' The chart area has border width, dash style and margin here. The plot area panel has
        ''' only colours and border width.
        ''' </summary>
        Private _AreaBorderWidth As Integer
        <Modifiers.Order(3)>
        <DataVizBorderWidthEditor>
        Public Property AreaBorderWidth As Integer
            Get
                Return _AreaBorderWidth
            End Get
            Set(value As Integer)
                _AreaBorderWidth = value
            End Set
        End Property

        ''' <summary>
        ''' The border style is a String chosen through the dash-type editor, while the width beside
        ''' it is an Integer. Save writes the two on their own, with no link between them.
        ''' </summary>
        Private _AreaBorderStyle As String
        <Modifiers.Order(4)>
        <DataVizDashTypeEditor>
        Public Property AreaBorderStyle As String
            Get
                Return _AreaBorderStyle
            End Get
            Set(value As String)
                _AreaBorderStyle = value
            End Set
        End Property

        Private _AreaMargin As Integer
        ''' <summary>
        ''' The editor bounds the margin to 0 through 50. Load copies the stored value as it is,
        ''' without clamping.
        ''' </summary>
        <Modifiers.Order(5)>
        <IntegerEditor(MinValue:=0, MaxValue:=50)>
        Public Property AreaMargin As Integer
            Get
                Return _AreaMargin
            End Get
            Set(value As Integer)
                _AreaMargin = value
            End Set
        End Property

        Private _PlotAreaBackColor As String
        <Modifiers.Order(1)>
        <ColorEditor(DefaultID:=PLOT_BACK_COLOR)>
        Public Property PlotAreaBackColor As String
            Get
                Return _PlotAreaBackColor
            End Get
            Set(value As String)
                _PlotAreaBackColor = value
            End Set
        End Property

        Private _PlotAreaBorderColor As String
        <Modifiers.Order(2)>
        <ColorEditor(DefaultID:=PLOT_BORDER_COLOR)>
        Public Property PlotAreaBorderColor As String
            Get
                Return _PlotAreaBorderColor
            End Get
            Set(value As String)
                _PlotAreaBorderColor = value
            End Set
        End Property

        ''' <summary>
        ''' Uses the same border-width editor type as AreaBorderWidth, so the two widths are edited
        ''' the same way even though they are stored under different style objects.
        ''' </summary>
        Private _PlotAreaBorderWidth As Integer
        <Modifiers.Order(3)>
        <DataVizBorderWidthEditor>
        Public Property PlotAreaBorderWidth As Integer
            Get
                Return _PlotAreaBorderWidth
            End Get
            Set(value As Integer)
                _PlotAreaBorderWidth = value
            End Set
        End Property

        ''' <summary>
        ''' Overwrites every property with the current style values, which drops any edits made
        ''' since the last Load. Right after it, each property holds exactly what Target.Style held.
        ''' </summary>
        Public Overrides Sub Load()
            ' Both Load and Save read and write through the object that Target.Style returns.
            Dim style = Target.Style
            ' Title, then chart area, then plot area. The order within each group does not matter,
            ' because each assignment only stores a field and no setter reads another property.
            TitleAlign = style.Title.Align
            TitleColor = style.Title.Color
            TitleFontName = style.Title.FontName
            TitleFontSize = style.Title.FontSize
            TitlePosition = style.Title.Position
            TitleVisible = style.Title.Visible

            AreaBackColor = style.ChartArea.BackColor
            AreaBorderColor = style.ChartArea.BorderColor
            AreaBorderStyle = style.ChartArea.BorderStyle
            AreaBorderWidth = style.ChartArea.BorderWidth
            AreaMargin = style.ChartArea.Margin

            PlotAreaBackColor = style.PlotArea.BackColor
            PlotAreaBorderColor = style.PlotArea.BorderColor
            PlotAreaBorderWidth = style.PlotArea.BorderWidth
        End Sub

        ''' <summary>
        ''' Writes all fourteen properties back, changed or not. A property that was never loaded or
        ''' edited therefore replaces the stored value with Nothing, 0 or False.
        ''' </summary>
        Public Overrides Sub Save()
            Dim style = Target.Style
            style.Title.Align = TitleAlign
            style.Title.Color = TitleColor
            style.Title.FontName = TitleFontName
            style.Title.FontSize = TitleFontSize
            style.Title.Position = TitlePosition
            ' Every title field is saved whatever TitleVisible is, so hiding the title keeps its
            ' other settings stored.
            style.Title.Visible = TitleVisible

            style.ChartArea.BackColor = AreaBackColor
            style.ChartArea.BorderColor = AreaBorderColor
            style.ChartArea.BorderStyle = AreaBorderStyle
            ' Both Integer values are written exactly as held, with no range check here. Any bound
            ' comes only from the editors, such as the 0 through 50 limit on the margin.
            style.ChartArea.BorderWidth = AreaBorderWidth
            style.ChartArea.Margin = AreaMargin

            ' The plot area gets only colours and a width. Any other plot-area settings in the
            ' style object are left as they were.
            style.PlotArea.BackColor = PlotAreaBackColor
            style.PlotArea.BorderColor = PlotAreaBorderColor
            style.PlotArea.BorderWidth = PlotAreaBorderWidth
        End Sub

        ''' <summary>
        ''' The style properties add nothing to the initialization data; this feature contributes
        ''' only the series type list.
        ''' </summary>
        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            AddSeriesTypeList(data)
        End Sub

        ''' <summary>
        ''' Each item pairs a display label with a lowercase series type value; for example,
        ''' "Column" stores "column".
        ''' </summary>
        Private Sub AddSeriesTypeList(data As Dictionary(Of String, Object))
            ' The items are built in label order Area, Bar, Column and Line. The list is rebuilt
            ' on each call, so no instance is shared between dictionaries.
            Dim seriesTypes As New EditorList From {
                New EditorListItem("Area", "area"),
                New EditorListItem("Bar", "bar"),
                New EditorListItem("Column", "column"),
                New EditorListItem("Line", "line")
            }
            ' Dictionary.Add throws if "seriesTypes" is already a key, so this can run only once
            ' per dictionary.
            data.Add("seriesTypes", seriesTypes)
        End Sub

    End Class
End Namespace
