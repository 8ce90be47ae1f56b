' Answers session identity lookups by running the Identity.xml query palette over active
' identities, optionally filtered by a name fragment. It returns up to ten rows sorted by name,
' plus the total match count.
Imports Sydatra.Logging
Imports Sydatra.Server.Services
Imports Sydatra.Services

Imports LorroZa.Core.Queries
Imports LorroZa.Services.Security

Namespace Services.Security

  ''' <summary>
  ''' Internal Identity Service.
  ''' </summary>
  Friend NotInheritable Class IdentityService
    Inherits ServiceHost(Of IIdentityService, IdentityService)
    Implements IIdentityService

#Region " Public Methods "

    <SessionOperation()>
    Friend Function Query(ByVal text As String) As ServiceResponse(Of IdentityResults) Implements IIdentityService.Query

      Dim rsp As ServiceResponse(Of IdentityResults)

      Dim results As New IdentityResults

      '
      ' create the identities query
      '
      Dim palette = QueryPalette.Load("Identity.xml")
      Dim qry As New Query(palette, True)
      Dim objectId = palette.Column("ObjectId")
      Dim objectName = palette.Column("ObjectName")
      Dim acctName = palette.Column("AccountID")

      ' Rows are read by position below, so this order fixes the indexes: 0 is ObjectId, 1 is
      ' AccountID and 2 is ObjectName.
      qry.Columns.Add(objectId)
      qry.Columns.Add(acctName)
      qry.Columns.Add(objectName)

      ' A blank or null text adds no name filter, so every active identity can match.
      If (Not String.IsNullOrWhiteSpace(text)) Then
        qry.Filters.Add(objectName.CreateFilter(FilterOperator.Contains, text))
      End If
      qry.AddContextFilter("ActiveOnly")
      qry.OrderBy.Add(OrderDirection.Ascending, objectName)

      '
      ' create the top 10 identities
      '
      Dim result = qry.Execute(0, 10)
      ' Execute(0, 10) yields at most ten rows, while Count, set after the loop, holds the query's
      ' full row count. With 25 matches, Count is 25 and Identities holds 10.
      For Each row In result.Rows
        Dim dto As New IdentityResultDTO With
          {
            .IdentityID = CInt(row(0)),
            .AccountName = CStr(row(1)),
            .DisplayName = CStr(row(2))
          }
        results.Identities.Add(dto)
      Next

      ' 
      ' make note of the total available
      '
      results.Count = qry.GetRowCount()
      rsp = New ServiceResponse(Of IdentityResults)(results)

      Return rsp

    End Function

#End Region

  End Class ' IdentityService

End Namespace
