' Turns one query run for a view into a result object. The constructor takes the view state, the
' query and its result, and stores the result rows, the query's row count and several filter
' summaries in public properties. It then HTML-encodes the string cells of those rows in place,
' and ToDictionary exposes the properties under fixed keys. Every summary starts from the same
' template with all parts switched off, and each builder turns on only what it reports.
Imports LorroZa.Core.Queries

Namespace Views
    Public Class QueryResultInfo
        Public Sub New(viewState As ViewState, query As Query, queryResult As QueryResult)
            Me.Filters = GetFilters(viewState)
            Me.Query = query
            Me.QueryResult = queryResult
            ' FormatResults later rewrites string cells through this same reference, so the rows
            ' returned here are the ones that get encoded.
            Me.Data = queryResult.GetRows()
            ' The total comes from the query itself rather than from counting Data.
            Me.RecordCount = query.GetRowCount()
            Me.Summary = GetSummary(viewState)
            Me.FiltersSummary = GetFiltersSummary(viewState)
            ' Must stay after the assignments above, because it reads both Data and QueryResult.
            Me.FormatResults()
        End Sub

        Public Property Filters As IList(Of String)
        Public Property Data As IList(Of IDictionary(Of String, Object))
        Public Property RecordCount As Int64
        Public Property Summary As String
        Public Property FiltersSummary As Object

        Private Property Query As Query
        Private Property QueryResult As QueryResult

        ''' <summary>
        ''' The keys are "filterSummary" for Summary and "filtersSummary" for FiltersSummary, one
        ''' letter apart, so clients must use the exact spelling; RecordCount is sent as
        ''' "totalCount".
        ''' </summary>
        Public Function ToDictionary() As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From {
                {"filters", Me.Filters},
                {"data", Me.Data},
                {"totalCount", Me.RecordCount},
                {"filterSummary", Me.Summary},
                {"filtersSummary", Me.FiltersSummary}
            }
        End Function
        ''' <summary>
        ''' Returns the Id of each design column filter in the design's order, or an empty list when
        ''' there are none.
        ''' </summary>
        Private Function GetFilters(state As ViewState) As List(Of String)
            Dim f As List(Of String)
            f = New List(Of String)
            For Each filter As ViewFilter In state.Design.ColumnFilters
                f.Add(filter.Id)
            Next
            Return f
        End Function
        ''' <summary>
        ''' Combines column filters and design conditions into one text, but not bounds; an empty
        ''' result becomes Nothing, so callers get null instead of an empty string.
        ''' </summary>
        Private Shared Function GetSummary(viewState As ViewState) As String
            Dim s As ViewFilter.SummarySettings
            Dim summary As String
            s = GetSummarySettings()
            summary = String.Empty
            s.IncludeColumnFilters = True
            s.IncludeDesign = True
            summary = viewState.ToSummary(s)
            If Not String.IsNullOrEmpty(summary) Then Return summary
            Return Nothing
        End Function
        ''' <summary>
        ''' Builds an object with three parts: inline, bounds and design. Each part holds a count
        ''' and the summary text for just that kind of filter.
        ''' </summary>
        Private Shared Function GetFiltersSummary(viewState As ViewState) As Object
            Return New With {
                .inline = GetInlineFiltersSummary(viewState),
                .bounds = GetBoundsFiltersSummary(viewState),
                .design = GetDesignFiltersSummary(viewState)
            }
        End Function
        Private Shared Function GetInlineFiltersSummary(viewState As ViewState) As Object
            Dim s As ViewFilter.SummarySettings
            s = GetSummarySettings()
            s.IncludeColumnFilters = True
            ' The count is every column filter, not only the active ones as in the design and
            ' bounds parts.
            Return New With {.count = viewState.Design.ColumnFilters.Count, .text = viewState.ToSummary(s)}
        End Function
        Private Shared Function GetDesignFiltersSummary(viewState As ViewState) As Object
            Dim s As ViewFilter.SummarySettings
            s = GetSummarySettings()
            s.IncludeDesign = True
            ' The count covers only the active filters in the design condition.
            Return New With {.count = viewState.Design.Condition.GetActiveFilterCount(), .text = viewState.ToSummary(s)}
        End Function
        Private Shared Function GetBoundsFiltersSummary(viewState As ViewState) As Object
            Dim s As ViewFilter.SummarySettings
            s = GetSummarySettings()
            s.IncludeBounds = True
            ' Same shape as the design part, but it reads the bounds condition and enables only
            ' the bounds text.
            Return New With {.count = viewState.Bounds.Condition.GetActiveFilterCount(), .text = viewState.ToSummary(s)}
        End Function
        Private Sub FormatResults()
            Dim val As String
            Dim cols As HashSet(Of String)
            val = Nothing
            cols = New HashSet(Of String)
            ' Collects the ids of columns whose type name equals String's; only cells in these
            ' columns are encoded below.
            For Each col As QueryColumn In Me.QueryResult.Columns
                If col.ColumnType.Name.Equals(GetType(String).Name) Then
                    cols.Add(col.Id)
                End If
            Next
            ' Each row is changed in place, one string column at a time.
            For Each row As IDictionary(Of String, Object) In Me.Data
                For Each colId As String In cols
                    val = CStr(row(colId))
                    ' The text is encoded first and then given breaks, so the added tags stay
                    ' markup. For example, "a<b" CRLF "c" becomes "a&lt;b<br/>c". Only CRLF pairs
                    ' are replaced, so a lone LF stays. Empty and whitespace-only cells are left
                    ' unchanged.
                    If Not String.IsNullOrWhiteSpace(val) Then row(colId) = System.Net.WebUtility.HtmlEncode(val).Replace(vbCrLf, "<br/>")
                Next
            Next
        End Sub
        ''' <summary>
        ''' Returns a new settings object on each call, so one caller switching a flag does not
        ''' affect another. The condition, operator, value and parentheses are wrapped in colored
        ''' HTML, while names pass through unchanged as plain {0}.
        ''' </summary>
        Private Shared Function GetSummarySettings() As ViewFilter.SummarySettings
            Return New ViewFilter.SummarySettings() With {
                .IncludeBounds = False,
                .IncludeColumnFilters = False,
                .IncludeDesign = False,
                .ConditionFormat = "<span style=""color:var(--veldemex-system-red-muted);"">{0}</span>",
                .NameFormat = "{0}",
                .OperatorFormat = "<span style=""color:var(--veldemex-system-blue);"">{0}</span>",
                .ValueFormat = "<span style=""color:var(--veldemex-system-green);"">{0}</span>",
                .LeftParen = "<b style=""color:var(--veldemex-system-purple);"">( </b>",
                .RightParen = "<b style=""color:var(--veldemex-system-purple);""> )</b>"
            }
        End Function
    End Class
End Namespace
