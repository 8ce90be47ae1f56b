' Runs a paged keyword search over the "EntitySearch" view and returns one page of results
' together with the entity-type filters a caller can offer. Search builds the query through
' CreateQuery, executes it for the requested page, maps each row through the row overload of
' Convert, and then derives totals from a separate row count. GetFilters builds the filter list
' from a system setting and falls back to a fixed default list when that setting yields nothing.
' None of the helpers keep state between calls.
#Region "Imports"

Imports LorroZa.Services.Search
Imports Sydatra.Server.Services
Imports Sydatra.Services
Imports Sydatra.Data.Entities
Imports LorroZa.Core
Imports LorroZa.Core.Queries
Imports LorroZa.Core.Files
Imports Sydatra.Core.Extensions

#End Region
Namespace Services.Search


    ''' <summary>
    ''' Search service.
    ''' </summary>
    Friend NotInheritable Class SearchService
        Inherits ServiceHost(Of ISearchService, SearchService)
        Implements ISearchService

#Region "Constants"

        ''' <summary>
        ''' Column keys of the rows returned by the "EntitySearch" view; all except ENTITY_TYPE_ID
        ''' are read by the row Convert, and ENTITY_TYPE_ID is used only as the palette key for the
        ''' type filter.
        ''' </summary>
        Private Const ENTITY_ID As String = "ObjectId"
        Private Const ENTITY_ICON As String = "Icon"
        Private Const ENTITY_NAME As String = "Name"
        Private Const ENTITY_DESCRIPTION As String = "Description"
        Private Const ENTITY_CREATED_BY As String = "CreatedBy"
        Private Const ENTITY_CREATED_DATE As String = "CreatedDate"
        Private Const ENTITY_TYPE_ID As String = "TypeID"
        Private Const ENTITY_TYPE_NAME As String = "TypeName"
        Private Const ENTITY_IS_FILE As String = "IsFile"
        Private Const FILE_PARENT_ID As String = "ParentID"
        Private Const FILE_FOLDER_ID As String = "FolderID"

#End Region

#Region "Service"

        ''' <summary>
        ''' Returns the search results.
        ''' </summary>
        <SessionOperation>
        Friend Function Search(req As SearchRequest) As ServiceResponse(Of SearchResultsDTO) Implements ISearchService.Search

            ' The filter list is rebuilt on every call, and the request's keyword, filter and page
            ' index are echoed back so the caller can render its current state.
            Dim result As New SearchResultsDTO With {
                                                    .Keyword = req.Keyword,
                                                    .FilterID = req.FilterID,
                                                    .Filters = GetFilters(),
                                                    .Results = New SearchResultCollection(),
                                                    .PageIndex = req.PageIndex
                                                    }

            Dim q As Query = CreateQuery(req)

            ' A missing page size defaults to 20; the same value drives both Execute and the
            ' page-count calculation.
            Dim pagesize As Integer = If(req.PageSize.HasValue, req.PageSize.Value, 20)
            ' Execute returns only the rows of the requested page, so TotalResults cannot be taken
            ' from these rows.
            Dim qr As QueryResult = q.Execute(req.PageIndex, pagesize)

            For Each row As Dictionary(Of String, Object) In qr.GetRows()
                result.Results.Add(Convert(row))
            Next

            ' The total comes from GetRowCount on the query, covering every matching row rather
            ' than just this page.
            result.TotalResults = q.GetRowCount()
            ' Decimal division rounds partial pages up: 45 results at 20 per page gives 2.25,
            ' which becomes 3 pages, and 0 results gives 0 pages.
            result.TotalPages = System.Convert.ToInt32(Math.Ceiling(CDec(result.TotalResults) / pagesize))


            Return New ServiceResponse(Of SearchResultsDTO)(result)

        End Function

#End Region

#Region "Private Shared"

        Private Shared Function Convert(et As EntityType) As SearchFilterDTO

            Return New SearchFilterDTO With {
                                                        .ID = et.Id,
                                                        .Icon = et.Icon,
                                                        .Name = et.Name
                                                       }

        End Function

        ''' <summary>
        ''' Reads every value by its column key, so a row lacking any of these keys makes the
        ''' Dictionary indexer throw; only ParentID and FolderID are converted explicitly with CInt.
        ''' </summary>
        Private Shared Function Convert(row As Dictionary(Of String, Object)) As SearchResultDTO

            Dim dto As New SearchResultDTO With {
                                                 .ID = row(ENTITY_ID),
                                                 .Icon = row(ENTITY_ICON),
                                                 .Name = row(ENTITY_NAME),
                                                 .Description = row(ENTITY_DESCRIPTION),
                                                 .CreatedBy = row(ENTITY_CREATED_BY),
                                                 .CreatedDate = row(ENTITY_CREATED_DATE),
                                                 .TypeName = row(ENTITY_TYPE_NAME),
                                                 .IsFile = row(ENTITY_IS_FILE),
                                                 .ParentID = CInt(row(FILE_PARENT_ID)),
                                                 .FolderID = CInt(row(FILE_FOLDER_ID))
                                                }

            Return dto

        End Function

        Private Shared Function CreateQuery(req As SearchRequest) As Query

            Dim view As View = View.Load("EntitySearch")
            ' The keyword is passed to CreateQuery, and the view state is resolved through a
            ' provider that is keyed by the view's Id.
            Dim q As Query = view.GetState(GetProvider(view.Id)).CreateQuery(req.Keyword)

            ' The type filter is added only when FilterID has a value, which is the case for every
            ' entry except "All", since "All" carries no ID.
            If req.FilterID.HasValue() Then
                q.Filters.Add(q.Palette(ENTITY_TYPE_ID).CreateFilter(FilterOperator.[Equals], req.FilterID.Value))
            End If

            Return q


        End Function

        Private Shared Function GetFilters() As SearchFilterCollection

            Dim result As New SearchFilterCollection()

            ' The setting is a comma-separated list of entity type ids.
            Dim val As String = LorroZa.Core.Settings.SystemSetting.GetStringValue("web.ui.global.search.entity.type.filters")

            If Not String.IsNullOrWhiteSpace(val) Then

                ' "All" is added first whenever the setting is non-blank, so the fallback below
                ' runs only when the setting is empty or whitespace.
                result.Add(New SearchFilterDTO() With {.Name = "All"})

                For Each eid As String In val.Splitter(","c)

                    ' "*" entries are skipped, and ids that fail to load are dropped silently, so
                    ' a setting of just "*" yields a list holding only "All".
                    If (Not eid.Equals("*")) Then

                        Dim et As EntityType = EntityType.Load(eid)

                        If et IsNot Nothing Then

                            result.Add(Convert(et))

                        End If

                    End If

                Next

            End If

            'if none configured, just add "All"
            If result.Count = 0 Then

                ' The default list is "All", then the file type, then every type from
                ' EntityType.ListExplorable in the order it returns them.
                result.Add(New SearchFilterDTO() With {.Name = "All"})

                Dim file As EntityType = EntityType.Load("sys.file")
                result.Add(Convert(file))

                For Each et In EntityType.ListExplorable()
                    result.Add(Convert(et))
                Next

            End If

            Return result


        End Function

        Private Shared Function GetProvider(viewID As Integer) As IViewStateIdProvider

            Return New ViewStateIDProvider() With {.ViewID = viewID}

        End Function

#End Region
        
    End Class

End Namespace
