' Builds query palettes from XML templates: a template's columns, groups, sort order, filter
' clauses, named filters and tables are read into the inherited column hierarchy and the SQL
' fragment fields. A template may extend a base template through an extends attribute or an import
' element; the base palette is loaded through the same cache, and each section either inherits the
' base's content or overrides it. Parsing runs once per construction and resolves the base first,
' because every later section step takes that base as its input. Load returns the cached palette,
' or, when either targetable flag is set, hands it to AnchoredPalette together with the requested
' anchor.
Imports System.Xml.Linq
Imports Sydatra.Core.Extensions
Imports NHibernate.Criterion

Namespace Queries

    Partial Public Class QueryPalette
        Inherits ColumnHierarchy

#Region "Fields"

        Private _anchor As QueryAnchor
        Private _isDocTypeTargetable As Boolean
        Private _isEntTypeTargetable As Boolean
        ''' <summary>
        ''' Named filter factories keyed by their id; AddFilter keeps the first factory registered
        ''' for an id, so later duplicates are dropped.
        ''' </summary>
        Private ReadOnly _filters As New ContextFilterFactoryMap

#Region " SQL Fragments "
        ''' <summary>
        ''' Path to template file that was the genesis of this palette
        ''' </summary>
        Private _TemplatePath As String

        ''' <summary>
        ''' How deep is this palette
        ''' </summary>
        Private _MaxDepth As Integer = 0

        ''' <summary>
        ''' Query FROM Segments
        ''' </summary>
        Private _FromSQL As QuerySQL

        ''' <summary>
        ''' Query WHERE clause
        ''' </summary>
        Private _WhereSQL As QuerySQL

        ''' <summary>
        ''' Query ACL clause
        ''' </summary>
        Private _ACLFilter As QuerySQL
        ''' <summary>
        ''' Query Auth Mode clause
        ''' </summary>
        Private _AuthModeFilter As QuerySQL
        ''' <summary>
        ''' Query User clause
        ''' </summary>
        Private _UserFilter As QuerySQL
#End Region
#End Region

#Region "Subtypes"
        ''' <summary>
        ''' Sort order in the sequence it was added: inherited entries come first, then those
        ''' declared by this template.
        ''' </summary>
        Private _OrderBy As New OrderByExpressionCollection()
#End Region

#Region "Properties"
        Public Property Anchor As QueryAnchor
            Protected Set(ByVal value As QueryAnchor)
                _anchor = value
            End Set
            Get
                Return _anchor
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing for an unknown id instead of throwing, which is how ParseFilters tells
        ''' an override of a base filter from a new one.
        ''' </summary>
        Public ReadOnly Property Filter(ByVal id As String) As ContextFilterFactory
            Get
                Dim factory As ContextFilterFactory = Nothing
                _filters.TryGetValue(id, factory)
                Return factory
            End Get
        End Property
        Public Property IsDocTypeTargetable As Boolean
            Protected Set(ByVal value As Boolean)
                _isDocTypeTargetable = value
            End Set
            Get
                Return _isDocTypeTargetable
            End Get
        End Property
        Public Property IsEntTypeTargetable As Boolean
            Protected Set(ByVal value As Boolean)
                _isEntTypeTargetable = value
            End Set
            Get
                Return _isEntTypeTargetable
            End Get
        End Property
        ''' <summary>
        ''' True when either targetable flag is set; Load uses this to decide whether the cached
        ''' palette goes through AnchoredPalette.
        ''' </summary>
        Public Overridable ReadOnly Property IsExpandable As Boolean
            Get
                Return IsEntTypeTargetable OrElse IsDocTypeTargetable
            End Get
        End Property
        Friend Property TemplatePath As String
            Set(ByVal value As String)
                _TemplatePath = value
            End Set
            Get
                Return _TemplatePath
            End Get
        End Property
        Friend Property MaxDepth As Integer
            Set(ByVal value As Integer)
                _MaxDepth = value
            End Set
            Get
                Return _MaxDepth
            End Get
        End Property
        Friend Property FromSQL As QuerySQL
            Set(ByVal value As QuerySQL)
                _FromSQL = value
            End Set
            Get
                Return _FromSQL
            End Get
        End Property
        Friend Property WhereSQL As QuerySQL
            Set(ByVal value As QuerySQL)
                _WhereSQL = value
            End Set
            Get
                Return _WhereSQL
            End Get
        End Property
        Friend Property ACLFilter As QuerySQL
            Set(ByVal value As QuerySQL)
                _ACLFilter = value
            End Set
            Get
                Return _ACLFilter
            End Get
        End Property
        Friend Property AuthModeFilter As QuerySQL
            Set(ByVal value As QuerySQL)
                _AuthModeFilter = value
            End Set
            Get
                Return _AuthModeFilter
            End Get
        End Property
        Friend Property UserFilter As QuerySQL
            Set(ByVal value As QuerySQL)
                _UserFilter = value
            End Set
            Get
                Return _UserFilter
            End Get
        End Property
        Friend ReadOnly Property Filters As IEnumerable(Of ContextFilterFactory)
            Get
                Return _filters.Values
            End Get
        End Property

        Friend ReadOnly Property OrderBy As OrderByExpressionCollection
            Get
                Return _OrderBy
            End Get
        End Property
#End Region

#Region "Ctors"

        ''' <summary>
        ''' Parses no template, so every field keeps its default (flags False, SQL fragments
        ''' Nothing, empty collections) until a subclass fills them through the protected members.
        ''' </summary>
        Protected Sub New()
            ' This is for the ListDataPalette only
        End Sub
        ''' <summary>
        ''' Private so that construction goes through GetCachedPalette; the template is parsed
        ''' completely before the instance is returned.
        ''' </summary>
        Private Sub New(ByVal path As String)
            _TemplatePath = path
            ParseTemplate(path)
        End Sub
#End Region

#Region "GetPalette Method"
        ''' <summary>
        ''' The cached palette is returned as it is when neither targetable flag is set, and any
        ''' anchor passed in is then ignored; otherwise the anchor, which may be Nothing, is passed
        ''' to AnchoredPalette.GetPalette.
        ''' </summary>
        Public Shared Function Load(ByVal path As String, Optional ByVal anchor As QueryAnchor = Nothing) As QueryPalette
            Dim palette As QueryPalette = GetCachedPalette(path)
            If palette.IsExpandable = True Then
                palette = AnchoredPalette.GetPalette(palette, anchor)
            End If
            Return palette
        End Function

        ''' <summary>
        ''' Form-based palettes come from ListDataPalette and do not go through the template cache
        ''' used by the path overload.
        ''' </summary>
        Public Shared Function Load(ByVal formID As Integer) As QueryPalette
            Return ListDataPalette.GetPalette(formID)
        End Function

        ''' <summary>
        ''' Returns False and leaves the existing factory in place when the id is already present.
        ''' For example, two filter elements with id "a" keep only the first.
        ''' </summary>
        Protected Function AddFilter(ByVal item As ContextFilterFactory) As Boolean
            If _filters.ContainsKey(item.Id) = False Then
                _filters(item.Id) = item
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Return values are discarded, so duplicate ids are skipped silently.
        ''' </summary>
        Protected Sub AddFilters(ByVal items As IEnumerable(Of ContextFilterFactory))
            For Each item In items
                Call AddFilter(item)
            Next
        End Sub
        ''' <summary>
        ''' Get Cached Palette
        ''' </summary>
        Protected Shared Function GetCachedPalette(ByVal path As String) As QueryPalette
            ' Construction is passed as a delegate, so the template is parsed only when the cache
            ' invokes it for this path.
            Return PaletteCache.Instance.GetPalette(path, Function() New QueryPalette(path))
        End Function
#End Region

#Region "XSD Parsing Methods"
        Private Sub ParseTemplate(ByVal path As String)
            ' The order matters: ParseExtends must run first because every later step branches on
            ' whether a base palette exists.
            Dim tmplt As XElement = QueryTemplate.LoadDocument(path).Root

            'extends attribute
            Dim pdef As QueryPalette = ParseExtends(tmplt)

            'anchor attribute
            ParseAnchor(tmplt, pdef)

            'columns elem
            ParseColumns(tmplt, pdef)

            'filters element
            ParseFilters(tmplt, pdef)

            'Tables element
            ParseTables(tmplt, pdef)

        End Sub

        ''' <summary>
        ''' The extends attribute wins over an import element, and only the first import element is
        ''' read. A value with no extension gets ".xml" appended, so "common/base" loads
        ''' "common/base.xml". Returns Nothing when neither is present, which marks the template as
        ''' a root.
        ''' </summary>
        Private Function ParseExtends(ByVal root As XElement) As QueryPalette
            'pull base definition
            Dim path As String = root.@extends
            If path Is Nothing Then
                Dim impt As XElement = root.Elements("import").FirstOrDefault
                If impt Is Nothing Then
                    Return Nothing
                End If
                path = impt.@path
            End If

            If System.IO.Path.HasExtension(path) = False Then _
                path = System.IO.Path.ChangeExtension(path, ".xml")

            ' The base palette is loaded through the cache, so its own base chain is resolved the
            ' same way before this template's sections are applied.
            Return GetCachedPalette(path)
        End Function

        ''' <summary>
        ''' Boolean.Parse accepts only "true" or "false" (case-insensitive) and throws on anything
        ''' else. In a root template a missing attribute leaves the flag False, while in a derived
        ''' template a missing attribute copies the base's value.
        ''' </summary>
        Private Sub ParseAnchor(ByVal root As XElement, ByVal pdef As QueryPalette)
            If pdef Is Nothing Then
                If root.@docTypeTargetable IsNot Nothing Then
                    Me.IsDocTypeTargetable = Boolean.Parse(root.@docTypeTargetable)
                End If
                If root.@entTypeTargetable IsNot Nothing Then
                    Me.IsEntTypeTargetable = Boolean.Parse(root.@entTypeTargetable)
                End If
            Else
                If root.@docTypeTargetable Is Nothing Then
                    Me.IsDocTypeTargetable = pdef.IsDocTypeTargetable
                Else
                    Me.IsDocTypeTargetable = Boolean.Parse(root.@docTypeTargetable)
                End If
                If root.@entTypeTargetable Is Nothing Then
                    Me.IsEntTypeTargetable = pdef.IsEntTypeTargetable
                Else
                    Me.IsEntTypeTargetable = Boolean.Parse(root.@entTypeTargetable)
                End If
            End If
        End Sub

        Private Sub ParseColumns(ByVal root As XElement, ByVal pdef As QueryPalette)
            ' In a root template the columns element is required, because colems is used directly
            ' without a null check.
            Dim colems As XElement = root.Elements("columns").FirstOrDefault
            If pdef Is Nothing Then
                'set up columns
                For Each elem In colems.Elements("column")
                    AddColumn(New QueryColumn(elem))
                Next
                'set up groups
                For Each elem In colems.Elements("group")
                    AddGroup(New ColumnGroup(elem))
                Next
                'set up orders
                For Each elem In colems.Elements("order")
                    ' Orders are resolved after all columns and groups are added, so an order may
                    ' name any column declared in this template.
                    Dim col As QueryColumn = Me(elem.@id)
                    Dim dir As OrderDirection = OrderDirection.Ascending
                    ' A missing dir attribute means ascending order.
                    If elem.@dir IsNot Nothing Then _
                        dir = elem.@dir.ToEnum(Of OrderDirection)(True)
                    OrderBy.Add(dir, col)
                Next
            Else
                If colems Is Nothing Then
                    'add inherited columns
                    For Each pcol In pdef.Columns
                        AddColumn(pcol)
                    Next
                    'add inherited groups
                    For Each grp In pdef.Groups
                        AddGroup(grp)
                    Next
                    'Add inherited order
                    For Each ord In pdef.OrderBy
                        OrderBy.Add(ord.Direction, ord.Column)
                    Next
                Else
                    'add new columns
                    For Each elem In colems.Elements("column")
                        Dim col As QueryColumn = pdef(elem.@id)
                        If col IsNot Nothing Then
                            AddColumn(New QueryColumn(elem, col))
                        Else
                            AddColumn(New QueryColumn(elem))
                        End If
                    Next
                    'add new groups
                    For Each elem In colems.Elements("group")
                        Dim grp As ColumnGroup = pdef.Group(elem.@id)
                        If grp IsNot Nothing Then
                            AddGroup(New ColumnGroup(elem, grp))
                        Else
                            AddGroup(New ColumnGroup(elem))
                        End If
                    Next
                    'Add inherited order
                    For Each ord In pdef.OrderBy
                        OrderBy.Add(ord.Direction, ord.Column)
                    Next
                    'add new order
                    For Each elem In colems.Elements("order")
                        Dim col As QueryColumn = Me(elem.@id)
                        Dim dir As OrderDirection = OrderDirection.Ascending
                        If elem.@dir IsNot Nothing Then _
                            dir = elem.@dir.ToEnum(Of OrderDirection)(True)
                        OrderBy.Add(dir, col)
                    Next
                End If
            End If
        End Sub

        Private Sub ParseFilters(ByVal root As XElement, ByVal pdef As QueryPalette)
            Dim fltrs As XElement = root.Elements("filters").FirstOrDefault
            ' A root template without a filters element ends with all four clauses Nothing and no
            ' named filters.
            If pdef Is Nothing Then
                If fltrs IsNot Nothing Then
                    Me.WhereSQL = ParseSQL(fltrs.Elements("where").FirstOrDefault)
                    Me.ACLFilter = ParseSQL(fltrs.Elements("aclFilter").FirstOrDefault)
                    Me.AuthModeFilter = ParseSQL(fltrs.Elements("authModeFilter").FirstOrDefault)
                    Me.UserFilter = ParseSQL(fltrs.Elements("userFilter").FirstOrDefault)
                    For Each elem In fltrs.Elements("filter")
                        AddFilter(New ContextFilterFactory(elem))
                    Next
                End If
            Else
                ' Without a filters element, the base's clause objects and filter factories are
                ' shared rather than copied.
                If fltrs Is Nothing Then
                    'there are no new filters; inherit WHERE/ACL/filters
                    Me.WhereSQL = pdef.WhereSQL
                    Me.ACLFilter = pdef.ACLFilter
                    Me.AuthModeFilter = pdef.AuthModeFilter
                    Me.UserFilter = pdef.UserFilter

                    'inherit all filters
                    For Each factory In pdef.Filters
                        AddFilter(factory)
                    Next
                Else
                    'add in the new WHERE/ACL
                    Me.WhereSQL = ParseSQL(fltrs.Elements("where").FirstOrDefault, pdef.WhereSQL)
                    ' Once a filters element is present, a clause element it omits inherits the
                    ' base clause, because ParseSQL returns the base definition for a missing
                    ' element.
                    Me.ACLFilter = ParseSQL(fltrs.Elements("aclFilter").FirstOrDefault, pdef.ACLFilter)
                    Me.AuthModeFilter = ParseSQL(fltrs.Elements("authModeFilter").FirstOrDefault, pdef.AuthModeFilter)
                    Me.UserFilter = ParseSQL(fltrs.Elements("userFilter").FirstOrDefault, pdef.UserFilter)

                    'parse new filters
                    For Each elem In fltrs.Elements("filter")
                        Dim factory As ContextFilterFactory = pdef.Filter(elem.@id)
                        If factory IsNot Nothing Then
                            AddFilter(New ContextFilterFactory(elem, factory))
                        Else
                            AddFilter(New ContextFilterFactory(elem))
                        End If
                    Next
                End If
            End If
        End Sub

        Private Sub ParseTables(ByVal root As XElement, ByVal pdef As QueryPalette)
            Dim tbls As XElement = root.Elements("tables").FirstOrDefault

            ' A root template needs a tables element with a from element; First throws if the from
            ' element is absent. Root joins are built with no parent join.
            If pdef Is Nothing Then
                Me.FromSQL = ParseSQL(tbls.Elements("from").First)
                For Each elem In tbls.Elements("join")
                    AddJoin(New QueryJoin(elem, Nothing))
                Next
            Else
                ' Without a tables element, the base's FROM fragment and join objects are shared.
                If tbls Is Nothing Then
                    Me.FromSQL = pdef.FromSQL
                    For Each parentJoin In pdef.Joins
                        AddJoin(parentJoin)
                    Next
                Else
                    'parse From clause
                    Me.FromSQL = ParseSQL(tbls.Elements("from").First, pdef.FromSQL)
                    ' Join inheritance is all or nothing: with no join elements every base join is
                    ' kept, otherwise only the listed joins exist.
                    If tbls.Elements("join").Any = False Then
                        For Each parentJoin In pdef.Joins
                            AddJoin(parentJoin)
                        Next
                    Else
                        For Each elem In tbls.Elements("join")
                            ' pdef.Join returns the base join with the same id, which may be
                            ' Nothing when the id is new.
                            AddJoin(New QueryJoin(elem, pdef.Join(elem.@id)))
                        Next
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        '''     Parse XSD to create QuerySQL object embodying the SQL
        ''' </summary>
        Private Function ParseSQL(ByVal e As XElement, Optional ByVal def As QuerySQL = Nothing) As QuerySQL
            ' The base definition is built on when the element exists, and is returned as it is
            ' when the element is missing.
            If e Is Nothing Then
                Return def
            Else
                ' Example: a derived template whose where element exists gets a new QuerySQL built
                ' on the base WHERE; if the element is absent, the base object itself is returned.
                Return New QuerySQL(e, def)
            End If
        End Function
#End Region
    End Class
End Namespace
