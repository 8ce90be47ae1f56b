' Finds the stored anchor paths whose text matches a wildcard pattern, then sorts and pages them.
' AnchorSearch loads every path once from a database function that returns XML, turning each into
' an AnchorPath whose parts are type IDs and names. The loaded instance is shared through a cache
' that keeps it for one minute, so searches within that minute reuse the same list. Search matches
' a regex against each path's display text, applies the requested sort keys in order, and pages
' the result. The count it returns is taken before paging.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Sydatra.Core.Internals
Imports Sydatra.Data
Imports NHibernate
Imports System.Xml
Imports System.Xml.Linq

Namespace Queries

''' <summary>
''' An ordered chain of parts. Index 0 is the target, and the later parts lead away from it. The
''' hash and the display text are worked out on first use and then kept.
''' </summary>
Public NotInheritable Class AnchorPath
    Implements IEnumerable(Of AnchorPath.Part)

    Private Hash As Integer?
    Private Path As String
    Private ReadOnly Parts As List(Of Part)

    Default Public ReadOnly Property Item(index As Integer) As Part
        Get
            Return Parts(index)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return Parts.Count
        End Get
    End Property

    ''' <summary>
    ''' Reads the deepest level seen in the cached search data, loading that data if the cache holds
    ''' none.
    ''' </summary>
    Public Shared ReadOnly Property MaxDepth As Integer
        Get
            Return AnchorSearch.Load().MaxDepth
        End Get
    End Property

    Public ReadOnly Property Target As Part
        Get
            Return Parts(0)
        End Get
    End Property

    Public NotInheritable Class Part
        Public ReadOnly Property ID As Integer
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal partId As Integer, ByVal partName As String)
            Me.ID = partId
            Me.Name = partName
        End Sub

    End Class

    Friend Sub New(ByVal list As List(Of Part))
        Parts = list
    End Sub

    ''' <summary>
    ''' Mixes the part IDs in order, starting at 17. After each step the Long is folded back to a
    ''' 32-bit hash, so the next multiply by 486187739 stays within Long range and the final CInt
    ''' cannot overflow.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If Me.Hash Is Nothing Then
            Dim code As Long = 17
            For Each x As Part In Me
                code = code * 486187739 + x.ID.GetHashCode()
                code = code.GetHashCode()
            Next
            Me.Hash = CInt(code)
        End If
        Return Me.Hash.Value
    End Function

    ''' <summary>
    ''' Builds the text from the last part back to the target. For parts A, B, C the steps give "A",
    ''' then "B &gt; A", then "C &gt; B &gt; A". The target's name always comes last.
    ''' </summary>
    Public Overrides Function ToString() As String
        If Me.Path Is Nothing Then
            Dim buf As New StringBuilder()
            buf.Append(Parts(0).Name)
            For i As Integer = 1 To Me.Parts.Count - 1
                buf.Insert(0, " > ")
                buf.Insert(0, Parts(i).Name)
            Next
            Me.Path = buf.ToString()
        End If
        Return Me.Path
    End Function

    Private Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Part) Implements System.Collections.Generic.IEnumerable(Of Part).GetEnumerator
        Return DirectCast(Me.Parts, IEnumerable(Of Part)).GetEnumerator()
    End Function

    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class

''' <summary>
''' Holds the loaded paths and the largest depth, and answers searches from them.
''' </summary>
Public NotInheritable Class AnchorSearch

    Public Enum Column
        Target = 1
        Path = 2
    End Enum

    Public NotInheritable Class Order
        Public Property Column As Column
        Public Property Ascending As Boolean
    End Class

    Public NotInheritable Class Result
        Public Property Count As Integer
        Public Property Paths As IEnumerable(Of AnchorPath)
    End Class

    Private ReadOnly Paths As New List(Of AnchorPath)
    Friend Property MaxDepth As Integer

    Private Sub New()
        Init()
    End Sub

    ''' <summary>
    ''' Turns the keywords into a Wildcard regex and runs it against the cached instance.
    ''' </summary>
    Public Shared Function Search(ByVal keywords As String, ByVal orderBy As IEnumerable(Of Order), ByVal pageIndex As Integer, Optional ByVal pageSize As Integer? = Nothing) As Result
        Dim rex As New Wildcard(keywords)
        Dim obj As AnchorSearch = Load()
        Return obj.Search(rex, orderBy, pageIndex, pageSize)
    End Function

    ''' <summary>
    ''' Gets the shared instance from the cache, giving a constructor to call when the cache has
    ''' none.
    ''' </summary>
    Friend Shared Function Load() As AnchorSearch
        Return Cache.Instance.GetObject(Of AnchorSearch)(Cache.Instance.GetKey(Of AnchorSearch)(), Function() New AnchorSearch())
    End Function

    Private Sub Init()

        ' The database function's scalar result is read as a string and parsed as one XML
        ' document.
        Dim sql As ISQLQuery = CurrentSession.CreateSQLQuery("SELECT [dbo].[QueryAnchor]()")
        Dim xml As XElement = XDocument.Parse(sql.Result(Of String)()).Root
        Dim entities As New Dictionary(Of Integer, String)

        ' Maps each type id to its name, and a later type element with the same id replaces the
        ' earlier one.
        For Each x As XElement In xml.Elements("type")
            entities(Integer.Parse(x.@id)) = x.@name
        Next

        For Each x As XElement In xml.Elements("path")
            Dim level As Integer = Integer.Parse(x.@depth)
            Dim types As String = x.@types
            If level > Me.MaxDepth Then Me.MaxDepth = level
            Dim path As New List(Of AnchorPath.Part)
            ' Each comma-separated token is converted to an Integer. A token that does not parse,
            ' or an id with no matching type element, throws and stops the load.
            For Each id As Integer In types.Split(","c)
                path.Add(New AnchorPath.Part(id, entities(id)))
            Next
            Me.Paths.Add(New AnchorPath(path))
        Next

    End Sub

    Private Function Search(ByVal rex As Regex, ByVal orderBy As IEnumerable(Of Order), ByVal pageIndex As Integer, ByVal pageSize As Integer?) As Result

        Dim results As New List(Of AnchorPath)
        For Each x As AnchorPath In Me.Paths
            If rex.IsMatch(x.ToString()) Then
                results.Add(x)
            End If
        Next

        ' This is the number of matches before paging, so callers can work out the page count.
        Dim count As Integer = results.Count
        Dim final As IEnumerable(Of AnchorPath) = results

        If count > 0 Then

            ' The first key sets the main order and each later key breaks ties. For example,
            ' Target then Path groups paths by target name and sorts each group by the full text.
            If Not orderBy Is Nothing AndAlso orderBy.Count() > 0 Then
                Dim ordered As IOrderedEnumerable(Of AnchorPath) = Nothing
                For i As Integer = 0 To orderBy.Count() - 1
                    If i = 0 Then
                        ordered = SortBy(final, orderBy(i))
                    Else
                        ordered = ThenBy(ordered, orderBy(i))
                    End If
                Next
                final = ordered
            End If

            If Not pageSize.HasValue Then pageSize = Query.DefaultPageSize
            ' pageIndex starts at zero: index 2 with size 10 skips 20 and takes 10. A size of zero
            ' or less returns every match.
            If pageSize.Value > 0 Then final = final.Skip(pageIndex * pageSize.Value).Take(pageSize.Value)

        End If

        Return New Result() With {.Paths = final, .Count = count}

    End Function

    ''' <summary>
    ''' An unknown Column value falls out of the Select and throws.
    ''' </summary>
    Private Shared Function SortBy(ByVal results As IEnumerable(Of AnchorPath), ByVal orderBy As Order) As IOrderedEnumerable(Of AnchorPath)
        Select Case orderBy.Column
            Case Column.Target
                If orderBy.Ascending Then
                    Return results.OrderBy(Function(x) x.Target.Name)
                Else
                    Return results.OrderByDescending(Function(x) x.Target.Name)
                End If
            Case Column.Path
                If orderBy.Ascending Then
                    Return results.OrderBy(Function(x) x.ToString())
                Else
                    Return results.OrderByDescending(Function(x) x.ToString())
                End If
        End Select
        Throw New InvalidOperationException()
    End Function

    Private Shared Function ThenBy(ByVal results As IOrderedEnumerable(Of AnchorPath), ByVal orderBy As Order) As IOrderedEnumerable(Of AnchorPath)
        Select Case orderBy.Column
            Case Column.Target
                If orderBy.Ascending Then
                    Return results.ThenBy(Function(x) x.Target.Name)
                Else
                    Return results.ThenByDescending(Function(x) x.Target.Name)
                End If
            Case Column.Path
                If orderBy.Ascending Then
                    Return results.ThenBy(Function(x) x.ToString())
                Else
                    Return results.ThenByDescending(Function(x) x.ToString())
                End If
        End Select
        Throw New InvalidOperationException()
    End Function

    Private NotInheritable Class Cache
        Inherits CacheManager

        Friend Shared ReadOnly Property Instance As New Cache()

        ''' <summary>
        ''' Each time the policy is requested, the item is set to expire one minute from that
        ''' moment.
        ''' </summary>
        Protected Overrides Function GetPolicy() As System.Runtime.Caching.CacheItemPolicy
            Dim policy As System.Runtime.Caching.CacheItemPolicy = MyBase.GetPolicy()
            policy.AbsoluteExpiration = System.DateTime.Now.Add(New TimeSpan(0, 1, 0))
            Return policy
        End Function

    End Class

End Class

End Namespace
