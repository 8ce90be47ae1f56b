' Converts chart elements to and from their transfer objects in both directions by registering two
' AutoMapper maps, each backed by a nested type converter. Each converter's ConvertCore hands off
' to a shared Convert method, which copies scalar values in place and calls one helper per child
' collection (dynamics, category, legend and value fields), plus a recursive helper for the
' condition tree. The outbound direction also fills in display names from the attached column,
' function and operator objects, and copies chart data and errors. The inbound direction copies
' none of those names, data or errors, and trims the function and auto-value IDs it reads.
Imports AutoMapper
Imports LorroZa.Core.Canvas
Imports LorroZa.Core.Canvas.Charts
Imports LorroZa.Core.Queries
Imports LorroZa.Server.Services.Queries
Imports LorroZa.Services.Canvas
Imports LorroZa.Services.Canvas.Charts
Imports LorroZa.Services.Queries
Imports Sydatra.Core.Collections
Imports Sydatra.Core.Extensions

Namespace Services.Canvas

    Friend NotInheritable Class ChartProfile
        Inherits Profile

        ''' <summary>
        ''' IncludeBase links each map to the Element/ElementDTO base map, while ConvertUsing hands
        ''' the whole conversion to the custom converter, so any new chart property must be copied
        ''' by hand in Convert on both sides.
        ''' </summary>
        Protected Overrides Sub Configure()
            Me.CreateMap(Of ChartElement, ChartDTO)() _
                .IncludeBase(Of Element, ElementDTO)() _
                .ConvertUsing(New ToChartDTO())
            Me.CreateMap(Of ChartDTO, ChartElement)() _
                .IncludeBase(Of ElementDTO, Element)() _
                .ConvertUsing(New ToChartElement())
        End Sub

        ''' <summary>
        ''' Builds a ChartDTO from a ChartElement, resolving display names from the element's
        ''' attached objects along the way.
        ''' </summary>
        Private NotInheritable Class ToChartDTO
            Inherits TypeConverter(Of ChartElement, ChartDTO)

            Protected Overrides Function ConvertCore(ByVal src As ChartElement) As ChartDTO
                ' AutoMapper calls ConvertCore, and the work is kept in shared methods that depend
                ' only on their arguments.
                Return ToChartDTO.Convert(src)
            End Function

            Private Shared Function Convert(ByVal src As ChartElement) As ChartDTO
                Dim dst As New ChartDTO()

                dst.ID = src.ID
                ' Attributes are added to the DTO's existing collection rather than replacing it,
                ' so the DTO constructor must create that collection.
                dst.Attributes.Add(src.Attributes)
                ToChartDTO.ConvertDynamics(src, dst)

                ' cached values
                dst.CacheAgeMins = src.CacheAgeMins
                dst.CacheExpiration = src.CacheExpiration
                dst.CacheLastUpdated = src.CacheLastUpdated
                dst.CacheEntityID = src.CacheEntityID
                ' CacheDocumentID is nullable on the element, so a missing value leaves the DTO
                ' field at its default, whereas the inbound side assigns it directly.
                If src.CacheDocumentID.HasValue Then dst.CacheDocumentID = src.CacheDocumentID.Value

                ' context
                dst.Context = AutoMapper.Mapper.Map(Of ElementContext, ElementContextDTO)(src.Context)

                ' properties
                dst.SeriesType = src.SeriesType.ToString().ToLower()
                ' SeriesType, just above, is sent as lowercase enum text, and ToChartElement reads
                ' it back with ToEnum.
                dst.TemplateId = src.TemplateId
                ' Anchor has its own converter, which has an overload for each direction.
                dst.Anchor = AnchorConverter.Convert(src.Anchor)

                ' filters
                dst.Condition = ToChartDTO.ToCondition(src.Condition, True)

                ' category fields
                ToChartDTO.ConvertCategoryFields(src, dst)

                ' legend fields
                ToChartDTO.ConvertLegendFields(src, dst)

                ' value fields
                ToChartDTO.ConvertValueFields(src, dst)

                ' EnforceSecurity is copied in both directions, so a client can change it.
                dst.EnforceSecurity = src.EnforceSecurity

                ' data
                If src.Data IsNot Nothing Then
                    ' Data exists only after the chart has been run, so a DTO from an element that
                    ' has not been run keeps Data unset.
                    ToChartDTO.ConvertData(src, dst)
                End If

                ' errors
                If src.HasErrors Then
                    ' The list is created only when errors exist, so clients see no Errors list at
                    ' all for a chart without errors, not an empty one.
                    dst.Errors = New List(Of ElementErrorDTO)()
                    For Each s As ElementError In src.Errors
                        Dim d As ElementErrorDTO = AutoMapper.Mapper.Map(Of ElementError, ElementErrorDTO)(s)
                        dst.Errors.Add(d)
                    Next
                End If

                Return dst
            End Function

            ''' <summary>
            ''' isRoot lets an empty top-level condition collapse to Nothing, while nested
            ''' conditions are always converted, even when empty, so the shape of the tree is kept.
            ''' </summary>
            Private Shared Function ToCondition(ByVal src As ChartCondition, ByVal isRoot As Boolean) As ConditionDTO
                ' root element used a filter? If not, early exit
                If isRoot AndAlso src.IsEmpty() Then
                    Return Nothing
                End If

                Dim dst As New ConditionDTO() With {
                    .Id = src.ID,
                    .IsEnabled = src.IsEnabled,
                    .OperatorName = src.Operator.ToString()
                }

                ' conditions
                For Each s As ChartCondition In src.Conditions
                    ' Children are passed False, so an empty child group is still sent and its
                    ' position among siblings is kept.
                    dst.Conditions.Add(ToCondition(s, False))
                Next

                ' filters
                For Each s As ChartFilter In src.Filters
                    ' ColumnName is read through s.Column, so each filter must have its column
                    ' loaded before conversion.
                    Dim d As New FilterDTO() With {
                        .Id = s.ID,
                        .ColumnId = s.ColumnId,
                        .ColumnName = s.Column.Name,
                        .IsEnabled = s.IsEnabled,
                        .Value = s.Value,
                        .Verse = s.Verse
                    }
                    ' Scalar function, operator and auto value are optional, and each is sent only
                    ' when present, leaving its ID and name fields unset otherwise.
                    If s.ScalarFunction IsNot Nothing Then
                        d.ScalarFunctionId = s.ScalarFunction.Id
                        d.ScalarFunctionName = s.ScalarFunction.Name
                    End If
                    If s.Operator <> FilterOperator.None Then
                        ' The operator goes out as its integer value, the form ToChartElement
                        ' casts back, together with a display name looked up from OperatorInfo.
                        d.OperatorId = CInt(s.Operator)
                        d.OperatorName = OperatorInfo.GetOperator(s.Operator).Name
                    End If
                    If s.AutoValue IsNot Nothing Then
                        d.AutoValueId = s.AutoValue.Id
                        d.AutoValueName = s.AutoValue.Name
                    End If
                    dst.Filters.Add(d)
                Next

                Return dst
            End Function

            ''' <summary>
            ''' Sort direction becomes a boolean, so any direction other than Ascending is sent as
            ''' SortAscending = False.
            ''' </summary>
            Private Shared Sub ConvertCategoryFields(ByVal src As ChartElement, ByVal dst As ChartDTO)
                For Each s As CategoryField In src.CategoryFields
                    Dim d As New CategoryFieldDTO With {
                        .Id = s.ID,
                        .ColumnId = s.ColumnId,
                        .ColumnName = s.Column.Name,
                        .NullValue = s.NullValue,
                        .SortAscending = (s.Direction = OrderDirection.Ascending)
                    }
                    If s.ScalarFunction IsNot Nothing Then
                        d.ScalarFunctionId = s.ScalarFunction.Id
                        d.ScalarFunctionName = s.ScalarFunction.Name
                    End If
                    dst.CategoryFields.Add(d)
                Next
            End Sub

            ''' <summary>
            ''' Same shape as ConvertCategoryFields: column name from the loaded column, optional
            ''' scalar function, direction as a boolean.
            ''' </summary>
            Private Shared Sub ConvertLegendFields(ByVal src As ChartElement, ByVal dst As ChartDTO)
                For Each s As LegendField In src.LegendFields
                    Dim d As New LegendFieldDTO With {
                        .Id = s.ID,
                        .ColumnId = s.ColumnId,
                        .ColumnName = s.Column.Name,
                        .NullValue = s.NullValue,
                        .SortAscending = (s.Direction = OrderDirection.Ascending)
                    }
                    If s.ScalarFunction IsNot Nothing Then
                        d.ScalarFunctionId = s.ScalarFunction.Id
                        d.ScalarFunctionName = s.ScalarFunction.Name
                    End If
                    dst.LegendFields.Add(d)
                Next
            End Sub

            ''' <summary>
            ''' Value fields also carry an optional aggregate function and an optional per-field
            ''' series type, which overrides the chart's own SeriesType and is sent in the same
            ''' lowercase form.
            ''' </summary>
            Private Shared Sub ConvertValueFields(ByVal src As ChartElement, ByVal dst As ChartDTO)
                For Each s As ValueField In src.ValueFields
                    Dim d As New ValueFieldDTO() With {
                        .Id = s.ID,
                        .ColumnId = s.ColumnId,
                        .ColumnName = s.Column.Name,
                        .Name = s.CustomName
                    }
                    If s.ScalarFunction IsNot Nothing Then
                        d.ScalarFunctionId = s.ScalarFunction.Id
                        d.ScalarFunctionName = s.ScalarFunction.Name
                    End If
                    If s.AggregateFunction IsNot Nothing Then
                        d.AggregateFunctionId = s.AggregateFunction.Id
                        d.AggregateFunctionName = s.AggregateFunction.Name
                    End If
                    If s.SeriesType.HasValue Then
                        ' For example, a value field whose SeriesType holds a member named Line is
                        ' sent as "line".
                        d.SeriesType = s.SeriesType.Value.ToString().ToLower()
                    End If
                    dst.ValueFields.Add(d)
                Next
            End Sub

            ''' <summary>
            ''' Only called when src.Data is set. The min and max bounds are copied, then each
            ''' category and each series is copied in source order, with its raw values wrapped in
            ''' ChartDataDTO.Values.
            ''' </summary>
            Private Shared Sub ConvertData(ByVal src As ChartElement, ByVal dst As ChartDTO)
                dst.Data = New ChartDataDTO() With {
                    .MinValue = src.Data.MinValue,
                    .MaxValue = src.Data.MaxValue
                }

                For Each cat As ChartCategory In src.Data.Categories
                    Dim dstCat As New ChartCategoryDTO() With {
                        .Data = New ChartDataDTO.Values(cat.Data),
                        .Format = cat.Format,
                        .IsDate = cat.IsDate
                    }
                    dst.Data.Categories.Add(dstCat)
                Next

                For Each srcSeries As ChartSeries In src.Data.Series
                    Dim dstSeries As New ChartSeriesDTO() With {
                        .Name = srcSeries.Name,
                        .Type = srcSeries.Type.ToString().ToLower(),
                        .Data = New ChartDataDTO.Values(srcSeries.Data),
                        .Format = srcSeries.Format,
                        .IsDate = srcSeries.IsDate
                    }
                    dst.Data.Series.Add(dstSeries)
                Next
            End Sub

            ''' <summary>
            ''' Dynamic properties pair a variable with a client path and a server path, and are
            ''' copied one for one in both directions.
            ''' </summary>
            Private Shared Sub ConvertDynamics(ByVal src As ChartElement, ByVal dst As ChartDTO)
                For Each d As DynamicProperty In src.Dynamics
                    dst.Dynamics.Add(
                        New DynamicPropertyDTO() With {
                            .VariableID = d.VariableID,
                            .ClientPath = d.ClientPath,
                            .ServerPath = d.ServerPath
                        }
                    )
                Next
            End Sub

        End Class

        ''' <summary>
        ''' Rebuilds a ChartElement from a client DTO, taking IDs only and ignoring the display
        ''' names, data and errors the DTO may carry.
        ''' </summary>
        Private NotInheritable Class ToChartElement
            Inherits TypeConverter(Of ChartDTO, ChartElement)

            Protected Overrides Function ConvertCore(ByVal src As ChartDTO) As ChartElement
                Return ToChartElement.Convert(src)
            End Function

            Private Shared Function Convert(ByVal src As ChartDTO) As ChartElement
                ' The ID goes through the constructor here, unlike the outbound side, which
                ' assigns dst.ID.
                Dim dst As New ChartElement(src.ID)

                dst.Attributes.Add(src.Attributes)
                ToChartElement.ConvertDynamics(src, dst)

                ' cached values
                dst.CacheAgeMins = src.CacheAgeMins
                dst.CacheExpiration = src.CacheExpiration
                dst.CacheLastUpdated = src.CacheLastUpdated
                dst.CacheDocumentID = src.CacheDocumentID
                dst.CacheEntityID = src.CacheEntityID

                ' context
                dst.Context = Mapper.Map(Of ElementContextDTO, ElementContext)(src.Context)

                ' properties
                If Not String.IsNullOrWhiteSpace(src.SeriesType) Then
                    ' Blank or missing text leaves SeriesType at the value the ChartElement
                    ' constructor gives it.
                    dst.SeriesType = src.SeriesType.ToEnum(Of SeriesType)(True)
                End If
                dst.TemplateId = src.TemplateId
                dst.Anchor = AnchorConverter.Convert(src.Anchor)

                ' filters
                dst.Condition = ToChartElement.ToCondition(src.Condition)

                ' category fields
                ToChartElement.ConvertCategoryFields(src, dst)

                ' legend fields
                ToChartElement.ConvertLegendFields(src, dst)

                ' value fields
                ToChartElement.ConvertValueFields(src, dst)

                dst.EnforceSecurity = src.EnforceSecurity

                ' Data and Errors are not copied back, so an element built from a DTO has no
                ' results until it is run again.
                Return dst
            End Function

            ''' <summary>
            ''' A null DTO at any depth becomes an empty condition, so the element's condition tree
            ''' never holds Nothing entries.
            ''' </summary>
            Private Shared Function ToCondition(ByVal src As ConditionDTO) As ChartCondition
                If src Is Nothing Then Return New ChartCondition()

                Dim dst As ChartCondition = New ChartCondition(src.Id) With {
                    .IsEnabled = src.IsEnabled,
                    .Operator = src.OperatorName.ToEnum(Of LogicalOperator)(True)
                }

                For Each childSrc As ConditionDTO In src.Conditions
                    dst.Conditions.Add(ToCondition(childSrc))
                Next

                For Each filterSrc As FilterDTO In src.Filters
                    ' OperatorId is cast straight to FilterOperator, so the number must match the
                    ' integer the outbound side sent, and ColumnName and OperatorName are ignored.
                    Dim filterDst As ChartFilter = New ChartFilter(filterSrc.Id) With {
                        .ColumnId = filterSrc.ColumnId,
                        .IsEnabled = filterSrc.IsEnabled,
                        .Operator = CType(filterSrc.OperatorId, FilterOperator),
                        .Value = filterSrc.Value,
                        .Verse = filterSrc.Verse
                    }
                    ' Function and auto-value IDs are set only when non-blank and are trimmed. For
                    ' example, " sum " is stored as "sum", and "  " leaves the property unset.
                    If Not String.IsNullOrWhiteSpace(filterSrc.ScalarFunctionId) Then
                        filterDst.ScalarFunctionId = filterSrc.ScalarFunctionId.Trim()
                    End If
                    If Not String.IsNullOrWhiteSpace(filterSrc.AutoValueId) Then
                        filterDst.AutoValueId = filterSrc.AutoValueId.Trim()
                    End If
                    dst.Filters.Add(filterDst)
                Next

                Return dst
            End Function

            ''' <summary>
            ''' SortAscending True maps to Ascending and False to Descending, so a round trip turns
            ''' any other direction into Descending.
            ''' </summary>
            Private Shared Sub ConvertCategoryFields(ByVal src As ChartDTO, ByVal dst As ChartElement)
                For Each srcField As CategoryFieldDTO In src.CategoryFields
                    Dim dstField As New CategoryField(srcField.Id) With {
                        .ColumnId = srcField.ColumnId,
                        .Direction = If(srcField.SortAscending, OrderDirection.Ascending, OrderDirection.Descending),
                        .NullValue = srcField.NullValue
                    }
                    If Not String.IsNullOrWhiteSpace(srcField.ScalarFunctionId) Then
                        dstField.ScalarFunctionId = srcField.ScalarFunctionId.Trim()
                    End If
                    dst.CategoryFields.Add(dstField)
                Next
            End Sub

            ''' <summary>
            ''' Mirrors ConvertCategoryFields for legend fields: the column is linked by ColumnId
            ''' only, and the scalar function is taken only when its ID is non-blank.
            ''' </summary>
            Private Shared Sub ConvertLegendFields(ByVal src As ChartDTO, ByVal dst As ChartElement)
                For Each srcField As LegendFieldDTO In src.LegendFields
                    Dim dstField As New LegendField(srcField.Id) With {
                        .ColumnId = srcField.ColumnId,
                        .Direction = If(srcField.SortAscending, OrderDirection.Ascending, OrderDirection.Descending),
                        .NullValue = srcField.NullValue
                    }
                    If Not String.IsNullOrWhiteSpace(srcField.ScalarFunctionId) Then
                        dstField.ScalarFunctionId = srcField.ScalarFunctionId.Trim()
                    End If
                    dst.LegendFields.Add(dstField)
                Next
            End Sub

            ''' <summary>
            ''' The DTO's Name becomes CustomName, and the optional scalar function, aggregate
            ''' function and series type are each applied only when their text is non-blank.
            ''' </summary>
            Private Shared Sub ConvertValueFields(ByVal src As ChartDTO, ByVal dst As ChartElement)
                For Each srcField As ValueFieldDTO In src.ValueFields
                    Dim dstField As New ValueField(srcField.Id) With {
                        .ColumnId = srcField.ColumnId,
                        .CustomName = srcField.Name
                    }
                    If Not String.IsNullOrWhiteSpace(srcField.ScalarFunctionId) Then
                        dstField.ScalarFunctionId = srcField.ScalarFunctionId.Trim()
                    End If
                    If Not String.IsNullOrWhiteSpace(srcField.AggregateFunctionId) Then
                        dstField.AggregateFunctionId = srcField.AggregateFunctionId.Trim()
                    End If
                    If Not String.IsNullOrWhiteSpace(srcField.SeriesType) Then
                        ' A blank per-field series type leaves the field's SeriesType unset, so
                        ' the chart-level type applies.
                        dstField.SeriesType = srcField.SeriesType.ToEnum(Of SeriesType)(True)
                    End If
                    dst.ValueFields.Add(dstField)
                Next
            End Sub

            ''' <summary>
            ''' Each DTO entry becomes a new DynamicProperty, and the entries are added to the
            ''' element's existing Dynamics collection.
            ''' </summary>
            Private Shared Sub ConvertDynamics(ByVal src As ChartDTO, ByVal dst As ChartElement)
                For Each d As DynamicPropertyDTO In src.Dynamics
                    dst.Dynamics.Add(
                        New DynamicProperty() With {
                            .VariableID = d.VariableID,
                            .ClientPath = d.ClientPath,
                            .ServerPath = d.ServerPath
                        }
                    )
                Next
            End Sub

        End Class

    End Class

End Namespace
