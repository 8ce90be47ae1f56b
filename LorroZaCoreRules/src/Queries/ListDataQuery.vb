' Builds and runs a SQL query that returns the RowIDs from one extension's cached table, limited
' to the current entity. The constructor captures the entity id and the cached table. Where and
' OrderBy must be called before GetRowIDs, because CreateSQL reads FilterSQL, the joins and the
' ordering as they stand when it runs. Where hands predicate translation to ListDataFilter, while
' OrderBy resolves its column with the same join steps the filter uses.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports Sydatra.Data
Imports NHibernate
Imports Sydatra.Logging

Namespace Queries

    Friend NotInheritable Class ListDataQuery
        Inherits ForEachQuery

        Private Shared ReadOnly Log As ILog = LogManager.GetLogger(Of ListDataQuery)

        Private ReadOnly Extension As Extensions.Extension
        Private ReadOnly EntityID As Integer

        Private ReadOnly LexTable As Extensions.Cache.Table
        Private ReadOnly MaxRows As Integer

        ''' <summary>
        ''' A maxRows of zero or less means the query has no TOP limit.
        ''' </summary>
        Friend Sub New(ByVal context As EntityContext, ByVal extension As Extensions.Extension, ByVal maxRows As Integer)
            MyBase.New(context)

            Me.Extension = extension
            Me.MaxRows = maxRows

            '1. EntityID
            Me.EntityID = context.DAL.EntId

            '2. Cache cache Table CacheID based on dataset
            Me.LexTable = Extensions.Cache.TableCache.Instance.GetTable(extension)
        End Sub

        ''' <summary>
        ''' The entity id is bound to the :ent placeholder written by AppendWhere; filter literals
        ''' are already inline in the text.
        ''' </summary>
        Friend Function GetRowIDs() As IList(Of Integer)
            ' Creates the SQL

            Dim SQL = CreateSQL()

            If Log.IsDebugEnabled Then
                Log.DebugFormat("sql = [{1}{0}{1}]", SQL, vbNewLine)
            End If

            'Create a new query
            Dim q = Sydatra.Data.CurrentSession.CreateSQLQuery(SQL, False)

            'Parameters must be set everytime.
            q.SetInt32("ent", EntityID)

            ' Run the query
            Return q.List(Of Integer)
        End Function

        ''' <summary>
        ''' Assigns FilterSQL, so calling it again replaces the earlier filter.
        ''' </summary>
        Friend Sub Where(ByVal root As Term)
            ' Turns the where clause into sql appends via ToSQL

            Me.FilterSQL = New ListDataFilter(Me, Me.Extension, Me.LexTable).ToSQL(root)
        End Sub

        ''' <summary>
        ''' Uses the same join setup as ListDataFilter.ToColumn. The resolved expression is stored
        ''' on an OrderByExpression, defaulting to JoinColumn, and then registered through the base
        ''' OrderBy.
        ''' </summary>
        Friend Overloads Sub OrderBy(ByVal target As ColumnTerm)
            ' Sets up joins and order by fields
            ' Extension
            ' Reference (if exists)
            '  Column

            If target.Depth > 0 Then 'Support references in future.
                Throw New RuleException(target.Node, My.Resources.Resources.QUERY_DEPTH_NOT_SUPPORTED)
            End If

            JoinID = String.Format("lex{0}", Me.LexTable.ID)
            JoinColumn = String.Format("{0}.[EntityID]", JoinID)

            If target.RefIDs IsNot Nothing Then
                JoinReferences(target, Me.Extension, Me.LexTable)
            End If

            Dim ec = LoadExtensionColumn(target, target.ID)
            ' Handles join for CurrentExtension

            JoinExtension(target, ec, Me.Extension, Me.LexTable)

            Dim order As New OrderByExpression(target.Ascending)
            'Try to get the actual column

            Select Case ec.ColumnClass
                Case GetType(Extensions.MultiSelectListColumn).Name
                    OrderBy(target, order, DirectCast(ec, Extensions.MultiSelectListColumn))

                Case GetType(Extensions.SingleSelectListColumn).Name
                    OrderBy(target, order, DirectCast(ec, Extensions.SingleSelectListColumn))

                Case GetType(Extensions.EntityColumn).Name
                    OrderBy(target, order, DirectCast(ec, Extensions.EntityColumn))

                Case GetType(Extensions.UserColumn).Name
                    OrderBy(target, order, DirectCast(ec, Extensions.UserColumn))

                Case Else
                    order.Column = JoinColumn
            End Select

            OrderBy(target, order)
        End Sub

        ''' <summary>
        ''' Clauses are appended in SQL order: SELECT, FROM, joins, WHERE, ORDER BY. For example,
        ''' MaxRows 50 and table ID 7 start the text with SELECT TOP (50) lex7.[RowID].
        ''' </summary>
        Private Function CreateSQL() As String
            Dim buf As New StringBuilder

            Dim lexAlias = String.Format("lex{0}", Me.LexTable.ID)

            Dim rowID = String.Format("{0}.[RowID]", lexAlias)

            If MaxRows > 0 Then
                buf.AppendLine(String.Format("SELECT TOP ({0}) {1}", MaxRows, rowID))
            Else
                buf.AppendLine(String.Format("SELECT {0}", rowID))
            End If

            buf.Append("FROM ").Append(Me.LexTable.DatabaseName).AppendLine(String.Format(" AS {0}", lexAlias))

            AppendJoins(buf)
            AppendWhere(buf)

            AppendOrderBy(buf, rowID)

            Return buf.ToString
        End Function

        ''' <summary>
        ''' The entity restriction is always written, so a filter can simply be attached with AND.
        ''' </summary>
        Private Sub AppendWhere(ByVal sql As StringBuilder)
            sql.Append(String.Format("WHERE lex{0}.[EntityID]", Me.LexTable.ID)).AppendLine(" = :ent")

            If Not String.IsNullOrWhiteSpace(Me.FilterSQL) Then
                sql.Append("AND ").AppendLine(Me.FilterSQL)
            End If
        End Sub
    End Class

End Namespace
