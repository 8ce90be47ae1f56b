Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Web.Mvc

Public Class PagingTests

    ''' <summary>
    ''' Each pair is split at its first "=" only, so a value may itself hold "=". A pair with no "="
    ''' fails at parts(1).
    ''' </summary>
    Private Shared Function Provider(query As String) As IValueProvider
        Dim values As New NameValueCollection()
        For Each pair In query.Split("&"c)
            Dim parts = pair.Split(New Char() {"="c}, 2)
            values.Add(parts(0), parts(1))
        Next
        ' The invariant culture keeps number parsing the same on any machine culture.
        Return New NameValueCollectionValueProvider(values, CultureInfo.InvariantCulture)
    End Function

    <Fact>
    Public Sub AViewListReadsItsPageAndSortFromTheRequest()
        Dim info = PageAndSortInfoModelBinder.Bind(Provider("searchTerm=inv&skip=20&take=10&page=3&sort[0][field]=Name&sort[0][dir]=asc&sort[1][field]=Created&sort[1][dir]=desc"))

        Assert.Equal("inv", info.SearchTerm)
        Assert.Equal(20, info.Skip)
        Assert.Equal(10, info.Take)
        Assert.Equal(3, info.Page)
        ' The request has no PageIndex, so it stays Nothing.
        Assert.Null(info.PageIndex)
        Assert.Equal({"Name", "Created"}, info.Sort.Select(Function(s) s.field))
        ' "asc" gives 0 and "desc" gives 1.
        Assert.Equal({0, 1}, info.Sort.Select(Function(s) s.direction))
    End Sub

    <Fact>
    Public Sub TheSortListEndsAtTheFirstIndexWithoutAField()
        ' There is no sort[1], so the list ends after index 0 and sort[2] is never read.
        Dim info = PageAndSortInfoModelBinder.Bind(Provider("sort[0][field]=Name&sort[2][field]=Size"))

        Assert.Equal("Name", info.Sort.Single().field)
        ' No dir means descending.
        Assert.Equal(1, info.Sort.Single().direction)
    End Sub

    <Fact>
    Public Sub TheSearchPagerListsAWindowOfElevenPagesFromTheCurrentOne()
        ' 295 records at 10 a page give 30 pages, since 29.5 is rounded up. From page 5 the window
        ' holds 11 pages, 5 through 15, with Back 4 and Forward 6.
        Dim pager As New SearchPager(New SearchInfo With {.Page = 5, .Take = 10, .RecordCount = 295})

        Assert.Equal(30, pager.Pages)
        Assert.Equal(Enumerable.Range(5, 11).Select(Function(i) CDbl(i)), pager.PageList.Keys)
        Assert.Equal(4, pager.Back)
        Assert.Equal(6, pager.Forward)
    End Sub

    <Fact>
    Public Sub TheSearchPagerListsEveryPageUpToTenAndHasNoStepBeyondTheEnds()
        ' No Take is given, yet 25 records give 3 pages, which points to a default of 10 a page. A
        ' Page of 0 is read as page 1, so Back is 0 and Forward is 2.
        Dim pager As New SearchPager(New SearchInfo With {.Page = 0, .RecordCount = 25})

        Assert.Equal({1.0, 2.0, 3.0}, pager.PageList.Keys)
        Assert.Equal(1, pager.Page)
        Assert.Equal(0, pager.Back)
        Assert.Equal(2, pager.Forward)

        Dim last As New SearchPager(New SearchInfo With {.Page = 3, .RecordCount = 25})
        ' On page 3, the last of the 3 pages, there is no page forward, so Forward is 0.
        Assert.Equal(0, last.Forward)
    End Sub

End Class
