' Builds a search results page from a SearchInfo by running the EntitySearch view's query for one
' page, then creating a pager and the list of entity type filters. The order in the constructor
' matters, because ExecuteSearch fills RecordCount on SearchInfo before the pager is created from
' it.
Imports LorroZa.Core
Imports LorroZa.Core.Queries
Imports LorroZa.Models.Views
Imports LorroZa.Services
Imports LorroZa.Services.Settings

Public Class Search
    Inherits LorroZa.Models.Framework.FrameworkPage

    Public Sub New(info As SearchInfo)

        'Create Results
        info.Page = info.Page.GetValueOrDefault(1)
        info.Take = 10
        Me.SearchInfo = info

        ExecuteSearch(info)

        'Create Pager
        Me.SearchPager = New SearchPager(Me.SearchInfo)

        'Create Filters
        SetFilters()

    End Sub

    Public Property SearchPager As SearchPager

    Public Property SearchInfo As SearchInfo

    Public Property Results As New List(Of SearchResult)

    Public Property Filters As New Dictionary(Of Integer, String)

    Public Property ShowAll As Boolean

    Private Sub ExecuteSearch(info As SearchInfo)

        Dim query As Query = Nothing
        Dim results As QueryResult = Nothing
        Dim filters As New List(Of FilterModel)
        Dim state As ViewState = New ViewStateId(Core.Queries.View.Load("EntitySearch").Id).GetViewState

        state.Revert()

        query = state.CreateQuery(info.SearchTerm)

        ' The optional filter narrows the results to a single ObjectTypeId.
        If info.Filter.HasValue Then

            query.Filters.Add(query.Palette.Column("ObjectTypeId").CreateFilter(Core.Queries.FilterOperator.EQ, info.Filter.Value))

        End If

        ' Page minus one is passed along with a size of 10, so page 3 passes 2.
        results = query.Execute((If(info.Page, 1) - 1), 10)

        Me.Results = (From item In results.GetRows Select New SearchResult(item, Me.SearchInfo)).ToList
        Me.SearchInfo.RecordCount = query.GetRowCount

    End Sub

    ''' <summary>
    ''' The setting is a comma-separated list of type keys, where * turns on ShowAll and keys that
    ''' load as Nothing are skipped; entries are not trimmed. For "*,sys.file", ShowAll is True and
    ''' there is one filter, for the file type. A key listed twice makes Dictionary.Add throw.
    ''' </summary>
    Private Sub SetFilters()

        Dim typeList As String = CType(New SettingServiceClient(), ISettingService).GetString("web.ui.global.search.entity.type.filters").Data
        Dim typeListArray() As String
        Dim entityType As EntityType

        If Not String.IsNullOrWhiteSpace(typeList) Then

            typeListArray = typeList.Split(","c)

            For Each val As String In typeListArray

                If val.Equals("*") Then

                    Me.ShowAll = True

                Else

                    entityType = EntityType.Load(val)

                    If entityType IsNot Nothing Then

                        Me.Filters.Add(entityType.Id, entityType.Name)

                    End If

                End If

            Next

        End If

        'Default to Files if filters have not been set
        If Me.Filters.Count = 0 Then

            ' With no usable filters, which includes a setting of just *, ShowAll is forced on and
            ' the file type plus every explorable type are offered.
            Me.ShowAll = True

            entityType = EntityType.Load("sys.file")

            Me.Filters.Add(entityType.Id, entityType.Name)

            For Each item As EntityType In EntityType.ListExplorable()

                Me.Filters.Add(item.Id, item.Name)

            Next

        End If

    End Sub

End Class
