' Defines the chart canvas element, its toolbox entry, a feature base that reads query templates,
' and the tree of style classes that describe how the chart looks. Chart carries two kinds of
' settings: what the dataset is built from (anchor, condition and category, legend and value
' fields) and how the element behaves and looks (flags, size, cache expiration, and a ChartStyle
' root). ChartStyle composes the area, title, legend, plot area, axis and series style objects.
' Each of these creates its nested parts with defaults, so a new Chart already has a complete
' style tree. ChartFeature wraps a Chart target and builds its own query service client when it is
' constructed, which GetQueryTemplates then calls.
Imports LorroZa.Services.Canvas.Charts
Imports LorroZa.Services.Queries
Imports LorroZa.Services.Canvas
Imports LorroZa.Web.UI.Canvas.Design
Imports System.Web.Mvc

Namespace Charts

    ''' <summary>
    ''' Canvas element describing one chart. The list properties and Anchor start as empty
    ''' instances, so callers can add fields without null checks, while Condition starts as Nothing
    ''' until it is assigned.
    ''' </summary>
    Public Class Chart
        Inherits CachedElement

        ''' <summary>
        ''' Overwritten in the constructor with the current ClientEnvironment.EntityTemplateId, so
        ''' the Int32 default of zero only lasts until construction finishes.
        ''' </summary>
        Public Property TemplateId As Int32

        ''' <summary>
        ''' Gets or sets the type of chart
        ''' </summary>
        ''' <value>possible values ['column', 'pie', 'line']</value>
        ''' <returns>type of chart</returns>
        Public Property SeriesType As String = "column"

        ''' <summary>
        ''' Gets or sets a set of fields the define the Anchor of the dataset
        ''' </summary>
        ''' <value>Collection of fields</value>
        ''' <returns>Collection of fields</returns>
        Public Property Anchor As AnchorDTO = New AnchorDTO()

        ''' <summary>
        ''' Gets or sets the condition of the dataset
        ''' </summary>
        ''' <value>condition</value>
        ''' <returns>condition</returns>
        Public Property Condition As Queries.ConditionUIO

        ''' <summary>
        ''' Gets or sets a set of fields the define the Categories of the dataset
        ''' </summary>
        ''' <value>Collection of fields</value>
        ''' <returns>Collection of fields</returns>
        Public Property CategoryFields As List(Of CategoryFieldDTO) = New List(Of CategoryFieldDTO)()

        ''' <summary>
        ''' Gets or sets a set o fields that define the Legends of the dataset
        ''' </summary>
        ''' <value>Collection of fields</value>
        ''' <returns>Collection of fields</returns>
        Public Property LegendFields As List(Of LegendFieldDTO) = New List(Of LegendFieldDTO)()

        ''' <summary>
        ''' Gets or sets a set o fields that define the Values of the dataset
        ''' </summary>
        ''' <value>Collection of fields</value>
        ''' <returns>Collection of fields</returns>
        Public Property ValueFields As List(Of ValueFieldDTO) = New List(Of ValueFieldDTO)()

        ''' <summary>
        ''' The four action menu and information bar flags, ShowCacheInfo and Style carry
        ''' MapsToAttribute. EnforceSecurity, UseEntityContext, Data and Context do not.
        ''' </summary>
        <MapsToAttribute()> _
        Public Property ActionMenuVisible As Boolean
        <MapsToAttribute()> _
        Public Property ActionMenuRefresh As Boolean
        <MapsToAttribute()> _
        Public Property InformationBarVisible As Boolean
        <MapsToAttribute()> _
        Public Property InformationBarRefresh As Boolean
        ''' <summary>
        ''' Set explicitly to False, which is the same as the Boolean default. Cache details stay
        ''' hidden unless they are turned on.
        ''' </summary>
        <MapsToAttribute()> _
        Public Property ShowCacheInfo As Boolean = False
        ''' <summary>
        ''' Security enforcement starts on and entity context use starts off. A caller must switch
        ''' either one deliberately.
        ''' </summary>
        Public Property EnforceSecurity As Boolean = True
        Public Property UseEntityContext As Boolean = False

        ''' <summary>
        ''' Built with a full tree of defaults. For example, Style.Legend.Labels.FontName reads
        ''' "Arial" and Style.Title.Text reads "Chart" on a freshly constructed Chart.
        ''' </summary>
        <MapsToAttribute()> _
        Public Property Style As ChartStyle = New ChartStyle()
        ''' <summary>
        ''' Data and Context start as empty DTO instances rather than Nothing, so reading their
        ''' members right after construction does not fail on a null reference.
        ''' </summary>
        Public Property Data As ChartDataDTO = New ChartDataDTO()
        Public Property Context As ElementContextDTO = New ElementContextDTO()


        ''' <summary>
        ''' Sets this element's defaults on top of whatever CachedElement set before this body runs.
        ''' </summary>
        Public Sub New()
            ' CacheExpiration is inherited from CachedElement, and 120 is the value every new
            ' Chart starts with.
            Me.CacheExpiration = 120
            ' A new chart is 300 wide by 200 high.
            Me.Height = 200
            Me.Width = 300

            ' ComponentName and ComponentScript pair this element with the dotted client-side
            ' script name on the next lines.
            Me.ComponentName = "Chart"
            ' Reads the shared ClientEnvironment once, at construction. A later change to
            ' EntityTemplateId does not reach Chart instances that already exist.
            Me.TemplateId = LorroZa.Client.Shared.ClientEnvironment.EntityTemplateId
            Me.ComponentScript = "PDJS.Canvas.Core.Charts.Chart"
        End Sub

    End Class

    ''' <summary>
    ''' Toolbox entry for the Chart element, typed through ToolBoxElementValidated(Of Chart).
    ''' </summary>
    Public Class ToolBoxChart
        Inherits ToolBoxElementValidated(Of Chart)


        Public Sub New()
            ' Passes the base constructor the name "Chart", the image file "chart_area.png" and
            ' "Charts". All three are fixed strings.
            MyBase.New("Chart", "chart_area.png", "Charts")
        End Sub

    End Class

    ''' <summary>
    ''' Feature typed on Chart, so Target is a Chart and members such as SeriesType can be read
    ''' without a cast.
    ''' </summary>
    Public Class ChartFeature
        Inherits FeatureSets.Feature(Of Chart)
        ''' <summary>
        ''' Starts as Nothing and is replaced in the constructor. Each feature instance owns its own
        ''' client rather than receiving one from outside.
        ''' </summary>
        Private _queryService As Services.Queries.IQueryService = Nothing
        Private _queryTemplates As List(Of TemplateDTO) = New List(Of TemplateDTO)

        ''' <summary>
        ''' The base constructor runs first with the target context, and only then is the query
        ''' client created.
        ''' </summary>
        Public Sub New(context As FeatureSets.TargetContext)
            MyBase.New(context)
            _queryService = New Services.Queries.QueryServiceClient()

        End Sub

        ''' <summary>
        ''' JsonIgnore keeps the service client out of any Newtonsoft.Json serialization of the
        ''' feature.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Protected ReadOnly Property QueryService As IQueryService
            Get
                Return _queryService
            End Get
        End Property

        ''' <summary>
        ''' Derived from Target on every read rather than stored, and marked JsonIgnore so it is not
        ''' written out alongside the target.
        ''' </summary>
        <Newtonsoft.Json.JsonIgnore()>
        Protected ReadOnly Property IsPie As Boolean
            Get
                ' Compares against the literal "pie". With the default "column", or with "line",
                ' the result is False.
                Return Me.Target.SeriesType = "pie"
            End Get
        End Property

        ''' <summary>
        ''' Calls the query service on every invocation and does not fill or read _queryTemplates.
        ''' If the response reports an error, the result is an empty list rather than an exception,
        ''' so an error and an empty template set look the same to the caller.
        ''' </summary>
        Protected Function GetQueryTemplates() As List(Of TemplateDTO)
            ' A new list is built per call, so callers may add to or remove from it without
            ' affecting later calls.
            Dim templates As List(Of TemplateDTO) = New List(Of TemplateDTO)
            Dim response = QueryService.GetTemplates()

            ' When HasError is set, response.Data is never read.
            If Not response.HasError Then
                ' Copies each item from response.Data into the new list. The list is new, but the
                ' TemplateDTO objects are the same references the response held.
                For Each template As TemplateDTO In response.Data
                    templates.Add(template)
                Next
            End If

            Return templates
        End Function
    End Class

    ''' <summary>
    ''' Adds no members of its own to AxisStyle. It gives ChartStyle.CategoryAxis its own distinct
    ''' type.
    ''' </summary>
    Public Class CategoryAxisStyle
        Inherits AxisStyle

        Public Sub New()
            ' Only forwards to the parameterless AxisStyle constructor.
            MyBase.New()
        End Sub
    End Class

    ''' <summary>
    ''' Style of the outer chart area. Both colors default to Nothing, the border to width 0 with
    ''' style "solid", and the margin to 0.
    ''' </summary>
    Public Class ChartAreaStyle

        Private _BackColor As String
        Private _BorderColor As String
        ''' <summary>
        ''' With the border width at 0, the "solid" default only matters once a width is set.
        ''' </summary>
        Private _BorderWidth As Integer = 0
        Private _BorderStyle As String = "solid"
        Private _Margin As Integer = 0

        Public Property BackColor As String
            Get
                Return Me._BackColor
            End Get
            Set(ByVal value As String)
                Me._BackColor = value
            End Set
        End Property

        Public Property BorderColor As String
            Get
                Return Me._BorderColor
            End Get
            Set(ByVal value As String)
                Me._BorderColor = value
            End Set
        End Property

        Public Property BorderWidth As Integer
            Get
                Return Me._BorderWidth
            End Get
            Set(ByVal value As Integer)
                Me._BorderWidth = value
            End Set
        End Property

        Public Property BorderStyle As String
            Get
                Return Me._BorderStyle
            End Get
            Set(ByVal value As String)
                Me._BorderStyle = value
            End Set
        End Property

        Public Property Margin As Integer
            Get
                Return Me._Margin
            End Get
            Set(ByVal value As Integer)
                Me._Margin = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Legend settings, placed at "bottom" and visible by default, with border and label styles
    ''' nested inside.
    ''' </summary>
    Public Class LegendStyle


        Private _Position As String = "bottom"
        Private _Visible As Boolean = True

        ''' <summary>
        ''' Created eagerly, so Legend.Border.Width reads 0 and Legend.Labels.FontSize reads "12px"
        ''' without null checks. The setters can still assign Nothing.
        ''' </summary>
        Private _Border As LegendBorderStyle = New LegendBorderStyle()
        Private _Labels As LegendLabelStyle = New LegendLabelStyle()

        Public Sub New()

        End Sub

        Public Property Position As String
            Get
                Return Me._Position
            End Get
            Set(ByVal value As String)
                Me._Position = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return Me._Visible
            End Get
            Set(ByVal value As Boolean)
                Me._Visible = value
            End Set
        End Property

        Public Property Border As LegendBorderStyle
            Get
                Return Me._Border
            End Get
            Set(ByVal value As LegendBorderStyle)
                Me._Border = value
            End Set
        End Property

        Public Property Labels As LegendLabelStyle
            Get
                Return Me._Labels
            End Get
            Set(ByVal value As LegendLabelStyle)
                Me._Labels = value
            End Set
        End Property

        ''' <summary>
        ''' Legend border with a Nothing color and a width of 0. The Int32 property and Integer
        ''' field are the same type in Visual Basic.
        ''' </summary>
        Public Class LegendBorderStyle

            Private _Color As String
            Private _Width As Integer = 0

            Public Property Color As String
                Get
                    Return Me._Color
                End Get
                Set(ByVal value As String)
                    Me._Color = value
                End Set
            End Property

            Public Property Width As Int32
                Get
                    Return Me._Width
                End Get
                Set(ByVal value As Int32)
                    Me._Width = value
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Legend label font. The size is kept as a string that includes its unit, "12px", not as a
        ''' number.
        ''' </summary>
        Public Class LegendLabelStyle


            Private _Color As String
            Private _FontName As String = "Arial"
            Private _FontSize As String = "12px"

            Public Sub New()

            End Sub
            Public Property Color As String
                Get
                    Return Me._Color
                End Get
                Set(ByVal value As String)
                    Me._Color = value
                End Set
            End Property

            Public Property FontName As String
                Get
                    Return Me._FontName
                End Get
                Set(ByVal value As String)
                    Me._FontName = value
                End Set
            End Property

            Public Property FontSize As String
                Get
                    Return Me._FontSize
                End Get
                Set(ByVal value As String)
                    Me._FontSize = value
                End Set
            End Property

        End Class

    End Class

    ''' <summary>
    ''' Style applied to the data series: point labels, tooltips and a gradient that starts as
    ''' "none".
    ''' </summary>
    Public Class SeriesStyle
        ''' <summary>
        ''' Both nested objects are created here, so Series.Labels and Series.Tooltip are never
        ''' Nothing unless a caller assigns Nothing.
        ''' </summary>
        Private _Labels As SeriesLabel = New SeriesLabel()
        Private _Tooltip As SeriesTooltip = New SeriesTooltip()
        Private _Gradient As String = "none"

        Public Property Labels As SeriesLabel
            Get
                Return Me._Labels
            End Get
            Set(ByVal value As SeriesLabel)
                Me._Labels = value
            End Set
        End Property

        Public Property Tooltip As SeriesTooltip
            Get
                Return Me._Tooltip
            End Get
            Set(ByVal value As SeriesTooltip)
                Me._Tooltip = value
            End Set
        End Property

        Public Property Gradient As String
            Get
                Return Me._Gradient
            End Get
            Set(ByVal value As String)
                Me._Gradient = value
            End Set
        End Property

        ''' <summary>
        ''' Per-point series labels, hidden by default (Visible is False), with no background or
        ''' border color, width 0 and padding 0.
        ''' </summary>
        Public Class SeriesLabel

            Public Sub New()

            End Sub

            ''' <summary>
            ''' Assigning Nothing explicitly is the same as the String default. Color has no
            ''' initializer and is also Nothing.
            ''' </summary>
            Private _BackColor As String = Nothing
            Private _BorderColor As String = Nothing
            Private _BorderWidth As Int32 = 0
            Private _Color As String
            Private _FontName As String = "Arial"
            Private _FontSize As String = "12px"
            Private _Padding As Int32 = 0
            ''' <summary>
            ''' SeriesTooltip defaults to visible, but labels must be switched on before any of
            ''' these settings show.
            ''' </summary>
            Private _Visible As Boolean = False
            Public Property BackColor As String
                Get
                    Return Me._BackColor
                End Get
                Set(ByVal value As String)
                    Me._BackColor = value
                End Set
            End Property

            Public Property BorderColor As String
                Get
                    Return Me._BorderColor
                End Get
                Set(ByVal value As String)
                    Me._BorderColor = value
                End Set
            End Property

            Public Property BorderWidth As Int32
                Get
                    Return Me._BorderWidth
                End Get
                Set(ByVal value As Int32)
                    Me._BorderWidth = value
                End Set
            End Property

            Public Property Color As String
                Get
                    Return Me._Color
                End Get
                Set(ByVal value As String)
                    Me._Color = value
                End Set
            End Property

            Public Property FontName As String
                Get
                    Return Me._FontName
                End Get
                Set(ByVal value As String)
                    Me._FontName = value
                End Set
            End Property

            Public Property FontSize As String
                Get
                    Return Me._FontSize
                End Get
                Set(ByVal value As String)
                    Me._FontSize = value
                End Set
            End Property

            Public Property Padding As Int32
                Get
                    Return Me._Padding
                End Get
                Set(ByVal value As Int32)
                    Me._Padding = value
                End Set
            End Property

            Public Property Visible As Boolean
                Get
                    Return Me._Visible
                End Get
                Set(ByVal value As Boolean)
                    Me._Visible = value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Tooltip style with the same members as SeriesLabel but different defaults: a border
        ''' width of 1 instead of 0, and visible instead of hidden.
        ''' </summary>
        Public Class SeriesTooltip


            Private _BackColor As String
            Private _BorderColor As String
            ''' <summary>
            ''' The only default border width of 1 in this file. Every other border width starts at
            ''' 0.
            ''' </summary>
            Private _BorderWidth As Int32 = 1
            Private _Color As String
            Private _FontName As String = "Arial"
            Private _FontSize As String = "12px"
            Private _Padding As Int32 = 0
            Private _Visible As Boolean = True

            Public Property BackColor As String
                Get
                    Return Me._BackColor
                End Get
                Set(ByVal value As String)
                    Me._BackColor = value
                End Set
            End Property

            Public Property BorderColor As String
                Get
                    Return Me._BorderColor
                End Get
                Set(ByVal value As String)
                    Me._BorderColor = value
                End Set
            End Property

            Public Property BorderWidth As Int32
                Get
                    Return Me._BorderWidth
                End Get
                Set(ByVal value As Int32)
                    Me._BorderWidth = value
                End Set
            End Property

            Public Property Color As String
                Get
                    Return Me._Color
                End Get
                Set(ByVal value As String)
                    Me._Color = value
                End Set
            End Property

            Public Property FontName As String
                Get
                    Return Me._FontName
                End Get
                Set(ByVal value As String)
                    Me._FontName = value
                End Set
            End Property

            Public Property FontSize As String
                Get
                    Return Me._FontSize
                End Get
                Set(ByVal value As String)
                    Me._FontSize = value
                End Set
            End Property

            Public Property Padding As Int32
                Get
                    Return Me._Padding
                End Get
                Set(ByVal value As Int32)
                    Me._Padding = value
                End Set
            End Property

            Public Property Visible As Boolean
                Get
                    Return Me._Visible
                End Get
                Set(ByVal value As Boolean)
                    Me._Visible = value
                End Set
            End Property

        End Class

    End Class

    ''' <summary>
    ''' Root of a chart's appearance. All seven branches are created at construction, so a path such
    ''' as Style.Series.Tooltip.Visible resolves to True on a new instance.
    ''' </summary>
    Public Class ChartStyle

        ''' <summary>
        ''' CategoryAxisStyle and ValueAxisStyle are separate types, so the two axes can be set
        ''' independently.
        ''' </summary>
        Private _CategoryAxis As CategoryAxisStyle = New CategoryAxisStyle()
        Private _ChartArea As ChartAreaStyle = New ChartAreaStyle()
        Private _Title As ChartTitleStyle = New ChartTitleStyle()
        Private _Legend As LegendStyle = New LegendStyle()
        Private _PlotArea As PlotAreaStyle = New PlotAreaStyle()
        Private _ValueAxis As ValueAxisStyle = New ValueAxisStyle()
        Private _Series As SeriesStyle = New SeriesStyle()

        Public Property CategoryAxis As CategoryAxisStyle
            Get
                Return Me._CategoryAxis
            End Get
            Set(ByVal value As CategoryAxisStyle)
                Me._CategoryAxis = value
            End Set
        End Property

        Public Property ChartArea As ChartAreaStyle
            Get
                Return Me._ChartArea
            End Get
            Set(ByVal value As ChartAreaStyle)
                Me._ChartArea = value
            End Set
        End Property

        Public Property Title As ChartTitleStyle
            Get
                Return Me._Title
            End Get
            Set(ByVal value As ChartTitleStyle)
                Me._Title = value
            End Set
        End Property

        Public Property Legend As LegendStyle
            Get
                Return Me._Legend
            End Get
            Set(ByVal value As LegendStyle)
                Me._Legend = value
            End Set
        End Property

        Public Property PlotArea As PlotAreaStyle
            Get
                Return Me._PlotArea
            End Get
            Set(ByVal value As PlotAreaStyle)
                Me._PlotArea = value
            End Set
        End Property

        Public Property ValueAxis As ValueAxisStyle
            Get
                Return Me._ValueAxis
            End Get
            Set(ByVal value As ValueAxisStyle)
                Me._ValueAxis = value
            End Set
        End Property

        Public Property Series As SeriesStyle
            Get
                Return Me._Series
            End Get
            Set(ByVal value As SeriesStyle)
                Me._Series = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Chart title settings. By default the text is "Chart", centered at the top, visible, in 12px
    ''' Arial, with a Nothing color.
    ''' </summary>
    Public Class ChartTitleStyle


        Private _Align As String = "center"
        Private _FontName As String = "Arial"
        Private _FontSize As String = "12px"
        Private _Position As String = "top"
        ''' <summary>
        ''' The same "Chart" string is used for ComponentName, so a new element's title and
        ''' component name match until one of them is changed.
        ''' </summary>
        Private _Text As String = "Chart"
        Private _Visible As Boolean = True
        Private _Color As String

        Public Property Align As String
            Get
                Return Me._Align
            End Get
            Set(ByVal value As String)
                Me._Align = value
            End Set
        End Property

        Public Property FontName As String
            Get
                Return Me._FontName
            End Get
            Set(ByVal value As String)
                Me._FontName = value
            End Set
        End Property

        Public Property FontSize As String
            Get
                Return Me._FontSize
            End Get
            Set(ByVal value As String)
                Me._FontSize = value
            End Set
        End Property

        Public Property Position As String
            Get
                Return Me._Position
            End Get
            Set(ByVal value As String)
                Me._Position = value
            End Set
        End Property

        Public Property Text As String
            Get
                Return Me._Text
            End Get
            Set(ByVal value As String)
                Me._Text = value
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return Me._Visible
            End Get
            Set(ByVal value As Boolean)
                Me._Visible = value
            End Set
        End Property

        Public Property Color As String
            Get
                Return Me._Color
            End Get
            Set(ByVal value As String)
                Me._Color = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Groups the chart area, plot area and title styles. These are its own new instances, not
    ''' shared with any ChartStyle.
    ''' </summary>
    Public Class GeneralStyle


        ''' <summary>
        ''' Each GeneralStyle creates fresh defaults here, matching what a new ChartStyle creates
        ''' for the same three parts.
        ''' </summary>
        Private _ChartArea As ChartAreaStyle = New ChartAreaStyle()
        Private _PlotArea As PlotAreaStyle = New PlotAreaStyle()
        Private _Title As ChartTitleStyle = New ChartTitleStyle()


        Public Property ChartArea As ChartAreaStyle
            Get
                Return Me._ChartArea
            End Get
            Set(ByVal value As ChartAreaStyle)
                Me._ChartArea = value
            End Set
        End Property

        Public Property PlotArea As PlotAreaStyle
            Get
                Return Me._PlotArea
            End Get
            Set(ByVal value As PlotAreaStyle)
                Me._PlotArea = value
            End Set
        End Property

        Public Property Title As ChartTitleStyle
            Get
                Return Me._Title
            End Get
            Set(ByVal value As ChartTitleStyle)
                Me._Title = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Style of the inner plotting region. Both colors default to Nothing and the border width to
    ''' 0.
    ''' </summary>
    Public Class PlotAreaStyle

        Private _BackColor As String
        Private _BorderColor As String
        Private _BorderWidth As Int32 = 0

        Public Property BackColor As String
            Get
                Return Me._BackColor
            End Get
            Set(ByVal value As String)
                Me._BackColor = value
            End Set
        End Property

        Public Property BorderColor As String
            Get
                Return Me._BorderColor
            End Get
            Set(ByVal value As String)
                Me._BorderColor = value
            End Set
        End Property

        Public Property BorderWidth As Int32
            Get
                Return Me._BorderWidth
            End Get
            Set(ByVal value As Int32)
                Me._BorderWidth = value
            End Set
        End Property

    End Class

End Namespace
