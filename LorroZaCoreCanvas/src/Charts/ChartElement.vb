' Defines a serializable chart element that checks its design, builds a grouped and aggregated
' query from its category, legend and value fields, and holds the resulting ChartData, plus the
' plain classes that data is made of. Each load path calls Clean first. Clean lazily loads the
' template and then the palette, and the palette load reads the cleaned Anchor. GetChartData is
' passed to the element cache as a factory: it scopes the context, builds the query, runs it under
' a row cap and hands the rows to ResultTransformer. Problems are recorded with AddError instead
' of being thrown, and any recorded error stops the query.
Imports Sydatra.Core
Imports Sydatra.Core.Expressions
Imports Sydatra.Data.Entities
Imports Sydatra.Logging
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Settings
Imports LorroZa.Services.Canvas
Imports System.Runtime.Serialization
Imports System.Xml.Serialization

Namespace Charts

    <ElementName(GetType(ElementNames))>
    <DataContract(Namespace:="http://schemas.garvira.com/v6.0.0/canvas")>
    Public NotInheritable Class ChartElement
        Inherits CachedElement

#Region " Private data "

        ''' <summary>
        ''' Shared logger, written only when populating the chart throws in LoadCachedData.
        ''' </summary>
        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ChartElement)()

        ''' <summary>
        ''' Set only when Clean gets through every step, so an early return leaves it False and the
        ''' next call tries again.
        ''' </summary>
        Private Cleaned As Boolean
        Private _palette As QueryPalette
        Private _template As QueryTemplate

#End Region

#Region " Public properties "

        ''' <summary>
        ''' With EmitDefaultValue False, a chart with no Context leaves this member out when
        ''' serialized.
        ''' </summary>
        <DataMember(Order:=1, EmitDefaultValue:=False)>
        Public Property Context As ElementContext

        <DataMember(Order:=2)>
        Public Property SeriesType As SeriesType

        <DataMember(Order:=3)>
        Public Property TemplateId As Integer

        <DataMember(Order:=4)>
        Public Property Anchor As New QueryAnchor()

        <DataMember(Order:=5)>
        Public Property Condition As New ChartCondition()

        <DataMember(Order:=6)>
        Public Property CategoryFields As New CategoryField.Collection()

        <DataMember(Order:=7)>
        Public Property LegendFields As New LegendField.Collection()

        <DataMember(Order:=8)>
        Public Property ValueFields As New ValueField.Collection()

        ''' <summary>
        ''' Passed to the Query constructor in CreateQuery; new charts default to True.
        ''' </summary>
        <DataMember(Order:=9)>
        Public Property EnforceSecurity As Boolean = True

        ''' <summary>
        ''' Carries no DataMember, so the populated data is not serialized with the element's
        ''' design.
        ''' </summary>
        Public Property Data As ChartData

#End Region

#Region " Private properties "

        ''' <summary>
        ''' Loaded on first access. If LoadPalette returns Nothing, the field stays empty and the
        ''' load is attempted again on the next access.
        ''' </summary>
        Private ReadOnly Property Palette As QueryPalette
            Get
                If _palette Is Nothing Then _palette = LoadPalette()
                Return _palette
            End Get
        End Property

        ''' <summary>
        ''' Loaded on first access, like Palette. A template that is missing or not creatable leaves
        ''' the field empty, so it is looked up again later.
        ''' </summary>
        Private ReadOnly Property Template As QueryTemplate
            Get
                If _template Is Nothing Then _template = LoadTemplate()
                Return _template
            End Get
        End Property

#End Region

#Region " Constructors "

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal id As Guid)
            MyBase.New(id)
        End Sub

#End Region

#Region " Populating from design "

        Public Overrides Sub LoadActual(ByVal ctx As ICanvasContext)
            MyBase.LoadActual(ctx)
            Clean()
            ' Passes no factory function, unlike LoadCachedData, so this path never calls
            ' GetChartData itself.
            Data = ElementCache.Instance.GetData(Of ChartData)(ctx, Me, Nothing)
        End Sub

        Public Overrides Sub LoadCachedData(ByVal ctx As ICanvasContext, ByVal values As Services.Rules.ContextValueCollection)
            MyBase.LoadCachedData(ctx, values)
            Try
                ' GetChartData runs only as the cache's factory. If it throws, Data keeps whatever
                ' value it held before this call.
                Data = ElementCache.Instance.GetData(Of ChartData)(ctx, Me, Function() GetChartData(ctx))
            Catch ex As Exception
                Log.Error("Failed to populate chart!", ex)
                AddError("Failed to populate chart: {0}", ex.Message)
            End Try
        End Sub

        Public Overrides Sub LoadDesign()

            ' Standard load stuff.
            MyBase.LoadDesign()

            ' Runs before the field-count checks so the collections have already been cleaned
            ' against the palette.
            Clean()

            ' Do extra validations for this type.
            If ValueFields.Count = 0 Then
                AddError(ValidationType.Information, My.Resources.CHART_NO_VALUE_FIELDS)
            End If

            ' If the chart series type is "pie", do additional validation.
            If SeriesType = SeriesType.Pie Then

                ' There must be exactly one category field.
                If CategoryFields.Count < 1 Then
                    AddError(ValidationType.Error, "Pie charts must contain one category field.")
                End If
                If CategoryFields.Count > 1 Then
                    AddError(ValidationType.Error, "Pie charts may not contain more than one category field.")
                End If

                ' There must be no legend fields.
                If LegendFields.Count > 0 Then
                    AddError(ValidationType.Warning, "Pie charts may not contain any legend fields.")
                End If

                ' Thereo best be exactly one value field.
                If ValueFields.Count < 1 Then
                    ' Unlike the category-field checks, value-field count problems for pie charts
                    ' are recorded at Information level, not Error.
                    AddError(ValidationType.Information, "Pie charts must contain one value field.")
                End If
                If ValueFields.Count > 1 Then
                    AddError(ValidationType.Information, "Pie charts may not contain more than one value field.")
                End If
            End If

        End Sub

#End Region

#Region " Populating from data "

        ''' <summary>
        ''' Returns Nothing on every failure path; the reason is left in the element's errors for
        ''' the caller to show.
        ''' </summary>
        Private Function GetChartData(ByVal ctx As ICanvasContext) As ChartData

            Clean()
            If Context IsNot Nothing Then ctx = Context.GetScopedContext(ctx, Me)
            ' Checked after Clean and context scoping, so an error from either, or from an earlier
            ' load, stops the query before it is built.
            If HasErrors Then Return Nothing

            If Palette Is Nothing Then Return Nothing
            Dim query = CreateQuery(Palette, ctx)
            If query Is Nothing Then Return Nothing
            Dim result = ExecuteQuery(query)
            If result Is Nothing Then Return Nothing

            Return ResultTransformer.Transform(Me, result)

        End Function

        Private Function CreateQuery(ByVal pal As QueryPalette, ByVal ctx As ICanvasContext) As Query

            ' No fields? No charts.
            If ValueFields.Count <= 0 Then
                AddError(ValidationType.Information, My.Resources.CHART_NO_VALUE_FIELDS)
                Return Nothing
            End If

            ' Create a new instance of the query.
            Dim q As New Query(pal, EnforceSecurity)

            ' Add the category, legend and value columns, keeping track
            ' of the column indexes within the results.
            Dim i As Integer = 0
            ' Category and legend columns are also grouped on, while value columns are aggregated.
            ' With two category fields, one legend field and two value fields, the ResultIndex
            ' values are 0 and 1, then 2, then 3 and 4.
            For Each fld In CategoryFields
                q.Columns.Add(fld.Column, fld.ScalarFunction)
                q.GroupBy.Add(fld.Column, fld.ScalarFunction)
                fld.ResultIndex = i
                i += 1
            Next
            For Each fld In LegendFields
                q.Columns.Add(fld.Column, fld.ScalarFunction)
                q.GroupBy.Add(fld.Column, fld.ScalarFunction)
                fld.ResultIndex = i
                i += 1
            Next
            For Each fld In ValueFields
                ' A single value field without an aggregate abandons the whole query, and the
                ' error is tied to that field's ID.
                If fld.AggregateFunction Is Nothing Then
                    AddError(fld.ID, ValidationType.Information, My.Resources.CHART_NO_AGGREGATE_FUNC, fld.Column.Name)
                    Return Nothing
                End If
                q.Columns.Add(fld.Column, fld.ScalarFunction, fld.AggregateFunction)
                fld.ResultIndex = i
                i += 1
            Next

            ' Enforce the correct context.
            If ctx.EntityID.HasValue Then
                ' Any scope other than the first two uses the descendants-only filter. Without an
                ' EntityID, no context filter is added at all. A chart without a Context also uses
                ' the descendants-only filter.
                Select Case Context?.Scope
                    ' When Context is Nothing, Context?.Scope is Nothing, which matches neither
                    ' case, so the Case Else branch applies.
                    Case ElementContextScope.EntityOnly
                        q.AddContextFilter("EntityOnly", "entityId", ctx.EntityID.Value)
                    Case ElementContextScope.EntityAndDescendants
                        q.AddContextFilter("EntityAndDescendants", "entityId", ctx.EntityID.Value)
                    Case Else
                        q.AddContextFilter("DescendantsOnly", "entityId", ctx.EntityID.Value)
                End Select
            End If

            ' Add the conditions for the query.
            If Condition.HasActiveFilters() Then q.Filters.Add(Condition.ToFilter())

            Return q
        End Function

        Private Function ExecuteQuery(ByVal q As Query) As QueryResult

            ' Get the maximum result count setting.
            Dim max As Integer = SystemSetting.GetIntegerValue("chart.query.max.results")

            ' Query for one row over our max result count. If we get key number of
            ' rows, we know we hit our limit; bail in that case.
            Dim result = q.Execute(0, max + 1)
            ' With a setting of 500, up to 501 rows are requested; getting all 501 means the cap
            ' was passed and the chart reports an error, while exactly 500 rows is accepted.
            If result.Rows.Count > max Then
                AddError(My.Resources.CHART_TOO_MANY_RESULTS)
                Return Nothing
            Else
                Return result
            End If

        End Function

#End Region

#Region " Validation "

        Private Sub Clean()
            If Cleaned Then Return
            ' A Context that names an entity which no longer loads stops cleaning here, before the
            ' template or palette is touched.
            If Context?.EntityId IsNot Nothing AndAlso EntityBase.Load(Context.EntityId.Value) Is Nothing Then
                AddError(My.Resources.CHART_ENTITY_NOT_FOUND)
                Return
            End If

            If Template Is Nothing Then Return

            ' Clean the anchor data. If we are using files, then
            ' there is no need for anchor data.
            Anchor.Clean(Template.IsFileBased)

            If Palette Is Nothing Then Return

            ' Clean the conditions and fields.
            Condition.Clean(Me, Palette)
            ' All three field collections and the condition are cleaned against the same palette.
            CategoryFields.Clean(Me, Palette)
            LegendFields.Clean(Me, Palette)
            ValueFields.Clean(Me, Palette)

            ' Set that we got this far.
            Cleaned = True
        End Sub

#End Region

#Region " Private methods "

        Private Function LoadPalette() As QueryPalette
            If Template Is Nothing Then Return Nothing
            ' Reads Template, so a palette is never loaded without a valid template.
            Return QueryPalette.Load(Template.FileName, Anchor)
        End Function

        Private Function LoadTemplate() As QueryTemplate
            Dim t = QueryTemplate.Load(TemplateId)
            ' A template that exists but is not creatable is treated the same as a missing one.
            If t Is Nothing OrElse Not t.IsCreatable Then
                AddError(My.Resources.CHART_TEMPLATE_NOT_FOUND)
                Return Nothing
            End If
            Return t
        End Function

#End Region

    End Class

    ''' <summary>
    ''' Built only inside this assembly. MinValue and MaxValue are not set by the constructor and
    ''' stay Nothing unless assigned later.
    ''' </summary>
    Public NotInheritable Class ChartData

        Friend Sub New(ByVal categories As List(Of ChartCategory), ByVal series As List(Of ChartSeries))
            Me.Categories = categories
            Me.Series = series
        End Sub

        Public Property Categories As List(Of ChartCategory)

        Public Property Series As List(Of ChartSeries)

        Public Property MinValue As Decimal?

        Public Property MaxValue As Decimal?

    End Class

    Public NotInheritable Class ChartCategory

        Friend Sub New(ByVal data As Object(), ByVal format As String, ByVal isDate As Boolean)
            ' Format may be Nothing, but a null data array is rejected.
            If data Is Nothing Then Throw New ArgumentNullException("data")
            Me.Data = data
            Me.Format = format
            Me.IsDate = isDate
        End Sub

        Public Property Data As Object()

        Public Property Format As String

        Public Property IsDate As Boolean = False

    End Class

    Public NotInheritable Class ChartSeries

        Friend Sub New(ByVal name As String, ByVal type As SeriesType, ByVal size As Integer, ByVal format As String, ByVal isDate As Boolean)
            ' A name that is null, empty or only whitespace throws.
            If String.IsNullOrWhiteSpace(name) Then Throw New ArgumentNullException("name")
            Me.Name = name
            Me.Type = type
            ' Allocates size slots, so a size of 3 gives indexes 0 to 2 and a size of 0 gives an
            ' empty array.
            Data = New Object(size - 1) {}
            Me.Format = format
            Me.IsDate = isDate
        End Sub

        Public Property Name As String

        Public Property Type As SeriesType

        Public Property Data As Object()

        Public Property Format As String

        Public Property IsDate As Boolean = False

    End Class

End Namespace
