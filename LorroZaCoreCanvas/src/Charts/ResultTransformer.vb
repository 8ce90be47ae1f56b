' Turns a flat query result into chart data: category fields give the slots within each series,
' and legend and value fields decide how many series exist and which one a value goes to. The
' shared Transform builds one instance per call. Init collects each grouping field's distinct
' values, sorts them and gives each a mixed-radix weight, then builds the category labels and
' creates the series. Populate places each row's values by summing those weights. Each step
' records problems as chart errors, and the size limits come from system settings.
Imports Sydatra.Logging
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Settings


Namespace Charts

    Friend NotInheritable Class ResultTransformer

        'Just need a non-null unique object
        Private Shared ReadOnly NullKey As Object = New Object()

        ''' <summary>
        ''' Shared comparer for fields whose Direction is Descending.
        ''' </summary>
        Private Shared Reverse As IComparer = New ReverseComparer()

        Private Shared Log As ILog = LogManager.GetLogger(Of ResultTransformer)()

        ''' <summary>
        ''' The group arrays are indexed by each grouping field's ResultIndex, so category and
        ''' legend fields must use result columns 0 through count-1. With no grouping fields the
        ''' arrays stay Nothing, and every reader checks the Has flags first.
        ''' </summary>
        Private Sub New(ByVal chart As ChartElement, ByVal result As QueryResult)
            Me.Chart = chart
            Me.Result = result

            HasCategoryFields = (chart.CategoryFields.Count > 0)
            HasLegendFields = (chart.LegendFields.Count > 0)

            If HasCategoryFields OrElse HasLegendFields Then
                Dim lastIndex As Integer = chart.CategoryFields.Count + chart.LegendFields.Count - 1
                GroupMaps = New Dictionary(Of Object, Integer)(lastIndex) {}
                GroupSets = New HashSet(Of Object)(lastIndex) {}
                GroupVals = New Object(lastIndex)() {}
            End If

            ' MaxSeries caps the series count in AddSeries, and MaxSeriesSize caps the number of
            ' category slots in Init.
            MaxSeries = SystemSetting.GetIntegerValue("chart.max.series")
            MaxSeriesSize = SystemSetting.GetIntegerValue("chart.max.series.size")
        End Sub

        Friend Shared Function Transform(ByVal chart As ChartElement, ByVal result As QueryResult) As ChartData
            If chart.HasErrors Then Return Nothing

            Dim transformer As ResultTransformer = New ResultTransformer(chart, result)
            Return transformer.Transform()
        End Function

        ''' <summary>
        ''' Steps record errors on the chart instead of throwing, so errors are checked after each
        ''' step and Nothing is returned instead of partial data.
        ''' </summary>
        Private Function Transform() As ChartData
            Me.Init()
            If Chart.HasErrors Then Return Nothing

            Me.Populate()
            If Chart.HasErrors Then Return Nothing

            If MaxValue.HasValue AndAlso Log.IsDebugEnabled Then Log.DebugFormat("MaxValue = {0}", MaxValue.Value)
            Return New ChartData(Me.Categories, Me.Series) With {.MinValue = MinValue, .MaxValue = MaxValue}
        End Function

        ''' <summary>
        ''' Without category fields each series has one slot. Example: category fields with 3 and 4
        ''' distinct values give 12 slots, which are checked against MaxSeriesSize before any series
        ''' exists.
        ''' </summary>
        Private Sub Init()
            If HasCategoryFields OrElse HasLegendFields Then
                'Init unique record values for category and legend fields
                Me.InitGroupSets()
            End If
            'Init categories and calc the size of the series
            Dim seriesSize As Integer = 1
            If HasCategoryFields Then
                seriesSize = InitCategories()
            End If
            'Check the size of the series
            If seriesSize > MaxSeriesSize Then
                Chart.AddError("Too many data values in the series.")
                Return
            End If
            'Init the series objects
            Me.InitSeries(seriesSize)
        End Sub

        ''' <summary>
        ''' For each grouping field, maps a raw value (NullKey for null) to its weight; Populate
        ''' sums these weights to find slots.
        ''' </summary>
        Private GroupMaps As Dictionary(Of Object, Integer)()

        'Distinct sets of values
        Private GroupSets As HashSet(Of Object)()

        'Ordered values for each group
        Private GroupVals As Object()()

        ''' <summary>
        ''' An empty result still creates an empty set per field so InitGroupVals has something to
        ''' read. Otherwise each row adds its grouping values, null included, and duplicates
        ''' collapse.
        ''' </summary>
        Private Sub InitGroupSets()
            Dim result As QueryResult = Me.Result
            If result.Rows.Count = 0 Then
                If HasCategoryFields Then
                    For Each cat As CategoryField In Chart.CategoryFields
                        InitGroupSet(cat)
                    Next
                End If
                If HasLegendFields Then
                    For Each legend As LegendField In Chart.LegendFields
                        InitGroupSet(legend)
                    Next
                End If
            Else
                For Each row As Object() In result.Rows
                    If HasCategoryFields Then
                        For Each cat As CategoryField In Chart.CategoryFields
                            InitGroupSet(cat, row)
                        Next
                    End If
                    If HasLegendFields Then
                        For Each legend As LegendField In Chart.LegendFields
                            InitGroupSet(legend, row)
                        Next
                    End If
                Next
            End If
        End Sub

        Private Function InitGroupSet(ByVal item As ColumnRef) As HashSet(Of Object)
            Dim [set] As HashSet(Of Object) = GroupSets(item.ResultIndex)
            If [set] Is Nothing Then
                [set] = New HashSet(Of Object)()
                GroupSets(item.ResultIndex) = [set]
            End If
            Return [set]
        End Function

        Private Sub InitGroupSet(ByVal item As ColumnRef, ByVal row As Object())
            InitGroupSet(item).Add(row(item.ResultIndex))
        End Sub

        ''' <summary>
        ''' Sorts the distinct values, maps each one to index * offset, and replaces it with its
        ''' display label. The return value, offset * count, becomes the weight for the next field
        ''' outward. Example: with A (3 values) and B (4 values), B is done first with offset 1,
        ''' gets weights 0..3 and returns 4; A then gets 0, 4, 8 and returns 12, so A's third value
        ''' with B's second lands at slot 9.
        ''' </summary>
        Private Function InitGroupVals(ByVal item As ColumnRef, ByVal dir As OrderDirection, ByVal nullValue As String, ByVal offset As Integer) As Integer
            'Init the map
            Dim map As New Dictionary(Of Object, Integer)()
            'Init the group values
            Dim vals() As Object = GroupSets(item.ResultIndex).ToArray()
            If dir = OrderDirection.Ascending Then
                Array.Sort(vals)
            Else
                ' Comparer.Default orders Nothing before any value, so null sorts first ascending
                ' and last descending.
                Array.Sort(vals, Reverse)
            End If
            Dim lastVal As Integer = vals.Length - 1
            For index As Integer = 0 To lastVal
                Dim key As Object = vals(index)
                ' A Dictionary key cannot be Nothing, so null is stored under the shared NullKey,
                ' which Populate also uses.
                If key Is Nothing Then
                    map(NullKey) = index * offset
                    vals(index) = If(nullValue, "(null)")
                Else
                    map(key) = index * offset
                    vals(index) = item.ConvertValue(key)
                End If
            Next
            GroupMaps(item.ResultIndex) = map
            GroupVals(item.ResultIndex) = vals
            Return offset * vals.Length
        End Function

        ''' <summary>
        ''' Weights are assigned from the last field to the first, so the last category field varies
        ''' fastest.
        ''' </summary>
        Private Function InitCategories() As Integer
            Dim offset As Integer = 1
            For index As Integer = Chart.CategoryFields.Count - 1 To 0 Step -1
                Dim field As CategoryField = Chart.CategoryFields(index)
                offset = Me.InitGroupVals(field, field.Direction, field.NullValue, offset)
            Next

            ' Builds one full-length label array per field by repeating its labels once for each
            ' combination of the fields before it. With A (3) then B (4), A keeps 3 labels and B's
            ' 4 are tiled 3 times into 12. Insert(0) puts the innermost, longest category first.
            Dim currentSize As Integer = 0
            For Each field As CategoryField In Chart.CategoryFields
                Dim vals() As Object = GroupVals(field.ResultIndex)
                If currentSize > 1 Then
                    Dim matrix(vals.Length * currentSize - 1) As Object
                    For i As Integer = 0 To currentSize - 1
                        Array.Copy(vals, 0, matrix, i * vals.Length, vals.Length)
                    Next
                    vals = matrix
                End If
                Dim isDate As Boolean = False
                Dim format As String = GetFormat(field.Column, field.ScalarFunction, Nothing, isDate)
                Me.Categories.Insert(0, New ChartCategory(vals, format, isDate))
                currentSize = vals.Length
            Next

            ' Product of the distinct counts, or 0 when the result has no rows.
            Return currentSize
        End Function

        'Chart Elements
        Private Chart As ChartElement
        Private Result As QueryResult

        'Category, Legend & Value Fields
        Private HasCategoryFields As Boolean
        Private HasLegendFields As Boolean

        'Category Headers
        Private Categories As New List(Of ChartCategory)()

        'Series
        Private Series As New List(Of ChartSeries)()

        'Max number of series 
        Private MaxSeries As Integer

        'Max number of values (size) per series
        Private MaxSeriesSize As Integer

        ''' <summary>
        ''' Legend weights start at the value field count, so each legend combination owns a block
        ''' of consecutive series, one per value field. Example: 2 value fields with L1 (2 values)
        ''' and L2 (3 values) give L2 weights 0, 2, 4 and L1 weights 0, 6, for 12 series.
        ''' </summary>
        Private Sub InitSeries(ByVal size As Integer)
            If HasLegendFields Then
                Dim valueSize As Integer = Chart.ValueFields.Count
                For index As Integer = Chart.LegendFields.Count - 1 To 0 Step -1
                    Dim field As LegendField = Chart.LegendFields(index)
                    valueSize = Me.InitGroupVals(field, field.Direction, field.NullValue, valueSize)
                Next
                ' The recursive overload steps ResultIndex by one, so legend fields are expected
                ' in consecutive result columns.
                Dim firstIndex As Integer = Chart.LegendFields(0).ResultIndex
                Dim lastIndex As Integer = Chart.LegendFields(Chart.LegendFields.Count - 1).ResultIndex
                Dim values As Object() = GroupVals(firstIndex)
                For index As Integer = 0 To values.Length - 1
                    Me.InitSeries(values(index).ToString(), size, firstIndex, lastIndex)
                Next
            Else
                For Each field As ValueField In Chart.ValueFields
                    Me.AddSeries(field, field.Name, size)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Walks the legend fields depth-first, adding " - " and each label to the name, so series
        ''' are added in the same order as their weights. At the last legend field it adds one
        ''' series per value field, and adds the field name only when there is more than one.
        ''' </summary>
        Private Sub InitSeries(ByVal prefix As String, ByVal size As Integer, ByVal index As Integer, ByVal lastIndex As Integer)
            If index < lastIndex Then
                index += 1
                Dim vals() As Object = GroupVals(index)
                For i As Integer = 0 To vals.Length - 1
                    InitSeries(prefix & " - " & vals(i).ToString(), size, index, lastIndex)
                Next
            ElseIf Chart.ValueFields.Count > 1 Then
                For Each field As ValueField In Chart.ValueFields
                    Me.AddSeries(field, prefix & " - " & field.Name, size)
                Next
            Else
                AddSeries(Chart.ValueFields(0), prefix, size)
            End If
        End Sub

        ''' <summary>
        ''' Past MaxSeries this only records an error, which Transform checks after Init.
        ''' </summary>
        Private Sub AddSeries(ByVal item As ValueField, ByVal name As String, ByVal size As Integer)
            If Series.Count >= MaxSeries Then
                Chart.AddError("Chart contains too many series.")
                Return
            End If

            Dim format As String = Nothing
            Dim isDate As Boolean = False
            ' The format and date flag are worked out once per value field, since each field is
            ' reused by every legend combination; DateFieldIds keeps the date flag for cache hits.
            If Not FormatMap.TryGetValue(item.ID, format) Then
                format = GetFormat(item.Column, item.ScalarFunction, item.AggregateFunction, isDate)
                FormatMap(item.ID) = format
                If isDate Then DateFieldIds.Add(item.ID)
            End If
            isDate = DateFieldIds.Contains(item.ID)
            Dim type As SeriesType = GetSeriesType(item)
            Series.Add(New ChartSeries(name, type, size, format, isDate))
        End Sub

        'Cache the formats for the value fields.
        Private FormatMap As New Dictionary(Of Guid, String)()

        'Value fields whose cached format is a date format.
        Private DateFieldIds As New HashSet(Of Guid)()

        ''' <summary>
        ''' For each row, the slot is the sum of the category weights and the series block is the
        ''' sum of the legend weights. Each value field then writes at legendSize plus its position
        ''' among the value fields.
        ''' </summary>
        Private Sub Populate()
            Dim categorySize As Integer = 0
            Dim legendSize As Integer = 0
            For Each row As Object() In Me.Result.Rows
                If HasCategoryFields Then
                    categorySize = 0
                    For Each field As CategoryField In Chart.CategoryFields
                        ' Every row value was added to GroupSets during Init, so the lookup finds
                        ' it; null goes through NullKey as in InitGroupVals.
                        categorySize += GroupMaps(field.ResultIndex)(If(row(field.ResultIndex), NullKey))
                    Next
                End If
                If HasLegendFields Then
                    legendSize = 0
                    For Each field As LegendField In Chart.LegendFields
                        legendSize += GroupMaps(field.ResultIndex)(If(row(field.ResultIndex), NullKey))
                    Next
                End If
                Dim index As Integer = 0
                For Each field As ValueField In Chart.ValueFields
                    ' Reset per value. Only values of Int32, Int64, Double or Decimal type count
                    ' toward min and max.
                    Dim isNumeric As Boolean? = Nothing
                    Dim val As Object = row(field.ResultIndex)
                    Dim convertible As IConvertible = TryCast(val, IConvertible)
                    If convertible IsNot Nothing Then
                        If Not isNumeric.HasValue Then
                            Select Case convertible.GetTypeCode()
                                Case TypeCode.Int32, TypeCode.Int64, TypeCode.Double, TypeCode.Decimal
                                    isNumeric = True
                            End Select
                        End If
                        If isNumeric Then
                            ' The bounds span all value fields and rows, compared as Decimal.
                            Dim dec As Decimal = convertible.ToDecimal(Nothing)
                            If MinValue.HasValue Then
                                MinValue = Math.Min(MinValue.Value, dec)
                            Else
                                MinValue = dec
                            End If
                            If MaxValue.HasValue Then
                                MaxValue = Math.Max(MaxValue.Value, dec)
                            Else
                                MaxValue = dec
                            End If
                        End If
                    End If
                    Me.Series(legendSize + index).Data(categorySize) = val
                    index += 1
                Next
            Next
        End Sub
        ''' <summary>
        ''' Gets the minimum value in the dataset if numeric.
        ''' </summary>
        Private MinValue As Decimal?
        ''' <summary>
        ''' Gets the maximum value in the dataset if numeric.
        ''' </summary>
        Private MaxValue As Decimal?

        ''' <summary>
        ''' A Pie chart makes every series Pie; otherwise a field's own SeriesType overrides the
        ''' chart's.
        ''' </summary>
        Private Function GetSeriesType(ByVal item As ValueField) As SeriesType
            If Chart.SeriesType = SeriesType.Pie Then Return SeriesType.Pie
            Return If(item.SeriesType, Chart.SeriesType)
        End Function

        ''' <summary>
        ''' Order of precedence: the aggregate's return type, then the scalar function's, then the
        ''' column's own format or type. "year" and list-operation functions get no format, and
        ''' isDate stays False. Categories pass Nothing as the aggregate.
        ''' </summary>
        Private Shared Function GetFormat(ByVal col As QueryColumn, ByVal scalarFunction As QueryFunction, ByVal aggregateFunction As QueryFunction, ByRef isDate As Boolean) As String
            If aggregateFunction IsNot Nothing AndAlso aggregateFunction.ReturnType IsNot Nothing Then
                isDate = (aggregateFunction.ReturnType Is GetType(DateTime))
                Return GetFormat(aggregateFunction.ReturnType)
            End If
            If scalarFunction IsNot Nothing AndAlso scalarFunction.ReturnType IsNot Nothing Then
                If scalarFunction.Id = "year" OrElse scalarFunction.HasListOps Then
                    'Disable format on special functions
                    Return Nothing
                End If
                isDate = (scalarFunction.ReturnType Is GetType(DateTime))
                Return GetFormat(scalarFunction.ReturnType)
            End If
            isDate = (col.ColumnType Is GetType(DateTime))
            If col.HasFormat Then Return col.Format
            Return GetFormat(col.ColumnType)
        End Function

        ''' <summary>
        ''' .NET standard format strings: "d" short date, "n" number with default decimals, "n0"
        ''' number with no decimals.
        ''' </summary>
        Private Shared Function GetFormat(ByVal type As Type) As String
            Select Case type
                Case GetType(DateTime)
                    Return "d"
                Case GetType(Decimal)
                    Return "n"
                Case GetType(Integer), GetType(Long)
                    Return "n0"
                Case Else
                    Return Nothing
            End Select
        End Function

        Private NotInheritable Class ReverseComparer
            Implements IComparer

            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
                Return Comparer.Default.Compare(y, x)
            End Function
        End Class

    End Class
End Namespace
