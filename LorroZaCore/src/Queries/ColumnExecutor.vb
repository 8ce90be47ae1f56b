Imports NHibernate
Imports Sydatra.Data
Imports LorroZa.Core.Settings
Imports LorroZa.Core.Queries

Namespace Queries
	''' <summary>
	''' Executes a simple (and possibly paged) query with a single element per row
	''' </summary>
	Friend Class ColumnExecutor
        Inherits QueryExecutor(Of Object)

        ''' <summary>
        ''' When True, ProcessSelect defers to the base executor. PagedExecutor always passes True.
        ''' </summary>
        Private ReadOnly _AllowEmpty As Boolean

        Friend Sub New(ByVal cols As IEnumerable(Of ColumnExpression), ByVal isMax As Boolean, ByVal allowEmpty As Boolean)
            MyBase.New(cols, isMax)
            _AllowEmpty = allowEmpty
        End Sub

		''' <summary>
		''' parts must hold at least two entries. The result is parts(0), a newline, then parts(1).
		''' </summary>
		Protected Overrides Function UpdateSQL(ByVal parts As String()) As String

			'strip group-by for simple queries?
			If Not isMax Then
                'find index of GROUP BY in sql
                Const groupBy As String = "GROUP BY"
                Const whiteSpace As String = "\s*"
                Const toEnd As String = ".*$"
                Dim groupByExp As String = whiteSpace & groupBy & toEnd
                'match for group by expression
                Dim groupByFind As System.Text.RegularExpressions.Match = (New System.Text.RegularExpressions.Regex(groupByExp)).Match(parts(1))
                If groupByFind IsNot Nothing AndAlso groupByFind.Length > 0 Then
                    'replace the group by and everything after it
                    parts(1) = (New System.Text.RegularExpressions.Regex(groupByExp)).Replace(parts(1), "")
                End If

			End If

			Return parts(0) & vbNewLine & parts(1)

		End Function

		Protected Overrides Function ProcessFind(ByVal q As ISQLQuery, ByVal t As System.Type) As Object

			Return q.List(Of Object)()

		End Function

		Protected Overrides Function ProcessSelect(ByVal list As IList(Of Object())) As IList(Of Object())

			If _AllowEmpty Then
				Return MyBase.ProcessSelect(list)
			End If

		End Function

	End Class

End Namespace
