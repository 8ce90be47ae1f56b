' Describes one query column, built from an XML column element, optionally layered over a default
' column definition, or copied from an existing column under a new id, category and depth. The
' constructors fill the SQL fragments used to select, filter and order by the column, along with
' its list choices, auto values and display flags. CreateFilter turns the column into a
' ColumnFilter. Sources are appended through AddSource after construction. GetSourceNames and
' GetSourcePath cache their first result, so every source must be added before either is called.
Imports Sydatra.Core.Extensions
Imports Sydatra.Data
Imports NHibernate

Namespace Queries

    Public NotInheritable Class QueryColumn
        Inherits FilterFactory

        ''' <summary>
        ''' Starts as String, but every constructor assigns FilterType, so the getter's fallback to
        ''' ColumnType only applies if it is later set to Nothing.
        ''' </summary>
        Private _filterType As System.Type = GetType(String)
        Private _format As String

        ''' <summary>
        ''' Taken from the "if" and "unless" attributes and read only by Matches.
        ''' </summary>
        Private ReadOnly IfType As String
        Private ReadOnly UnlessType As String
        ''' <summary>
        ''' Ids from the autoValues attribute; the derived constructors assign the default's or
        ''' source's set reference, so the same set instance is shared between columns.
        ''' </summary>
        Private AutoValues As ISet(Of String)
        ''' <summary>
        ''' Static list choices; when present they take precedence over ListSQL in GetListValues and
        ''' in the copying constructor.
        ''' </summary>
        Private ListValues As List(Of FilterListItem)
        ''' <summary>
        ''' Cache filled by the first GetSourceNames call that finds sources; AddSource does not
        ''' reset it.
        ''' </summary>
        Private SourceNames As String
        ''' <summary>
        ''' Cache filled by GetSourcePath only when all source paths agree; AddSource does not reset
        ''' it.
        ''' </summary>
        Private SourcePath As String

#Region "   Properties"

        Public ReadOnly Property Name As String
        Public ReadOnly Property ColumnClass As String
        Public ReadOnly Property ColumnType As System.Type = GetType(String)
        Public ReadOnly Property FilterClass As String
        Public Property FilterType As System.Type
            Get
                Return If(_filterType, ColumnType)
            End Get
            Private Set(value As System.Type)
                _filterType = value
            End Set
        End Property
        Public Property Format As String
            Get
                Return _format
            End Get
            Friend Set(value As String)
                _format = value
            End Set
        End Property
        Public ReadOnly Property HasFormat As Boolean
            Get
                Return Not String.IsNullOrWhiteSpace(Format)
            End Get
        End Property
        Public ReadOnly Property HasListOps As Boolean
            Get
                ' True when any bit of OperatorFlags.ListOps is set in Operators.
                Return (Operators And OperatorFlags.ListOps) <> 0
            End Get
        End Property
        Public ReadOnly Property HasSuffix As Boolean
        Public ReadOnly Property IsAdminOnly As Boolean
        Public ReadOnly Property IsExportable As Boolean = True
        Public ReadOnly Property IsFilterable As Boolean = True
        Public ReadOnly Property IsKey As Boolean
        Public ReadOnly Property IsSearchable As Boolean
        Public ReadOnly Property IsVisible As Boolean = True
        ''' <summary>
        ''' Filter functions are offered only for columns without list operators.
        ''' </summary>
        Public ReadOnly Property IsFilterFunctionAllowed As Boolean
            Get
                Return Not HasListOps
            End Get
        End Property

        Public ReadOnly Property Categories As Integer
        Public ReadOnly Property Operators As OperatorFlags = OperatorFlags.StringOps
        Public ReadOnly Property Sources As New List(Of Source)
        Public ReadOnly Property Width As Integer?

#End Region

        Friend Property FilterSize As Integer = 28
        Friend Property FilterScale As Integer = 2
        Friend Property Depth As Integer = 0
        Friend Property Include As ColumnCategory = ColumnCategory.None
        Friend Property Exclude As ColumnCategory = ColumnCategory.None
        Friend Property ColumnSQL As String
        Friend Property OrderBySQL As String
        Friend Property ListSQL As String

#Region "   Constructors"

        ''' <summary>
        ''' Builds a column from its XML element alone. Absent attributes keep the property
        ''' defaults, and Name falls back to the inherited Id. Type names are resolved with
        ''' throwOnError True, so an unknown type throws, and Boolean.Parse or Integer.Parse throw
        ''' on malformed text.
        ''' </summary>
        Friend Sub New(col As XElement)
            MyBase.New(col.@id)

            _Name = If(col.@name, Id)
            If col.@type IsNot Nothing Then
                _ColumnType = System.Type.GetType(col.@type, True)
            End If
            If col.@filterType IsNot Nothing Then
                FilterType = System.Type.GetType(col.@filterType, True)
            Else
                FilterType = ColumnType
            End If
            ' Without an ops attribute, operators follow FilterType: String gets StringOps, and
            ' any other type, e.g. System.Int32, gets NumberOps.
            If col.@ops IsNot Nothing Then
                _Operators = col.@ops.ToEnum(Of OperatorFlags)(True)
            ElseIf FilterType.Equals(GetType(String)) Then
                _Operators = OperatorFlags.StringOps
            Else
                _Operators = OperatorFlags.NumberOps
            End If
            ' Both classes depend on the types and operators resolved above, so these lines must
            ' stay after them.
            _ColumnClass = QueryConfiguration.GetColumnClass(col.@columnClass, ColumnType)
            _FilterClass = QueryConfiguration.GetFilterClass(col.@filterClass, FilterType, Operators)
            ' An sql attribute wins over a columnSQL child element; with neither, ColumnSQL stays
            ' Nothing.
            If col.@sql IsNot Nothing Then
                ColumnSQL = col.@sql
            ElseIf col.<columnSQL>.FirstOrDefault() IsNot Nothing Then
                ColumnSQL = QuerySQL.CleanValue(col.<columnSQL>.First())
            End If
            ' FilterSQL is derived from ColumnSQL, so it must come after it. A Date filter type
            ' wraps it, e.g. ColumnSQL "o.Created" gives "[dbo].[GetDateOnly](o.Created)".
            If col.@filterSQL IsNot Nothing Then
                FilterSQL = col.@filterSQL
            ElseIf col.<filterSQL>.FirstOrDefault() IsNot Nothing Then
                FilterSQL = QuerySQL.CleanValue(col.<filterSQL>.First())
            ElseIf FilterType.Equals(GetType(Date)) Then
                FilterSQL = String.Format("[dbo].[GetDateOnly]({0})", ColumnSQL)
            Else
                FilterSQL = ColumnSQL
            End If
            ' Ordering defaults to the column expression itself when neither form is given.
            If col.@orderBy IsNot Nothing Then
                OrderBySQL = col.@orderBy
            ElseIf col.<orderBy>.Any() Then
                OrderBySQL = QuerySQL.CleanValue(col.<orderBy>.First())
            Else
                OrderBySQL = ColumnSQL
            End If
            ParseAutoValues(col)
            ParseList(col)
            If col.@joins IsNot Nothing Then
                AddJoinIDs(col.@joins)
            End If
            If col.@adminOnly IsNot Nothing Then
                _IsAdminOnly = Boolean.Parse(col.@adminOnly)
            End If
            If col.@exportable IsNot Nothing Then
                _IsExportable = Boolean.Parse(col.@exportable)
            End If
            If col.@filterable IsNot Nothing Then
                _IsFilterable = Boolean.Parse(col.@filterable)
            End If
            If col.@key IsNot Nothing Then
                _IsKey = Boolean.Parse(col.@key)
            End If
            If col.@searchable IsNot Nothing Then
                _IsSearchable = Boolean.Parse(col.@searchable)
            End If
            If col.@visible IsNot Nothing Then
                _IsVisible = Boolean.Parse(col.@visible)
            End If
            If col.@width IsNot Nothing Then
                _Width = Integer.Parse(col.@width)
            End If
            If col.@include IsNot Nothing Then
                Include = col.@include.ToEnum(Of ColumnCategory)(True)
            End If
            If col.@exclude IsNot Nothing Then
                Exclude = col.@exclude.ToEnum(Of ColumnCategory)(True)
            End If
            ' The attribute name is bracketed because If is a Visual Basic keyword.
            IfType = col.@<if>
            UnlessType = col.@unless
        End Sub

        ''' <summary>
        ''' Builds a column from an element that overrides a default definition, taking each value
        ''' from def when its attribute or element is absent. Inherited values are not recomputed: a
        ''' new type without ops keeps def's operators and filter class, and a new sql without
        ''' filterSQL keeps def's FilterSQL rather than rederiving it or adding the Date wrapper.
        ''' </summary>
        Friend Sub New(col As XElement, def As QueryColumn)
            MyBase.New(col.@id)

            _Name = If(col.@name, def.Name)
            If col.@type IsNot Nothing Then
                _ColumnType = System.Type.GetType(col.@type, True)
            Else
                _ColumnType = def.ColumnType
            End If
            If col.@filterType IsNot Nothing Then
                FilterType = System.Type.GetType(col.@filterType, True)
            Else
                FilterType = def.FilterType
            End If
            If col.@ops IsNot Nothing Then
                _Operators = col.@ops.ToEnum(Of OperatorFlags)(True)
            ElseIf def IsNot Nothing Then
                _Operators = def.Operators
            End If
            If col.@columnClass IsNot Nothing Then
                _ColumnClass = QueryConfiguration.GetColumnClass(col.@columnClass, ColumnType)
            Else
                _ColumnClass = def.ColumnClass
            End If
            If col.@filterClass IsNot Nothing Then
                _FilterClass = QueryConfiguration.GetFilterClass(col.@filterClass, FilterType, Operators)
            Else
                _FilterClass = def.FilterClass
            End If
            If col.@sql IsNot Nothing Then
                ColumnSQL = col.@sql
            ElseIf col.<columnSQL>.FirstOrDefault() IsNot Nothing Then
                ColumnSQL = QuerySQL.CleanValue(col.<columnSQL>.First())
            Else
                ColumnSQL = def.ColumnSQL
            End If
            If col.@filterSQL IsNot Nothing Then
                FilterSQL = col.@filterSQL
            ElseIf col.<filterSQL>.FirstOrDefault() IsNot Nothing Then
                FilterSQL = QuerySQL.CleanValue(col.<filterSQL>.First())
            Else
                FilterSQL = def.FilterSQL
            End If
            If col.@orderBy IsNot Nothing Then
                OrderBySQL = col.@orderBy
            ElseIf col.<orderBy>.Any() Then
                OrderBySQL = QuerySQL.CleanValue(col.<orderBy>.First())
            Else
                OrderBySQL = def.OrderBySQL
            End If
            ParseAutoValues(col, def)
            ParseList(col, def)
            If col.@joins IsNot Nothing Then
                AddJoinIDs(col.@joins)
            Else
                ' Without a joins attribute, the default's join ids are appended to the inherited
                ' JoinIDs list.
                JoinIDs.AddRange(def.JoinIDs)
            End If
            If col.@adminOnly IsNot Nothing Then
                _IsAdminOnly = Boolean.Parse(col.@adminOnly)
            Else
                _IsAdminOnly = def.IsAdminOnly
            End If
            If col.@exportable IsNot Nothing Then
                _IsExportable = Boolean.Parse(col.@exportable)
            Else
                _IsExportable = def.IsExportable
            End If
            If col.@filterable IsNot Nothing Then
                _IsFilterable = Boolean.Parse(col.@filterable)
            Else
                _IsFilterable = def.IsFilterable
            End If
            If col.@key IsNot Nothing Then
                _IsKey = Boolean.Parse(col.@key)
            Else
                _IsKey = def.IsKey
            End If
            If col.@searchable IsNot Nothing Then
                _IsSearchable = Boolean.Parse(col.@searchable)
            Else
                _IsSearchable = def.IsSearchable
            End If
            If col.@visible IsNot Nothing Then
                _IsVisible = Boolean.Parse(col.@visible)
            Else
                _IsVisible = def.IsVisible
            End If
            If col.@width IsNot Nothing Then
                _Width = Integer.Parse(col.@width)
            Else
                _Width = def.Width
            End If
            If col.@include IsNot Nothing Then
                Include = col.@include.ToEnum(Of ColumnCategory)(True)
            Else
                Include = def.Include
            End If
            If col.@exclude IsNot Nothing Then
                Exclude = col.@exclude.ToEnum(Of ColumnCategory)(True)
            Else
                Exclude = def.Exclude
            End If
            IfType = If(col.@<if>, def.IfType)
            UnlessType = If(col.@unless, def.UnlessType)
        End Sub

        ''' <summary>
        ''' Copies a column under a new id, category, depth and suffix setting, keeping src's name
        ''' unless one is given. ColumnSQL, FilterSQL, OrderBySQL, joins, Format, FilterSize,
        ''' FilterScale, Sources and the if/unless conditions are not copied, so Matches returns
        ''' True for the copy.
        ''' </summary>
        Friend Sub New(id As String, category As Integer, depth As Integer, hasSuffix As Boolean, src As QueryColumn,
                       Optional name As String = Nothing)
            MyBase.New(id)
            _Name = If(name, src.Name)
            _Categories = category
            Me.Depth = depth
            _HasSuffix = hasSuffix
            _ColumnType = src.ColumnType
            _ColumnClass = src.ColumnClass
            FilterType = src.FilterType
            _FilterClass = src.FilterClass
            _IsAdminOnly = src.IsAdminOnly
            _IsExportable = src.IsExportable
            _IsFilterable = src.IsFilterable
            _IsKey = src.IsKey
            _IsSearchable = src.IsSearchable
            _IsVisible = src.IsVisible
            ' The set reference is shared with src, not duplicated.
            If src.AutoValues IsNot Nothing Then
                AutoValues = src.AutoValues
            End If
            ' ListSQL is copied only when src has no static values, keeping the precedence
            ' GetListValues uses.
            If src.ListValues IsNot Nothing Then
                ListValues = src.ListValues
            Else
                ListSQL = src.ListSQL
            End If
            Include = src.Include
            Exclude = src.Exclude
            _Operators = src.Operators
            _Width = src.Width
        End Sub

        ''' <summary>
        ''' Each call wraps this column, the operator, the value and any functions in a new
        ''' ColumnFilter.
        ''' </summary>
        Public Function CreateFilter(oper As FilterOperator, value As Object,
                                     ParamArray funcs() As QueryFunction) As FilterExpression
            Return New ColumnFilter(Me, oper, value, funcs)
        End Function

        ''' <summary>
        ''' Adds the distinct source names only for suffixed columns with sources, e.g. Name "Total"
        ''' with sources "Order" and "Invoice" gives "Total (Invoice, Order)".
        ''' </summary>
        Public Function GetFullName(Optional fmt As String = "{0} ({1})") As String
            If Not HasSuffix OrElse Sources.Count = 0 Then
                Return Name
            Else
                Return String.Format(fmt, Name, GetSourceNames())
            End If
        End Function

        Public Function GetAutoValues() As IEnumerable(Of AutoValueInfo)
            Return AutoValueInfo.GetAutoValues(AutoValues)
        End Function

        Public Function HasAutoValue(id As String) As Boolean
            Return AutoValues IsNot Nothing AndAlso AutoValues.Contains(id)
        End Function

        ''' <summary>
        ''' Returns a new list on every call, so callers may change it. Static values are copied;
        ''' otherwise ListSQL is run on the current session on every call, with each row's first
        ''' column as key and second as value. With neither, the list is empty.
        ''' </summary>
        Public Function GetListValues() As List(Of FilterListItem)
            Dim values As New List(Of FilterListItem)
            If ListValues IsNot Nothing Then
                values.AddRange(ListValues)
            ElseIf ListSQL IsNot Nothing Then
                Dim data As ISQLQuery = CurrentSession.CreateSQLQuery(ListSQL, False)
                For Each row As Object() In data.List(Of Object())()
                    values.Add(New FilterListItem(row(0).ToString(), row(1).ToString()))
                Next
            End If
            Return values
        End Function

        ''' <summary>
        ''' Joins distinct source names, sorted, with ", ". A single source is returned as is, and
        ''' no sources gives Nothing, which is not cached.
        ''' </summary>
        Public Function GetSourceNames() As String
            If Sources.Count = 0 Then
                Return Nothing
            ElseIf SourceNames Is Nothing Then
                If Sources.Count = 1 Then
                    SourceNames = Sources(0).Name
                Else
                    Dim names As New List(Of String)
                    For Each source In Sources
                        If Not names.Contains(source.Name) Then
                            names.Add(source.Name)
                        End If
                    Next
                    names.Sort()
                    SourceNames = String.Join(", ", names)
                End If
            End If
            Return SourceNames
        End Function

        ''' <summary>
        ''' Returns the single source's path, or the longest leading run of path parts shared by all
        ''' sources. For example, "A / B / C" and "A / B / D" differ at index 2 and give "A / B /
        ''' (Multiple Locations)". Sources differing at the first part give "(Multiple Locations)".
        ''' These mixed results are returned without being cached.
        ''' </summary>
        Public Function GetSourcePath() As String
            If Sources.Count = 0 Then
                Return Nothing
            ElseIf SourcePath Is Nothing Then
                If Sources.Count = 1 Then
                    SourcePath = Sources(0).Path
                Else
                    'Find the common part of the paths
                    Dim index = 0
                    Dim left = Sources(0)
                    For Each part In left.PathParts
                        For i = 1 To Sources.Count - 1
                            ' A source whose path is shorter than the first source's path ends the
                            ' common prefix at its length.
                            If Sources(i).PathParts.Count <= index OrElse Not part.Equals(Sources(i).PathParts(index)) Then
                                If index = 0 Then
                                    Return "(Multiple Locations)"
                                End If
                                ' Joins only the first index parts, i.e. those matched by every
                                ' source.
                                Return String.Join(" / ", left.PathParts.ToArray(), 0, index) & " / (Multiple Locations)"
                            End If
                        Next
                        index += 1
                    Next
                    ' Reached only when every other path starts with all of the first path's
                    ' parts, e.g. first "A / B", other "A / B / C" gives "A / B".
                    SourcePath = String.Join(" / ", Sources(0).PathParts)
                End If
            End If
            Return SourcePath
        End Function

        ''' <summary>
        ''' Unlike GetSourcePath, this keeps every distinct full path, sorted, and builds a new list
        ''' on each call without caching.
        ''' </summary>
        Public Function GetSourcePaths() As IList(Of String)
            If Sources.Count = 0 Then
                Return New List(Of String)(0)
            Else
                Dim paths As New HashSet(Of String)
                For Each source In Sources
                    paths.Add(source.Path)
                Next
                Dim pathlist As New List(Of String)(paths)
                If pathlist.Count > 1 Then
                    pathlist.Sort()
                End If
                Return pathlist
            End If
        End Function

        ''' <summary>
        ''' Must run before the first GetSourceNames or GetSourcePath call, since their caches are
        ''' not cleared here.
        ''' </summary>
        Friend Sub AddSource(name As String, path As List(Of String))
            _Sources.Add(New Source(name, path))
        End Sub

        ''' <summary>
        ''' An unless condition takes precedence and makes any if condition ignored. With unless
        ''' "X", type "X" gives False and any other type True. Comparison is ordinal and
        ''' case-sensitive, and with neither condition every type matches.
        ''' </summary>
        Friend Function Matches(type As String) As Boolean
            If Not String.IsNullOrEmpty(UnlessType) Then
                Return Not UnlessType.Equals(type)
            ElseIf Not String.IsNullOrEmpty(IfType) Then
                Return IfType.Equals(type)
            Else
                Return True
            End If
        End Function

        ''' <summary>
        ''' A blank or whitespace-only attribute counts as absent, so the default's set, if any, is
        ''' kept.
        ''' </summary>
        Private Sub ParseAutoValues(col As XElement, Optional def As QueryColumn = Nothing)
            Dim values = col.@autoValues
            If Not String.IsNullOrWhiteSpace(values) Then
                AutoValues = AutoValueInfo.ToSet(values)
            ElseIf def IsNot Nothing Then
                AutoValues = def.AutoValues
            End If
        End Sub

#End Region

#Region "   List"

        ''' <summary>
        ''' Reads the list child element in one of three forms. If it is missing or empty, the
        ''' default's ListSQL and ListValues are taken. If it has no item children, its cleaned text
        ''' becomes ListSQL. Otherwise each item's key and value attributes become a static choice.
        ''' </summary>
        Private Sub ParseList(col As XElement, Optional def As QueryColumn = Nothing)
            Dim list As XElement = col.<list>.FirstOrDefault()
            If list Is Nothing OrElse list.IsEmpty Then
                If def IsNot Nothing Then
                    ListSQL = def.ListSQL
                    ListValues = def.ListValues
                End If
            ElseIf list.<item>.FirstOrDefault() Is Nothing Then
                ListSQL = QuerySQL.CleanValue(list)
            Else
                ListValues = New List(Of FilterListItem)
                For Each e In list.<item>
                    ListValues.Add(New FilterListItem(
                                   e.@key,
                                   e.@value
                               ))
                Next
                If ListValues.Count = 0 Then
                    ListValues = Nothing
                End If
            End If
        End Sub

#End Region

#Region "   Source"

        ''' <summary>
        ''' One place a column comes from: a display name plus its path, kept both as parts for
        ''' prefix comparison in GetSourcePath and joined with " / ".
        ''' </summary>
        Public NotInheritable Class Source
            Public Property Name As String
            Public Property Path As String
            Public Property PathParts As List(Of String)

            Friend Sub New(name As String, path As List(Of String))
                Me.Name = name
                Me.Path = String.Join(" / ", path)
                ' Keeps the caller's list reference rather than a copy.
                PathParts = path
            End Sub
        End Class

#End Region

    End Class

End Namespace
