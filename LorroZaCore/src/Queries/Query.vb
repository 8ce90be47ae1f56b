Imports System.Text
Imports Sydatra.Logging
Imports Sydatra.Data
Imports NHibernate
Imports LorroZa.Core.Settings
Imports LorroZa.Core.Security

Namespace Queries
    ''' <summary>
    ''' Represents the base class of incremental queries
    ''' </summary>
    Public NotInheritable Class Query

#Region "Fields"
        Public Const OBJECT_ID As String = "ObjectId"
        Public Const OBJECT_NAME As String = "ObjectName"
        Public Const OBJECT_TYPE As String = "ObjectType"
        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of Query)()
        Private _Palette As QueryPalette
        Private _Columns As New ColumnExpressionCollection
        Private _Filters As New FilterExpressionCollection
        Private _GroupBy As New ColumnExpressionCollection
        Private _OrderBy As New OrderByExpressionCollection
        Private ReadOnly ACL_UserID As Integer?
        Private ReadOnly ACL_GroupIDs As Generic.ISet(Of Integer)
        Private ReadOnly AuthMode As Integer?
        Private ReadOnly UserFilter As Integer?
#End Region


        Public ReadOnly Property Palette() As QueryPalette
            Get
                Return _Palette
            End Get
        End Property

        Public ReadOnly Property Columns() As ColumnExpressionCollection
            Get
                Return _Columns
            End Get
        End Property

        Public ReadOnly Property Filters() As FilterExpressionCollection
            Get
                Return _Filters
            End Get
        End Property

        Public ReadOnly Property GroupBy() As ColumnExpressionCollection
            Get
                Return _GroupBy
            End Get
        End Property

        Public ReadOnly Property OrderBy() As OrderByExpressionCollection
            Get
                Return _OrderBy
            End Get
        End Property

        Public Shared ReadOnly Property DefaultPageSize As Integer
            Get
                Return SystemSetting.GetIntegerValue("core.query.page.size")
            End Get
        End Property

		''' <summary>
		''' Creates a new query based on the supplied palette
		''' </summary>
		''' <param name="pal">The palette from which to create the query</param>
		''' <param name="secure">Flag indicating whether we should apply the ACL to this query</param>
		''' <remarks></remarks>
        Public Sub New(pal As QueryPalette, Optional secure As Boolean = True)

			_Palette = pal

			'handle palette config
			Dim u As User = Nothing
			' The ACL clause applies only when secure is True, the palette defines ACLFilter and
			' the user is not an admin; admins get no ACL restriction.
			If secure AndAlso Palette.ACLFilter IsNot Nothing Then
                u = User.GetCurrentUser()
                Dim g As ISet(Of Integer) = u.GetGroupIDs()
                If Not u.IsAdmin(g) Then
                    ACL_UserID = u.Id
                    ACL_GroupIDs = g
                End If
            End If
            If Palette.AuthModeFilter IsNot Nothing Then
                ' GetAuthMode returns Nothing for an unrecognised mode, and then the auth-mode
                ' clause and its parameter are both left out.
                AuthMode = GetAuthMode()
            End If
            If Palette.UserFilter IsNot Nothing Then
                ' The current user is fetched at most once, whether for the ACL or for the user
                ' filter.
                If u Is Nothing Then
                    u = User.GetCurrentUser()
                End If
                UserFilter = u.Id
            End If

        End Sub

#Region "Filters"

        ''' <summary>
        ''' Adds a context filter to this query with the given collection of values
        ''' </summary>
        ''' <param name="id">The id of the filter as defined in the client</param>
        ''' <param name="values">The collection of values to add when instantiating the filter</param>
        Public Sub AddContextFilter(id As String, Optional values As IDictionary(Of String, Object) = Nothing)

            Dim fac As ContextFilterFactory = Palette.Filter(id)
            If fac Is Nothing Then
                ' Palette(id) returns Nothing for an unknown id, and this is reported here rather
                ' than left to fail later.
                Throw New InvalidOperationException("Context Filter '" & id & "' not found!")
            End If
            ' Filters.Add throws ArgumentException when a filter with the same Id is already
            ' present.
            Filters.Add(fac.CreateFilter(values))

        End Sub

        ''' <summary>
        ''' Adds a context filter to this query with the given single value to the given key
        ''' </summary>
        ''' <param name="id">The id of the filter as defined in the client</param>
        ''' <param name="key">The key to assign the value in the context</param>
        ''' <param name="value">The value to add when instantiating the filter</param>
        Public Sub AddContextFilter(id As String, key As String, value As Object)

            Dim values As New Dictionary(Of String, Object) From {
                {key, value}
            }
            AddContextFilter(id, values)

        End Sub

#End Region

#Region "Execute"

		''' <summary>
		''' Executes this query with the given paging settings
		''' </summary>
		''' <param name="pageIndex">The zero-based page index at which to start returning results. This will be multiplied by the page size to determine the first row index.</param>
		''' <param name="pageSize">The size of the page.  Pass null to use the default value and zero to return all records.</param>
		''' <returns>The results of the query</returns>
		''' <remarks></remarks>
		Public Function Execute(Optional ByVal pageIndex As Integer = 0, Optional ByVal pageSize As Integer? = Nothing) As QueryResult

            Dim cols As New List(Of QueryColumn)(From col In Columns Select col.Column)

            ' With no columns, the database is never queried and the result is empty.
            If Columns.Count = 0 Then
                Return New QueryResult(cols, New List(Of Object()))
            End If

            Dim q As ISQLQuery = CreateQuery(CreateSQL())
            If Not pageSize.HasValue Then
                pageSize = DefaultPageSize
            End If
            ' A pageSize of zero or less returns every row. For example, pageIndex 2 with pageSize
            ' 25 starts at row 50 and takes at most 25 rows.
            If pageSize > 0 Then
                'in the case of 0, just return everything
                q.SetFirstResult(pageIndex * pageSize.Value).SetMaxResults(pageSize.Value)
            End If

            ' CreateQuery runs outside this Try, so errors raised while building or binding the
            ' query are not wrapped in DatabaseException.
            Try
                ' A single-column query lists scalars, not arrays. Each scalar is wrapped in a
                ' one-element array so Rows keeps one array per row.
                If cols.Count = 1 Then
                    Dim rows As New List(Of Object())
                    For Each value As Object In q.List(Of Object)()
                        rows.Add({value})
                    Next
                    Return New QueryResult(cols, rows)
                Else
                    Return New QueryResult(cols, q.List(Of Object())())
                End If
            Catch ex As Exception
                Throw New DatabaseException(ex, "Failed to execute query. See log for details.")
            End Try

        End Function

        ''' <summary>
        ''' Gets the total number of rows returned by this query
        ''' </summary>
        ''' <returns>The row count</returns>
        Public Function GetRowCount() As Long

            If Columns.Count = 0 Then
                Return 0
            End If

            Dim q As ISQLQuery = CreateQuery(CreateCountSQL())
            ' The scalar is typed Int64 to match COUNT_BIG in the count SQL.
            q.AddScalar("ResultCount", NHibernateUtil.Int64)
            Return q.Count()

        End Function

        ''' <summary>
        ''' Gets the zero-based index of the result with the given id within the set of results of this query
        ''' </summary>
        ''' <param name="id">The id of the object in question</param>
        ''' <returns>The zero-based index if found, null otherwise</returns>
        Public Function GetRowIndex(id As Integer) As Integer?

            If Columns.Count = 0 Then
                Return Nothing
            End If

            Dim q As ISQLQuery = CreateQuery(CreateIndexSQL(id))
            q.AddScalar("ResultIndex", NHibernateUtil.Int32)
            Dim index As Integer? = q.Result(Of Integer?)()
            ' ROW_NUMBER is 1-based, so 1 is subtracted. Nothing means the id is not among the
            ' filtered results.
            Return If(index Is Nothing, CType(Nothing, Integer?), index.Value - 1)

        End Function

        ''' <summary>
        ''' Gets the index of the page containing the result with the given id based on the results of this query
        ''' and paging at the specified size
        ''' </summary>
        ''' <param name="id">The id of the object in question</param>
        ''' <param name="pageSize">The size of the pages.  If no value is supplied, the default page size will be used</param>
        ''' <returns>The zero-based page index</returns>
        Public Function GetPageIndex(id As Integer, Optional pageSize As Integer? = Nothing) As Integer?

            Dim rowIndex As Integer? = GetRowIndex(id)
            If rowIndex Is Nothing Then
                Return Nothing
            End If

            If pageSize Is Nothing Then
                pageSize = DefaultPageSize
            End If
            If pageSize = 0 Then
                Return 0
            End If

            ' Integer division. For example, row index 57 with page size 25 is page 2.
            Return rowIndex.Value \ pageSize.Value

        End Function



#End Region

#Region "Create SQL"

        Private Function CreateQuery(ByVal sql As String) As ISQLQuery

            If Log.IsDebugEnabled Then
                Log.DebugFormat("SQL=[" & vbLf & "{0}]", sql)
            End If

            ' Parameters are bound below under the same conditions AppendFilters uses to add their
            ' clauses. Binding one without its clause, or the reverse, breaks execution.
            Dim q As ISQLQuery = CurrentSession.CreateSQLQuery(sql, True)

            Dim i As Integer = 0
            ' The index passed here must equal the one given to ToSQL in AppendFilters. Both loops
            ' enumerate Filters in the same order starting at 0.
            For Each flt As FilterExpression In Filters
                flt.SetParameters(q, i)
                i += 1
            Next

            'add security filters
            If ACL_UserID IsNot Nothing Then
                q.SetInt32("uid", ACL_UserID.Value)
                q.SetParameterList("gids", ACL_GroupIDs)
            End If
            If AuthMode IsNot Nothing Then
                q.SetInt32("authMode", AuthMode.Value)
            End If
            If UserFilter IsNot Nothing Then
                q.SetInt32("user", UserFilter.Value)
            End If

            Return q

        End Function

        Private Function CreateSQL() As String

            ' Clause order follows SQL syntax: SELECT, FROM, joins, WHERE, GROUP BY, ORDER BY.
            Dim buf As New StringBuilder()
            AppendSelect(buf)
            AppendFrom(buf)
            AppendJoins(buf)
            AppendFilters(buf)
            AppendGroupBy(buf)
            AppendOrderBy(buf)
            Return buf.ToString()

        End Function

        Private Function CreateCountSQL() As String

            Dim buf As New StringBuilder()
            ' COUNT_BIG is SQL Server syntax and yields bigint, matching the Int64 scalar.
            buf.AppendLine("SELECT COUNT_BIG(*) AS ResultCount")

            'if we have a group by, apply it to a subquery
            If GroupBy.Count > 0 Then
                buf.AppendLine("FROM (")
                AppendSelect(buf)
                AppendFrom(buf)
                AppendJoins(buf)
                AppendFilters(buf)
                AppendGroupBy(buf)
                buf.AppendLine(") AS qrc")
            Else
                AppendFrom(buf)
                AppendJoins(buf)
                AppendFilters(buf)
            End If
            Return buf.ToString()

        End Function

        ''' <summary>
        ''' Numbers the filtered rows with the same ORDER BY as Execute, so the index matches the
        ''' row's paging position. No GROUP BY is applied, and the palette must define an ObjectId
        ''' column.
        ''' </summary>
        Private Function CreateIndexSQL(id As Integer) As String

            Dim buf As New StringBuilder()
            buf.AppendLine("SELECT ResultIndex FROM (")

            buf.Append("SELECT ")
            buf.Append(Palette(OBJECT_ID).ColumnSQL)
            buf.AppendLine(" AS RowId,")

            buf.Append("ROW_NUMBER() OVER(")
            AppendOrderBy(buf)
            buf.AppendLine(") AS ResultIndex")

            AppendFrom(buf)
            AppendJoins(buf)
            AppendFilters(buf)

            buf.Append(") AS results WHERE results.RowId = ")
            ' id is an Integer, so it is written as a numeric literal rather than bound as a
            ' parameter.
            buf.Append(id)

            Return buf.ToString()

        End Function

        Private Sub AppendSelect(buf As StringBuilder)

            buf.AppendLine("SELECT")

            Dim i As Integer = 0
            For Each col As ColumnExpression In Columns
                If i > 0 Then
                    buf.AppendLine(",")
                End If
                buf.Append(col.ToSQL())
                ' Columns are aliased c0, c1 and so on, so the derived table in the count query
                ' has unique column names even when expressions repeat.
                buf.Append(" AS c").Append(i)
                i += 1
            Next
            buf.AppendLine()

        End Sub

        Private Sub AppendFrom(buf As StringBuilder)

            buf.AppendLine(Palette.FromSQL.SQL)

        End Sub

        Private Sub AppendJoins(buf As StringBuilder)

            'identify all required joins
            Dim src As New Dictionary(Of String, Boolean)
            For Each col As ColumnExpression In Columns
                For Each jid As String In col.Column.JoinIDs
                    src(jid) = True
                Next
            Next
            For Each flt As FilterExpression In Filters
                For Each jid As String In flt.JoinIDs
                    src(jid) = True
                Next
            Next
            For Each oc As OrderByExpression In OrderBy
                For Each jid As String In oc.Column.JoinIDs
                    src(jid) = True
                Next
            Next

            'add selected (and non-null) joins as necessary
            For Each join As QueryJoin In Palette.Joins
                ' Joins with blank SQL are only ids and contribute no text.
                If src.ContainsKey(join.Id) AndAlso Not String.IsNullOrWhiteSpace(join.SQL) Then
                    buf.AppendLine(join.SQL)
                End If
            Next

        End Sub

        Private Sub AppendFilters(buf As StringBuilder)

            'start with palette WHERE clause
            Dim first As Boolean = True
            If Palette.WhereSQL IsNot Nothing Then
                AppendFilter(buf, Palette.WhereSQL.SQL, first)
            End If

            'append all filter clauses
            If Filters.Count > 0 Then
                Dim i As Integer = 0
                For Each flt As FilterExpression In Filters
                    AppendFilter(buf, flt.ToSQL(Me, i), first)
                    i += 1
                Next
            End If

            'append mode filter
            If AuthMode IsNot Nothing Then
                AppendFilter(buf, Palette.AuthModeFilter.SQL, first)
            End If
            'append user filter
            If UserFilter IsNot Nothing Then
                AppendFilter(buf, Palette.UserFilter.SQL, first)
            End If
            'append security filter
            If ACL_UserID IsNot Nothing Then
                AppendFilter(buf, Palette.ACLFilter.SQL, first)
            End If

        End Sub

        Private Sub AppendFilter(buf As StringBuilder, sql As String, ByRef first As Boolean)

            If first Then
                buf.Append("WHERE ")
                first = False
            Else
                buf.Append("AND ")
            End If
            buf.AppendLine(sql)

        End Sub

        Private Sub AppendGroupBy(buf As StringBuilder)

            'group by
            If GroupBy.Count > 0 Then
                Dim flg As Boolean = True
                buf.AppendLine("GROUP BY")
                For Each col As ColumnExpression In GroupBy
                    If flg Then
                        flg = False
                    Else
                        buf.AppendLine(",")
                    End If
                    buf.Append(col.ToSQL())
                Next
                buf.AppendLine()
            End If

        End Sub

        Private Sub AppendOrderBy(buf As StringBuilder)

            ' With no ordering given, rows are ordered by object id so paging and ROW_NUMBER are
            ' deterministic. This is skipped with aggregates, where the id is not grouped.
            If OrderBy.Count = 0 AndAlso Palette.OrderBy.Count = 0 Then
                If Not Columns.HasAggregates Then
                    buf.Append("ORDER BY ")
                    buf.Append(Palette(OBJECT_ID).ColumnSQL)
                End If
            Else
                Dim flg As Boolean = True
                ' Palette ordering comes first. The query's own OrderBy entries only break ties
                ' within it.
                For Each oc As OrderByExpression In Palette.OrderBy.Concat(OrderBy)
                    If flg Then
                        flg = False
                        buf.Append("ORDER BY ")
                    Else
                        buf.AppendLine(",")
                    End If
                    buf.Append(oc.ToSQL())
                Next
            End If
            buf.AppendLine()

        End Sub

		''' <summary>
		''' Maps the authentication mode to the integer bound as authMode. Any other mode yields
		''' Nothing.
		''' </summary>
		Private Shared Function GetAuthMode() As Integer?

            Select Case SystemSetting.GetAuthMode()
                Case Global.LorroZa.Services.Security.AuthenticationMode.INT
                    Return 1
                Case Global.LorroZa.Services.Security.AuthenticationMode.EXT
                    Return 2
                Case Global.LorroZa.Services.Security.AuthenticationMode.GUEST
                    Return 4
                Case Else
                    Return Nothing
            End Select

		End Function

#End Region

	End Class

End Namespace
