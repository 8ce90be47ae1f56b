Imports System.Collections.Generic

Imports LorroZa.Core
Imports LorroZa.Core.Queries
Imports LorroZa.Services.Queries

Namespace Services.Queries

  Friend NotInheritable Class AnchorPathFinder

    Friend Shared Function Find(ByVal req As FindAnchorPathsRequest) As FindAnchorPathsDTO

      ' Unrecognised sort columns fall back to Target, so the search always gets a usable order
      ' list.
      Dim orders As List(Of AnchorSearch.Order) = AnchorPathFinder.Convert(req.Orders)

      Dim results As AnchorSearch.Result = AnchorSearch.Search(req.Keywords, orders, req.PageIndex, req.PageSize)

      Dim res As New FindAnchorPathsDTO
      res.TotalCount = results.Count

      For Each path As AnchorPath In results.Paths

        Dim pathDto As New AnchorPathDTO
        ' The Id is the path's hash code, so it tells paths apart only as well as
        ' AnchorPath.GetHashCode does.
        pathDto.Id = path.GetHashCode
        pathDto.Path = path.ToString

        ' The Parts insist they are sorted proximal to distal, 
        ' so the first Part should give us the stem name.
        For Each seg As AnchorPath.Part In path
          Dim et As New EntityTypeDTO
          et.Id = seg.ID
          et.Name = seg.Name
          pathDto.Types.Add(et)
        Next

        ' Assumes every path has at least one part, since First throws on an empty Types list.
        pathDto.Name = pathDto.Types.First.Name
        res.Paths.Add(pathDto)

      Next

      Return res

    End Function

#Region " Convert "

    Private Shared Function Convert(ByVal src As List(Of FindAnchorPathsRequest.Order)) As List(Of AnchorSearch.Order)

      Dim orders As New List(Of AnchorSearch.Order)

      For Each order As FindAnchorPathsRequest.Order In src

        ' AnchorOrderBy
        Dim o As New AnchorSearch.Order
        o.Ascending = order.Ascending

        ' Matched by name, ignoring case. A request column with no AnchorSearch.Column of the same
        ' name sorts by Target instead.
        If Not [Enum].TryParse(Of AnchorSearch.Column)(order.Column.ToString, True, o.Column) Then
          o.Column = AnchorSearch.Column.Target
        End If

        orders.Add(o)

      Next

      Return orders

    End Function

#End Region

  End Class

End Namespace
