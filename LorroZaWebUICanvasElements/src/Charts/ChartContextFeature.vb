' Exposes a chart element's context, menu, information bar, caching, security and value-axis
' settings as editable properties that mirror values on Target. Load copies each setting from
' Target into its backing field and also asks the query service for the deepest ancestor level,
' storing it in MaxDepth. Save writes the same settings back, converting the integer scope to
' ElementContextScope. SetInitializationData builds the "depths" list that the ContextDepth list
' editor names, sized from MaxDepth, so the list only reflects the real depth once Load has run.
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Charts
Imports LorroZa.Web.UI.Canvas.Elements.Editors
Imports LorroZa.Web.UI.FeatureSets
Imports LorroZa.Web.UI.FeatureSets.Editors
Imports Sydatra.Services
Namespace Charts
    <ResourceResolvers.ResourceAssignment(GetType(CanvasRx), "Chart")>
    Public Class ChartContextFeature
        Inherits ChartFeature

        Public Sub New(context As TargetContext)
            MyBase.New(context)
        End Sub

        Private _ActionMenuVisible As Boolean
        <Modifiers.Order(1)>
        <BooleanEditor>
        Public Property ActionMenuVisible As Boolean
            Get
                Return _ActionMenuVisible
            End Get
            Set(value As Boolean)
                _ActionMenuVisible = value
            End Set
        End Property

        Private _ActionMenuRefresh As Boolean
        <Modifiers.Order(2)>
        <BooleanEditor>
        Public Property ActionMenuRefresh As Boolean
            Get
                Return _ActionMenuRefresh
            End Get
            Set(value As Boolean)
                _ActionMenuRefresh = value
            End Set
        End Property

        Private _InformationBarVisible As Boolean
        <Modifiers.Order(1)>
        <BooleanEditor>
        Public Property InformationBarVisible As Boolean
            Get
                Return _InformationBarVisible
            End Get
            Set(value As Boolean)
                _InformationBarVisible = value
            End Set
        End Property

        Private _InformationBarRefresh As Boolean
        <Modifiers.Order(2)>
        <BooleanEditor>
        Public Property InformationBarRefresh As Boolean
            Get
                Return _InformationBarRefresh
            End Get
            Set(value As Boolean)
                _InformationBarRefresh = value
            End Set
        End Property

        ''' <summary>
        ''' Held as an Integer for the scope editor: Load widens the enum value to Integer, and Save
        ''' casts it back with CType.
        ''' </summary>
        Private _ContextScope As Integer
        <Modifiers.Order(1)>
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
        ''' Chosen from the "depths" entries built by AddDepthsList, so the offered values run from
        ''' 0 (the target itself) up to MaxDepth.
        ''' </summary>
        Private _ContextDepth As Integer
        <Modifiers.Order(2)>
        <ListEditor("depths")>
        Public Property ContextDepth As Integer
            Get
                Return _ContextDepth
            End Get
            Set(value As Integer)
                _ContextDepth = value
            End Set
        End Property

        ''' <summary>
        ''' Nullable so that no entity can be stored; Save passes Nothing straight through to
        ''' Target.Context.EntityId.
        ''' </summary>
        Private _ContextEntityID As Integer?
        <Modifiers.Order(3)>
        <StringEditor()>
        <Modifiers.MapErrorCodes(0)>
        Public Property ContextEntityID As Integer?
            Get
                Return _ContextEntityID
            End Get
            Set(value As Integer?)
                _ContextEntityID = value
            End Set
        End Property

        Private _CacheDuration As Integer
        <IntegerEditor>
        Public Property CacheDuration As Integer
            Get
                Return _CacheDuration
            End Get
            Set(value As Integer)
                _CacheDuration = value
            End Set
        End Property

        Private _EnforceSecurity As Boolean
        <BooleanEditor>
        Public Property EnforceSecurity As Boolean
            Get
                Return _EnforceSecurity
            End Get
            Set(value As Boolean)
                _EnforceSecurity = value
            End Set
        End Property

        ''' <summary>
        ''' Has no editor attribute: Load fills it from GetMaxDepth, and AddDepthsList uses it as
        ''' the upper bound of the depth list.
        ''' </summary>
        Private _MaxDepth As Integer
        Public Property MaxDepth As Integer
            Get
                Return _MaxDepth
            End Get
            Set(value As Integer)
                _MaxDepth = value
            End Set
        End Property

        ''' <summary>
        ''' Nullable so an axis bound can be left unset; like ValueAxisMax, its Ignore modifier
        ''' pairs the IsPieChart method name with True.
        ''' </summary>
        Private _ValueAxisMin As Decimal?
        <Modifiers.Order(1)>
        <Modifiers.Ignore("IsPieChart", True)>
        <DecimalEditor>
        Public Property ValueAxisMin As Decimal?
            Get
                Return _ValueAxisMin
            End Get
            Set(value As Decimal?)
                _ValueAxisMin = value
            End Set
        End Property

        Private _ValueAxisMax As Decimal?
        <Modifiers.Order(2)>
        <Modifiers.Ignore("IsPieChart", True)>
        <DecimalEditor>
        Public Property ValueAxisMax As Decimal?
            Get
                Return _ValueAxisMax
            End Get
            Set(value As Decimal?)
                _ValueAxisMax = value
            End Set
        End Property

        Public Overrides Sub Load()
            ActionMenuVisible = Target.ActionMenuVisible
            ActionMenuRefresh = Target.ActionMenuRefresh
            InformationBarVisible = Target.InformationBarVisible
            InformationBarRefresh = Target.InformationBarRefresh
            ContextDepth = Target.Context.Depth
            ContextEntityID = Target.Context.EntityId
            ContextScope = Target.Context.Scope
            CacheDuration = Target.CacheExpiration
            EnforceSecurity = Target.EnforceSecurity
            ValueAxisMax = Target.Style.ValueAxis.Max
            ValueAxisMin = Target.Style.ValueAxis.Min
            ' Fetched from the query service rather than Target, and Save never writes it back; it
            ' only sizes the depth choices.
            MaxDepth = GetMaxDepth()
        End Sub

        Public Overrides Sub Save()
            Target.ActionMenuVisible = ActionMenuVisible
            Target.ActionMenuRefresh = ActionMenuRefresh
            Target.InformationBarVisible = InformationBarVisible
            Target.InformationBarRefresh = InformationBarRefresh
            Target.Context.Depth = ContextDepth
            Target.Context.EntityId = ContextEntityID
            ' The narrowing conversion from Integer to the enum needs an explicit CType; an
            ' integer with no matching member is still stored as that number.
            Target.Context.Scope = CType(ContextScope, ElementContextScope)
            Target.CacheExpiration = CacheDuration
            Target.EnforceSecurity = EnforceSecurity
            Target.Style.ValueAxis.Max = ValueAxisMax
            Target.Style.ValueAxis.Min = ValueAxisMin
        End Sub

        Protected Overrides Sub SetInitializationData(data As Dictionary(Of String, Object))
            AddDepthsList(data)
        End Sub

        ''' <summary>
        ''' Builds entries whose values are depth numbers as strings, starting with "Target" for 0.
        ''' For example, MaxDepth = 2 yields Target "0", Ancestor 1 "1" and Ancestor 2 "2". With
        ''' MaxDepth at 0 or below, the loop does not run and only Target remains.
        ''' </summary>
        Private Sub AddDepthsList(data As Dictionary(Of String, Object))
            Dim depths As New EditorList From {
                New EditorListItem("Target", "0")
            }
            For index As Integer = 1 To MaxDepth
                depths.Add(New EditorListItem(String.Format("Ancestor {0}", index), index.ToString()))
            Next
            ' Dictionary.Add throws if the key already exists, so the data dictionary must not
            ' already hold "depths".
            data.Add("depths", depths)
        End Sub

        ''' <summary>
        ''' Falls back to 0 when the query reports an error, so a failed lookup offers only the
        ''' Target depth.
        ''' </summary>
        Private Function GetMaxDepth() As Integer
            Dim depth As Integer = 0
            Dim response = QueryService.GetMaxAncestorDepth()
            If (Not response.HasError) Then
                depth = response.Data
            End If
            Return depth
        End Function

        ''' <summary>
        ''' Named in the Ignore modifiers on ValueAxisMin and ValueAxisMax; it just forwards IsPie.
        ''' </summary>
        Private Function IsPieChart() As Boolean
            Return IsPie
        End Function
    End Class
End Namespace
