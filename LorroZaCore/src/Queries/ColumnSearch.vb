' Searches query columns by keyword. Columns are first filtered by admin access, depth, category
' bit masks and explicit ID sets, then the keyword is matched against column names, source names
' or source paths, and the hits are sorted and paged. The short Search overload takes the match
' flags, exclude mask and expand choice from the current user's preferences and forwards to the
' full overload, which does all the work. Sorting chains SortBy for the first key and ThenBy for
' each later one. The result carries the total hit count, taken before paging, together with the
' current page.
Imports Sydatra.Core.Internals
Imports LorroZa.Core.Security
Imports System.Text.RegularExpressions

Namespace Queries

    Public NotInheritable Class ColumnSearch

        Public Sub New()
        End Sub

        Public Shared Function Search( _
            cols As Generic.IEnumerable(Of QueryColumn), _
            keywords As String, _
            depth As Int32, _
            include As Generic.ISet(Of String), _
            exclude As Generic.ISet(Of String), _
            names As Generic.IDictionary(Of String, String), _
            orderBy As Generic.IList(Of ColumnSearch.OrderBy), _
            pageIndex As Int32, _
            Optional pageSize As Int32? = Nothing _
            ) As ColumnSearch.Results

            Dim currentUser As User = User.GetCurrentUser()
            Dim match As Int32 = currentUser.Preferences.QuerySearchColumnMatch
            ' Bits &HF00 are cleared from the preference, so they never exclude on this path; for
            ' example, &H1F20 becomes &H1020.
            Dim excludeMask As Int32 = currentUser.Preferences.QuerySearchCategoryExclude And Not &HF00
            Dim expand As Boolean = currentUser.Preferences.QuerySearchExpandResults

            ' Keywords and depth swap positions between the two overloads. Depth always arrives
            ' here as a value, so this path always filters by depth, and an includeMask of 0
            ' places no category requirement.
            Return Search(cols, depth, keywords, match, 0, excludeMask, include, exclude, names, expand, orderBy, pageIndex, pageSize)

        End Function

        Public Shared Function Search( _
            cols As Generic.IEnumerable(Of QueryColumn), _
            depth As Int32?, _
            keywords As String, _
            match As Int32, _
            includeMask As Int32, _
            excludeMask As Int32, _
            include As Generic.ISet(Of String), _
            exclude As Generic.ISet(Of String), _
            names As Generic.IDictionary(Of String, String), _
            expand As Boolean, _
            orderBy As Generic.IList(Of ColumnSearch.OrderBy), _
            pageIndex As Int32, _
            pageSize As Int32? _
            ) As ColumnSearch.Results

            Dim kw As New Wildcard(keywords)
            Dim searchResults As New Generic.List(Of ColumnSource)
            ' The &H60 bits are split off from each mask and tested on their own. For inclusion
            ' this turns the test into an AND: with includeMask &H61, a column needs &H20 or &H40
            ' and also &H01 in its Categories or Include, whereas one combined test would accept
            ' any one of the three bits.
            Dim includeShared As Int32 = (includeMask And &H60)
            Dim excludeShared As Int32 = (excludeMask And &H60)

            If includeShared <> 0 Then includeMask = includeMask And Not includeShared
            If excludeShared <> 0 Then excludeMask = excludeMask And Not excludeShared

            ' Read once, before the loop, rather than once per column.
            Dim isAdmin As Boolean = User.GetCurrentUser().IsAdmin(Nothing)

            For Each col As QueryColumn In cols
                ' The filters run in this order; the first one that rejects a column skips it, so
                ' a column must pass all of them to be searched.
                If col.IsAdminOnly AndAlso Not isAdmin Then
                    Continue For
                ElseIf (depth IsNot Nothing AndAlso depth <> col.Depth) Then
                    Continue For
                ElseIf (includeShared <> 0) AndAlso (includeShared And (CInt(col.Categories) Or CInt(col.Include))) = 0 Then
                    Continue For
                ElseIf includeMask <> 0 AndAlso (includeMask And (CInt(col.Categories) Or CInt(col.Include))) = 0 Then
                    Continue For
                ElseIf (excludeShared <> 0) AndAlso ((excludeShared And CInt(col.Categories) And Not CInt(col.Exclude))) <> 0 Then
                    Continue For
                ElseIf excludeMask <> 0 AndAlso (excludeMask And (CInt(col.Categories) And Not CInt(col.Exclude))) <> 0 Then
                    Continue For
                ElseIf exclude IsNot Nothing AndAlso exclude.Count > 0 AndAlso exclude.Contains(col.Id) Then
                    Continue For
                ElseIf include IsNot Nothing AndAlso include.Count > 0 AndAlso Not include.Contains(col.Id) Then
                    Continue For
                End If

                Dim name As String = Nothing
                ' A caller-supplied display name for the column ID replaces the column's own name,
                ' both for keyword matching and in the result.
                If names IsNot Nothing Then names.TryGetValue(col.Id, name)
                name = If(name, col.Name)

                If expand Then 'Merge the column with each matching source
                    ' Columns without sources are tested on their name only, whatever the match
                    ' flags say.
                    If col.Sources.Count = 0 Then
                        If kw.IsMatch(name) Then searchResults.Add(New ColumnSource(col, name))
                    Else
                        For Each src As QueryColumn.Source In col.Sources
                            ' Match bit 1 tests the column name, bit 2 the source name and bit 4
                            ' the source path; (match And n) \ n = 1 is true when bit n is set.
                            ' The ElseIf chain adds each source at most once, even when several
                            ' fields match.
                            If (match And 1) \ 1 = 1 AndAlso kw.IsMatch(name) Then
                                searchResults.Add(New ColumnSource(col, name, src))
                            ElseIf (match And 2) \ 2 = 1 AndAlso kw.IsMatch(src.Name) Then
                                searchResults.Add(New ColumnSource(col, name, src))
                            ElseIf (match And 4) \ 4 = 1 AndAlso kw.IsMatch(src.Path) Then
                                searchResults.Add(New ColumnSource(col, name, src))
                            End If
                        Next
                    End If
                Else 'Include column searching once if it has any matching source
                    Dim matched As Boolean = False

                    ' Each stage runs only while nothing has matched yet. The GoTo jumps leave a
                    ' source loop at the first hit, and a jump to Test still reaches Add, because
                    ' the path check is skipped once matched is True.
                    If (match And 1) \ 1 = 1 AndAlso kw.IsMatch(name) Then matched = True
                    If matched = False AndAlso (match And 2) \ 2 = 1 Then
                        For Each src As QueryColumn.Source In col.Sources
                            If kw.IsMatch(src.Name) Then matched = True : GoTo Test
                        Next
                    End If
Test:
                    If matched = False AndAlso (match And 4) \ 4 = 1 Then
                        For Each src As QueryColumn.Source In col.Sources
                            If kw.IsMatch(src.Path) Then matched = True : GoTo Add
                        Next
                    End If
Add:
                    If matched Then searchResults.Add(New ColumnSource(col, name))
                End If
            Next

            ' Count is taken before sorting and paging, so it is the total number of hits, not the
            ' size of the returned page.
            Dim count As Int32 = searchResults.Count
            Dim found As IEnumerable(Of ColumnSource) = searchResults

            If count > 0 Then

                ' With no orderBy entries, the hits keep the order in which they were found, which
                ' follows cols.
                If orderBy IsNot Nothing AndAlso orderBy.Count > 0 Then
                    Dim orderedResults As IOrderedEnumerable(Of ColumnSource) = Nothing

                    For i As Int32 = 0 To orderBy.Count - 1
                        If i = 0 Then
                            orderedResults = SortBy(found, orderBy(i))
                        Else
                            orderedResults = ThenBy(orderedResults, orderBy(i))
                        End If
                    Next

                    found = orderedResults
                End If

                ' A Nothing page size falls back to Query.DefaultPageSize, while zero or a
                ' negative size returns all hits. For pageIndex 2 and pageSize 20, hits 41 to 60
                ' are returned.
                If pageSize Is Nothing Then pageSize = Query.DefaultPageSize
                If pageSize.Value > 0 Then
                    found = found.Skip(pageIndex * pageSize.Value).Take(pageSize.Value)
                End If

            End If

            ' Sorting and paging are deferred LINQ operators, so they run again each time
            ' Results.Columns is enumerated.
            Return New ColumnSearch.Results(count, found)

        End Function

        Private Shared Function SortBy( _
            results As Generic.IEnumerable(Of ColumnSource), _
            orderBy As OrderBy _
            ) As IOrderedEnumerable(Of ColumnSource)

            ' Only single Column values are accepted; a combined value such as Name Or UsedBy, or
            ' 0, reaches Case Else and throws InvalidOperationException.
            Select Case orderBy.Column
                Case Column.Name
                    If orderBy.Ascending Then
                        Return results.OrderBy(Function(r) r.Name)
                    Else
                        Return results.OrderByDescending(Function(r) r.Name)
                    End If
                Case Column.UsedBy
                    If orderBy.Ascending Then
                        Return results.OrderBy(Function(r) r.UsedBy)
                    Else
                        Return results.OrderByDescending(Function(r) r.UsedBy)
                    End If
                Case Column.FoundIn
                    If orderBy.Ascending Then
                        Return results.OrderBy(Function(r) r.FoundIn)
                    Else
                        Return results.OrderByDescending(Function(r) r.FoundIn)
                    End If
                Case Else
                    Throw New InvalidOperationException()
            End Select

        End Function

        Private Shared Function ThenBy( _
            results As IOrderedEnumerable(Of ColumnSource), _
            orderBy As OrderBy _
            ) As IOrderedEnumerable(Of ColumnSource)

            ' Same column rules as SortBy, but adds a secondary key to an ordering that already
            ' exists.
            Select Case orderBy.Column
                Case Column.Name
                    If orderBy.Ascending Then
                        Return results.ThenBy(Function(r) r.Name)
                    Else
                        Return results.ThenByDescending(Function(r) r.Name)
                    End If
                Case Column.UsedBy
                    If orderBy.Ascending Then
                        Return results.ThenBy(Function(r) r.UsedBy)
                    Else
                        Return results.ThenByDescending(Function(r) r.UsedBy)
                    End If
                Case Column.FoundIn
                    If orderBy.Ascending Then
                        Return results.ThenBy(Function(r) r.FoundIn)
                    Else
                        Return results.ThenByDescending(Function(r) r.FoundIn)
                    End If
                Case Else
                    Throw New InvalidOperationException()
            End Select

        End Function

        ''' <summary>
        ''' One sort key. The parameterless constructor leaves Column at 0, which SortBy and ThenBy
        ''' reject unless Column is set afterwards; the other constructor defaults to ascending.
        ''' </summary>
        Public NotInheritable Class OrderBy
            Public Property Column As ColumnSearch.Column
            Public Property Ascending As Boolean

            Public Sub New()
            End Sub

            Public Sub New(col As ColumnSearch.Column, Optional asc As Boolean = True)
                Me.Column = col
                Me.Ascending = asc
            End Sub

        End Class

        ''' <summary>
        ''' Count holds the total hits before paging, while Columns holds only the requested page;
        ''' instances can be created only within this assembly.
        ''' </summary>
        Public NotInheritable Class Results

            Public ReadOnly Property Columns As Generic.IEnumerable(Of ColumnSource)

            Public ReadOnly Property Count As Int32

            Friend Sub New(count As Int32, cols As Generic.IEnumerable(Of ColumnSource))
                Me._Count = count
                Me._Columns = cols
            End Sub
        End Class

        ''' <summary>
        ''' Although marked Flags, each value names a single sort key, and SortBy and ThenBy accept
        ''' only these three exact values.
        ''' </summary>
        <Flags()> Public Enum Column
            Name = &H1
            UsedBy = &H2
            FoundIn = &H4
        End Enum

    End Class

End Namespace
