' Runs a paged column search over a query palette and turns the hits into ColumnDTOs. Find
' converts the request's category and References flag into include and exclude bit masks, picks
' the filterable or visible column set, and converts the requested sort orders. It then passes all
' of this to ColumnSearch.Search, with keyword matching limited to name, used-by and found-in.
' Each returned column is copied into a DTO with its source names and paths.
Imports System.Collections.Generic

Imports LorroZa.Core
Imports LorroZa.Core.Queries
Imports LorroZa.Services.Queries

Namespace Services.Queries

  Friend NotInheritable Class ColumnFinder

    Friend Shared Function Find(ByVal req As FindColumnsRequest, _
                                ByVal pal As QueryPalette, _
                                ByVal filterable As Boolean) As FindColumnsDTO


      Dim include As Integer = 0
      ' Exclude stays at 96 unless References widens include; then exclude becomes Not include, so
      ' every bit outside include is excluded.
      Dim exclude As Integer = 96

      ' A category outside these four cases leaves include at 0 and exclude at 96.
      Select Case req.Category

        Case FindColumnsRequest.ColumnCategory.All
          ' -97 is Not 96, so All includes every bit except the excluded ones. With References,
          ' -97 Or 96 gives -1, and exclude becomes Not -1, which is 0.
          include = -97
          If req.References Then
            include = include Or 96
            exclude = Not include
          End If

        Case FindColumnsRequest.ColumnCategory.Common
          include = 3846
          If req.References Then
            include = include Or 96
            exclude = Not include
          End If

        Case FindColumnsRequest.ColumnCategory.SingleSelect
          include = 12
          If req.References Then
            include = include Or 32
            exclude = Not include
          End If

        Case FindColumnsRequest.ColumnCategory.MultiSelect
          include = 1040
          If req.References Then
            include = include Or 32
            exclude = Not include
          End If

      End Select

      Dim cols As IEnumerable(Of QueryColumn) = _
        If(filterable, pal.FilterableColumns, pal.VisibleColumns)

#Region " Order "

      Dim orders As List(Of ColumnSearch.OrderBy) = ColumnFinder.Convert(req.Orders)

#End Region

      ' The three keyword columns are combined as flags with Or, so keywords are matched against
      ' any of them.
      Dim results As ColumnSearch.Results = _
        ColumnSearch.Search(cols, _
                            req.Depth, _
                            req.Keywords, _
                            ColumnSearch.Column.Name Or ColumnSearch.Column.UsedBy Or ColumnSearch.Column.FoundIn, _
                            include, _
                            exclude, _
                            req.Include, _
                            req.Exclude, _
                            req.Names, _
                            Not req.Condense, _
                            orders, _
                            req.PageIndex, _
                            req.PageSize)

      Dim res As New FindColumnsDTO
      res.TotalCount = results.Count

      For Each source In results.Columns
        Dim colDTO As ColumnDTO = ColumnFinder.Create(source.Column)
        res.Columns.Add(colDTO)
      Next

      Return res

    End Function

#Region " Convert "

    Private Shared Function Convert(ByVal src As List(Of FindColumnsRequest.Order)) As List(Of ColumnSearch.OrderBy)

      Dim orders As New List(Of ColumnSearch.OrderBy)

      For Each order As FindColumnsRequest.Order In src

        ' ColumnOrderBy
        Dim o As New ColumnSearch.OrderBy
        o.Ascending = order.Ascending

        ' Names are matched ignoring case, and a request column with no ColumnSearch.Column of the
        ' same name sorts by Name instead.
        If Not [Enum].TryParse(Of ColumnSearch.Column)(order.Column.ToString, True, o.Column) Then
          o.Column = ColumnSearch.Column.Name
        End If

        orders.Add(o)

      Next

      Return orders

    End Function

    Private Shared Function Create(ByVal src As QueryColumn) As ColumnDTO
      Dim dto As New ColumnDTO
      dto.Id = src.Id
      dto.Name = src.Name
      ' UsedBy, FoundIn and Sources are all read from the column's own source information.
      dto.UsedBy = src.GetSourceNames
      dto.FoundIn = src.GetSourcePath
      dto.Sources = New ColumnDTO.SourcesDTO(src.GetSourcePaths)
      Return dto
    End Function

#End Region

  End Class

End Namespace
