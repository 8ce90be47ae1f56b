' Two feature classes let editors change a chart's settings. ChartSettingsFeature covers the
' chart's element context, action menu, information bar, cache and security settings;
' GeneralStyleFeature covers the title, chart area and plot area styles. Each class keeps its own
' copy of the values in private fields: Load copies them in from Target, the editors change the
' properties, and Save writes them back. Save only copies the fields, so calling Save without a
' prior Load writes default values (Nothing, 0, False) over the target. ChartSettingsFeature also
' supplies the "depths" choice list, built from the maximum ancestor depth that QueryService
' reports.
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports LorroZa.Web.UI.FeatureSets.Editors.Modifiers
Imports LorroZa.Web.UI.FeatureSets.ResourceResolvers

Imports LorroZa.Web.UI.Canvas.Elements.Charts.Editors
Imports LorroZa.Web.UI.Canvas.Elements.Editors

Namespace Charts

    ''' <summary>
    ''' Works on the chart exposed as Target by the ChartFeature base, including its Context object
    ''' for depth, entity id and scope.
    ''' </summary>
    <MacroEditor(Script:="LorroZa.Web.UI.Canvas.Charts.ChartSettingsFeature")>
    <ResourceAssignment(GetType(Global.CanvasRx), "Chart")>
    Public Class ChartSettingsFeature
        Inherits ChartFeature

#Region "Script Aligned Properties"

        ''' <summary>
        ''' Nullable so that a missing entity id survives the round trip: Load and Save pass Nothing
        ''' through unchanged.
        ''' </summary>
        Private _ContextEntityID As Nullable(Of Integer)
        Private _ContextDepth As Integer
        ''' <summary>
        ''' Kept as a plain Integer; Save converts it to ElementContextScope, so it holds that
        ''' enum's underlying value.
        ''' </summary>
        Private _ContextScope As Integer

        Private _ActionMenuVisible As Boolean
        Private _ActionMenuRefresh As Boolean
        Private _InformationBarVisible As Boolean
        Private _InformationBarRefresh As Boolean
        ''' <summary>
        ''' Backs CacheExpiration on the target; the names differ, but Load and Save map one onto
        ''' the other without changing the value.
        ''' </summary>
        Private _CacheDuration As Integer
        Private _EnforceSecurity As Boolean

#End Region

#Region "Constructors"

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

#End Region

#Region "Feature Properties"

        <MapErrorCodes(ErrorCodes.ItemContextCanvasInvalid)>
        <StringEditor()>
        Public Property ContextEntityID As Nullable(Of Integer)
            Get
                Return _ContextEntityID
            End Get
            Set(value As Nullable(Of Integer))
                _ContextEntityID = value
            End Set
        End Property

        ''' <summary>
        ''' ListID "depths" must match the key that SetInitializationData adds to the data
        ''' dictionary, because that entry supplies this editor's choices.
        ''' </summary>
        <ListEditor(ListID:="depths")>
        Public Property ContextDepth As Integer
            Get
                Return _ContextDepth
            End Get
            Set(value As Integer)
                _ContextDepth = value
            End Set
        End Property

        ''' <summary>
        ''' Edited as an integer here and cast to the scope enum only in Save.
        ''' </summary>
        <ScopeEditor()>
        Public Property ContextScope As Integer
            Get
                Return _ContextScope
            End Get
            Set(value As Integer)
                _ContextScope = value
            End Set
        End Property

        ''' <summary>
        ''' Order 1 places this flag ahead of the Order 2 refresh flag; the information bar pair
        ''' repeats the same 1/2 ordering.
        ''' </summary>
        <BooleanEditor(Order:=1)>
        Public Property ActionMenuVisible As Boolean
            Get
                Return _ActionMenuVisible
            End Get
            Set(value As Boolean)
                _ActionMenuVisible = value
            End Set
        End Property

        <BooleanEditor(Order:=2)>
        Public Property ActionMenuRefresh As Boolean
            Get
                Return _ActionMenuRefresh
            End Get
            Set(value As Boolean)
                _ActionMenuRefresh = value
            End Set
        End Property

        <BooleanEditor(Order:=1)>
        Public Property InformationBarVisible As Boolean
            Get
                Return _InformationBarVisible
            End Get
            Set(value As Boolean)
                _InformationBarVisible = value
            End Set
        End Property

        <BooleanEditor(Order:=2)>
        Public Property InformationBarRefresh As Boolean
            Get
                Return _InformationBarRefresh
            End Get
            Set(value As Boolean)
                _InformationBarRefresh = value
            End Set
        End Property

        ''' <summary>
        ''' There is no range check, so any integer, including zero or a negative value, reaches
        ''' Target.CacheExpiration unchanged.
        ''' </summary>
        <IntegerEditor()>
        Public Property CacheDuration As Integer
            Get
                Return _CacheDuration
            End Get
            Set(value As Integer)
                _CacheDuration = value
            End Set
        End Property

        <BooleanEditor()>
        Public Property EnforceSecurity As Boolean
            Get
                Return _EnforceSecurity
            End Get
            Set(value As Boolean)
                _EnforceSecurity = value
            End Set
        End Property

#End Region

#Region "Feature Methods"

        ''' <summary>
        ''' Reads every value from Target and Target.Context. Both must be non-null, otherwise the
        ''' first member access throws NullReferenceException.
        ''' </summary>
        Public Overrides Sub Load()

            ContextDepth = Target.Context.Depth
            ContextEntityID = Target.Context.EntityId
            ContextScope = Target.Context.Scope

            ActionMenuVisible = Target.ActionMenuVisible
            ActionMenuRefresh = Target.ActionMenuRefresh
            InformationBarVisible = Target.InformationBarVisible
            InformationBarRefresh = Target.InformationBarRefresh

            ' Cross-named mapping: the target's CacheExpiration fills CacheDuration.
            CacheDuration = Target.CacheExpiration

            EnforceSecurity = Target.EnforceSecurity

        End Sub

        ''' <summary>
        ''' Mirror of Load. Every edited value is written back to the same target member it was read
        ''' from.
        ''' </summary>
        Public Overrides Sub Save()

            Target.Context.Depth = ContextDepth
            Target.Context.EntityId = ContextEntityID
            ' CType to an enum does not check that the integer is a defined member, so an
            ' out-of-range scope is stored as is.
            Target.Context.Scope = CType(ContextScope, LorroZa.Services.Canvas.ElementContextScope)

            Target.ActionMenuVisible = ActionMenuVisible
            Target.ActionMenuRefresh = ActionMenuRefresh
            Target.InformationBarVisible = InformationBarVisible
            Target.InformationBarRefresh = InformationBarRefresh
            Target.CacheExpiration = CacheDuration
            Target.EnforceSecurity = EnforceSecurity

        End Sub

#End Region

        ''' <summary>
        ''' Builds the depth choices as text/value pairs. For example, a max depth of 3 gives
        ''' "Target"/"0", "Ancestor 1"/"1", "Ancestor 2"/"2" and "Ancestor 3"/"3". Dictionary.Add
        ''' throws ArgumentException if "depths" is already present, so this must add the key only
        ''' once per data dictionary.
        ''' </summary>
        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))

            Dim depths As New List(Of Object)

            Dim maxDepth = GetMaxDepth()

            ' Depth 0 stands for the target itself and is always offered, even when the depth
            ' query fails.
            depths.Add(New ListItem("Target", "0"))

            ' If maxDepth is below 1, the loop runs zero times and only the Target entry remains.
            For x = 1 To maxDepth
                depths.Add(New ListItem("Ancestor " & x, x.ToString()))
            Next

            data.Add("depths", depths)

        End Sub

#Region "Data Operations"

        ''' <summary>
        ''' Asks QueryService for the deepest ancestor level. The result stays 0 when the response
        ''' reports an error, so failures reduce the list to the Target entry instead of raising an
        ''' exception.
        ''' </summary>
        Private Function GetMaxDepth() As Integer

            Dim maxDepth As Integer = 0

            Dim response = QueryService.GetMaxAncestorDepth()

            If Not response.HasError Then
                maxDepth = response.Data
            End If

            Return maxDepth

        End Function

#End Region

    End Class

    ''' <summary>
    ''' Through Feature(Of GeneralStyle), Target is a GeneralStyle whose Title, ChartArea and
    ''' PlotArea objects must all be non-null for Load and Save.
    ''' </summary>
    <ResourceAssignment(GetType(Global.CanvasRx), "ChartStyle")>
    Public Class GeneralStyleFeature
        Inherits Feature(Of GeneralStyle)

#Region "Declarations"

        Private _TitleColor As String
        Private _TitleFontName As String
        Private _TitleFontSize As String
        Private _TitlePosition As String
        Private _TitleAlign As String
        Private _TitleVisible As Boolean
        ''' <summary>
        ''' Unlike its neighbours this field has no editor attribute on its property, yet Load and
        ''' Save still round-trip it.
        ''' </summary>
        Private _TitleText As String

        Private _AreaBackColor As String
        Private _AreaBorderColor As String
        Private _AreaBorderWidth As Integer
        Private _AreaBorderStyle As String

        Private _PlotAreaBackColor As String
        Private _PlotAreaBorderColor As String
        Private _PlotAreaBorderWidth As Integer

#End Region

#Region "Constructors"

        Public Sub New(parent As TargetContext)
            MyBase.New(parent)
        End Sub

#End Region

#Region "Title Style Properties"

        ''' <summary>
        ''' Order values 1 to 6 rank the six attributed title editors; TitleText carries no
        ''' attribute.
        ''' </summary>
        <ColorEditor(Order:=1)>
        Public Property TitleColor As String
            Get
                Return _TitleColor
            End Get
            Set(v As String)
                _TitleColor = v
            End Set
        End Property

        <DataVizFontNameEditor(Order:=2)>
        Public Property TitleFontName As String
            Get
                Return _TitleFontName
            End Get
            Set(v As String)
                _TitleFontName = v
            End Set
        End Property

        ''' <summary>
        ''' The font size is held as a string and passed to the target without parsing.
        ''' </summary>
        <DataVizFontSizeEditor(Order:=3)>
        Public Property TitleFontSize As String
            Get
                Return _TitleFontSize
            End Get
            Set(v As String)
                _TitleFontSize = v
            End Set
        End Property

        <DataVizVAlignEditor(Order:=4)>
        Public Property TitlePosition As String
            Get
                Return _TitlePosition
            End Get
            Set(v As String)
                _TitlePosition = v
            End Set
        End Property

        <DataVizHAlignEditor(Order:=5)>
        Public Property TitleAlign As String
            Get
                Return _TitleAlign
            End Get
            Set(v As String)
                _TitleAlign = v
            End Set
        End Property

        <BooleanEditor(Order:=6)>
        Public Property TitleVisible As Boolean
            Get
                Return _TitleVisible
            End Get
            Set(v As Boolean)
                _TitleVisible = v
            End Set
        End Property

        ''' <summary>
        ''' Has no editor attribute, so the attribute-driven editors do not present it, but Save
        ''' still writes whatever value it holds.
        ''' </summary>
        Public Property TitleText As String
            Get
                Return _TitleText
            End Get
            Set(v As String)
                _TitleText = v
            End Set
        End Property

#End Region

#Region "Chart Area Style Properties"

        <ColorEditor()>
        Public Property AreaBackColor As String
            Get
                Return _AreaBackColor
            End Get
            Set(v As String)
                _AreaBackColor = v
            End Set
        End Property

        <ColorEditor()>
        Public Property AreaBorderColor As String
            Get
                Return _AreaBorderColor
            End Get
            Set(v As String)
                _AreaBorderColor = v
            End Set
        End Property

        ''' <summary>
        ''' The border widths are Integers, while colours and dash styles stay strings.
        ''' </summary>
        <DataVizBorderWidthEditor()>
        Public Property AreaBorderWidth As Integer
            Get
                Return _AreaBorderWidth
            End Get
            Set(v As Integer)
                _AreaBorderWidth = v
            End Set
        End Property

        <DataVizDashTypeEditor()>
        Public Property AreaBorderStyle As String
            Get
                Return _AreaBorderStyle
            End Get
            Set(v As String)
                _AreaBorderStyle = v
            End Set
        End Property

#End Region

#Region "Plot Area Style Properties"

        <ColorEditor()>
        Public Property PlotAreaBackColor As String
            Get
                Return _PlotAreaBackColor
            End Get
            Set(v As String)
                _PlotAreaBackColor = v
            End Set
        End Property

        <ColorEditor()>
        Public Property PlotAreaBorderColor As String
            Get
                Return _PlotAreaBorderColor
            End Get
            Set(v As String)
                _PlotAreaBorderColor = v
            End Set
        End Property

        <DataVizBorderWidthEditor()>
        Public Property PlotAreaBorderWidth As Integer
            Get
                Return _PlotAreaBorderWidth
            End Get
            Set(v As Integer)
                _PlotAreaBorderWidth = v
            End Set
        End Property

#End Region

#Region "Feature Methods"

        ''' <summary>
        ''' Copies every title, chart area and plot area value from Target into the local
        ''' properties.
        ''' </summary>
        Public Overrides Sub Load()

            TitleAlign = Me.Target.Title.Align
            TitleColor = Me.Target.Title.Color
            TitleFontName = Me.Target.Title.FontName
            TitleFontSize = Me.Target.Title.FontSize
            TitlePosition = Me.Target.Title.Position
            TitleVisible = Me.Target.Title.Visible
            TitleText = Me.Target.Title.Text

            AreaBackColor = Me.Target.ChartArea.BackColor
            AreaBorderColor = Me.Target.ChartArea.BorderColor
            AreaBorderStyle = Me.Target.ChartArea.BorderStyle
            AreaBorderWidth = Me.Target.ChartArea.BorderWidth

            PlotAreaBackColor = Me.Target.PlotArea.BackColor
            PlotAreaBorderColor = Me.Target.PlotArea.BorderColor
            PlotAreaBorderWidth = Me.Target.PlotArea.BorderWidth

        End Sub

        ''' <summary>
        ''' Writes back exactly the members Load read; colour, font and alignment strings are stored
        ''' without validation.
        ''' </summary>
        Public Overrides Sub Save()

            Me.Target.Title.Align = TitleAlign
            Me.Target.Title.Color = TitleColor
            Me.Target.Title.FontName = TitleFontName
            Me.Target.Title.FontSize = TitleFontSize
            Me.Target.Title.Position = TitlePosition
            Me.Target.Title.Visible = TitleVisible
            Me.Target.Title.Text = TitleText

            Me.Target.ChartArea.BackColor = AreaBackColor
            Me.Target.ChartArea.BorderColor = AreaBorderColor
            Me.Target.ChartArea.BorderStyle = AreaBorderStyle
            Me.Target.ChartArea.BorderWidth = AreaBorderWidth

            Me.Target.PlotArea.BackColor = PlotAreaBackColor
            Me.Target.PlotArea.BorderColor = PlotAreaBorderColor
            Me.Target.PlotArea.BorderWidth = PlotAreaBorderWidth

        End Sub

#End Region

    End Class

End Namespace
