' Runs paged, sorted searches over a view's columns and filters, and over anchor paths, and shapes
' each hit as a dictionary for the client. The five public column searches each stamp a target
' onto the caller's args and share ExecuteColumnSourceFind, which converts the paging and sort
' info and dispatches to the matching ViewState search. FindAnchorPaths goes to AnchorSearch
' instead and uses only the term and the paging info. Both paths return a SearchResult whose
' ToDictionary yields the data and totalCount pair.
Imports LorroZa.Core.Queries

Namespace Views

    Public Class Finder

        Private Property ViewState As ViewState

        Public Sub New(state As ViewState)
            ViewState = state
        End Sub

        Public Function FindBoundsColumns(args As FindViewComponentsArgs) As SearchResult
            ' Overwrites args.target on the caller's object, so the same args instance shows the
            ' last target searched after the call.
            args.target = SearchTarget.BoundsColumns
            Return ExecuteColumnSourceFind(args)
        End Function

        Public Function FindBoundsFilters(args As FindViewComponentsArgs) As SearchResult
            args.target = SearchTarget.BoundsFilters
            Return ExecuteColumnSourceFind(args)
        End Function

        Public Function FindDesignColumns(args As FindViewComponentsArgs) As SearchResult
            args.target = SearchTarget.DesignColumns
            Return ExecuteColumnSourceFind(args)
        End Function

        Public Function FindDesignFilters(args As FindViewComponentsArgs) As SearchResult
            args.target = SearchTarget.DesignFilters
            Return ExecuteColumnSourceFind(args)
        End Function

        Public Function FindSearchColumns(args As FindViewComponentsArgs) As SearchResult
            args.target = SearchTarget.SearchableColumns
            Return ExecuteColumnSourceFind(args)
        End Function


        ''' <summary>
        ''' Depth, exclude and target are ignored here; the search uses the term, the sort and the
        ''' zero-based page from args.info.
        ''' </summary>
        Public Function FindAnchorPaths(args As FindViewComponentsArgs) As SearchResult
            Dim term As String = args.term
            Dim sort As IList(Of AnchorSearch.Order) = GetAnchorPathSortOrder(args.info)
            Dim result = AnchorSearch.Search(term, sort, args.info.Page.Value - 1)

            Return New SearchResult(result.Count, result.Paths.Select(Function(item) TransformResult(item)).ToList())
        End Function

        ''' <summary>
        ''' Page is one-based and must have a value: page 1 becomes index 0. Target must be one of
        ''' the five column targets, since any other leaves results unset before Count is read. The
        ''' two filter searches take no exclude set.
        ''' </summary>
        Private Function ExecuteColumnSourceFind(args As FindViewComponentsArgs) As SearchResult
            Dim results As ColumnSearch.Results = Nothing
            Dim sort As IList(Of ColumnSearch.OrderBy) = GetColumnSourceSortOrder(args.info)
            Dim index As Integer = args.info.Page.Value - 1

            Select Case args.target
                Case SearchTarget.BoundsColumns
                    results = ViewState.FindBoundsColumns(args.term, args.depth, args.exclude, sort, index)

                Case SearchTarget.BoundsFilters
                    results = ViewState.FindBoundsFilters(args.term, args.depth, sort, index)

                Case SearchTarget.DesignColumns
                    results = ViewState.FindDesignColumns(args.term, args.depth, args.exclude, sort, index)

                Case SearchTarget.DesignFilters
                    results = ViewState.FindDesignFilters(args.term, args.depth, sort, index)

                Case SearchTarget.SearchableColumns
                    results = ViewState.FindSearchColumns(args.term, args.depth, args.exclude, sort, index)

            End Select

            Return New SearchResult(results.Count, results.Columns.Select(Function(item) TransformResult(item)).ToList())
        End Function

        Private Function GetColumnSourceSortOrder(info As PageAndSortInfo) As IList(Of ColumnSearch.OrderBy)
            Return SearchHelper.GetOrder(Of ColumnSearch.OrderBy, ColumnSearch.Column)(info)
        End Function

        Private Function GetAnchorPathSortOrder(info As PageAndSortInfo) As IList(Of AnchorSearch.Order)
            Return SearchHelper.GetOrder(Of AnchorSearch.Order, AnchorSearch.Column)(info)
        End Function

        ''' <summary>
        ''' Width is fixed at 150, and name and defaultName both take the source's name; sources
        ''' lists the column's source paths.
        ''' </summary>
        Private Function TransformResult(item As ColumnSource) As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From
                   {
                    {"id", item.Column.Id},
                    {"name", item.Name},
                    {"defaultName", item.Name},
                    {"width", 150},
                    {"foundIn", item.FoundIn},
                    {"usedBy", item.UsedBy},
                    {"sources", item.Column.GetSourcePaths()}
                }
        End Function

        Private Function TransformResult(item As AnchorPath) As Dictionary(Of String, Object)
            Return New Dictionary(Of String, Object) From
               {
                    {"id", item.Target.ID},
                    {"target", item.Target.Name},
                    {"path", item.ToString()},
                    {"parts", TransformAnchorPathParts(item)}
               }
        End Function

        ''' <summary>
        ''' Enumerates the path's steps in order, yielding one id and name pair per step.
        ''' </summary>
        Private Function TransformAnchorPathParts(path As AnchorPath) As List(Of Dictionary(Of String, Object))
            Dim parts As New List(Of Dictionary(Of String, Object))
            Dim part As Dictionary(Of String, Object)

            For Each item In path
                part = New Dictionary(Of String, Object)
                part.Add("id", item.ID)
                part.Add("name", item.Name)
                parts.Add(part)
            Next

            Return parts
        End Function

        ''' <summary>
        ''' Count comes from the search result's own Count and is kept apart from the number of
        ''' entries in Results.
        ''' </summary>
        Public Class SearchResult

            Public Property Count As Integer

            Public Property Results As New List(Of Dictionary(Of String, Object))

            Public Sub New()
            End Sub

            Public Sub New(count As Integer, results As List(Of Dictionary(Of String, Object)))
                Me.Count = count
                Me.Results = results
            End Sub

            Public Function ToDictionary() As Dictionary(Of String, Object)
                Return New Dictionary(Of String, Object) From
                    {
                        {"data", Me.Results},
                        {"totalCount", Me.Count}
                    }
            End Function

        End Class


    End Class

End Namespace
