Imports System.Text
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Queries

	''' <summary>
	''' What a for-each query and its filters share: the rule context and the joins of one SQL
	''' statement. JoinID and JoinColumn follow the join path being built: the alias of the last
	''' joined table and the column that the next join or the expression reads. e0 is the row the
	''' action iterates (a record or a file) and et0 its entity type; e1, e2... are its ancestors.
	''' </summary>
	Friend MustInherit Class ForEachBase

		Protected ReadOnly Context As EntityContext
		Protected ReadOnly Joins As JoinCollection
		Protected JoinID As String
		Protected JoinColumn As String

		''' <summary>
		''' A query: its own joins, with e0 and et0 given by its FROM clause.
		''' </summary>
		Protected Sub New(context As EntityContext)
			Me.Context = context
			Me.Joins = New JoinCollection("e0", "et0")
		End Sub

		''' <summary>
		''' A filter: its joins go into the query's statement.
		''' </summary>
		Protected Sub New(query As ForEachQuery)
			Me.Context = query.Context
			Me.Joins = query.Joins
		End Sub

		''' <summary>
		''' Joins the ancestors up to depth (e1 is the parent of e0) and starts the path at e{depth}.
		''' </summary>
		Protected Sub JoinAncestors(depth As Integer)
			For n = 1 To depth
				Joins.Add("e" & n, "LEFT JOIN [dbo].[Entity] AS {0} ON {0}.[EntityID] = e{1}.[ParentID]", "e" & n, n - 1)
			Next
			JoinID = "e" & depth
			JoinColumn = JoinID & ".[EntityID]"
		End Sub

		''' <summary>
		''' The alias of the entity type of ancestor e{depth}.
		''' </summary>
		Protected Function JoinEntityType(depth As Integer) As String
			Dim et = "et" & depth
			Joins.Add(et, "LEFT JOIN [dbo].[Entity_Type] AS {0} ON {0}.[EntityTypeID] = e{1}.[EntityTypeID]", et, depth)
			Return et
		End Function

		''' <summary>
		''' The alias of the entity type of the entity joined last (JoinID).
		''' </summary>
		Protected Function JoinEntityType() As String
			Dim et = JoinID & "et"
			Joins.Add(et, "LEFT JOIN [dbo].[Entity_Type] AS {0} ON {0}.[EntityTypeID] = {1}.[EntityTypeID]", et, JoinID)
			Return et
		End Function

		Protected Function LoadExtensionColumn(target As Term, id As String) As ExtensionColumn
			Return Context.LoadExtensionColumn(target.Node, id)
		End Function

		Protected Function LoadListItem(target As ColumnTerm, col As ListColumn) As SelectionListItem
			Return Context.LoadListItem(target.Node, col, target.ItemID)
		End Function

		''' <summary>
		''' Joins the extension table of the column to the entity at JoinColumn, e.g. "e0" and
		''' extension 5 give "e0ext5", and points JoinColumn at the column.
		''' </summary>
		Protected Sub JoinExtension(col As ExtensionColumn)
			If col.Extension.IsList Then Throw New RuleException("List Data Extension columns are not supported in this query: {0}", col.CustomId)
			Dim ext = String.Format("{0}ext{1}", JoinID, col.Extension.Id)
			Joins.Add(ext, "LEFT JOIN {1} AS {0} ON {0}.[EntityID] = {2}", ext, col.Extension.GetTableName(), JoinColumn)
			JoinID = ext
			JoinColumn = String.Format("{0}.{1}", ext, col.GetColumnName())
		End Sub

		''' <summary>
		''' List data: a column of the list extension reads the list row itself while the path is
		''' still at it; any other column is joined as an entity's.
		''' </summary>
		Protected Sub JoinExtension(target As ColumnTerm, col As ExtensionColumn, ext As Extension, lexTable As Cache.Table)
			Dim lex = "lex" & lexTable.ID
			If col.Extension.Id = lexTable.ID AndAlso JoinID = lex Then
				JoinColumn = String.Format("{0}.{1}", lex, col.GetColumnName())
			Else
				JoinExtension(col)
			End If
		End Sub

		''' <summary>
		''' Follows the "using" path: each step is an entity reference column, read at the entity
		''' of the path, whose record becomes the path's entity.
		''' </summary>
		Protected Sub JoinReferences(target As ColumnTerm)
			JoinReferences(target, Nothing, Nothing)
		End Sub

		Protected Sub JoinReferences(target As ColumnTerm, ext As Extension, lexTable As Cache.Table)
			For Each id In target.RefIDs
				Dim col = TryCast(LoadExtensionColumn(target, id), EntityColumn)
				If col Is Nothing Then Throw New RuleException(target.Node, "'{0}' is not an Entity Reference column.", id)
				If lexTable Is Nothing Then JoinExtension(col) Else JoinExtension(target, col, ext, lexTable)
				JoinID = String.Format("{0}ent{1}", JoinID, col.Id)
				Joins.Add(JoinID, "LEFT JOIN [dbo].[Entity] AS {0} ON {0}.[EntityID] = {1}", JoinID, JoinColumn)
				JoinColumn = JoinID & ".[EntityID]"
			Next
		End Sub

		''' <summary>
		''' The joins of one statement, in the order made; an alias is joined once.
		''' </summary>
		Friend NotInheritable Class JoinCollection

			Private ReadOnly Aliases As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
			Private ReadOnly Items As New List(Of String)

			''' <param name="given">Aliases that the FROM clause defines.</param>
			Friend Sub New(ParamArray given() As String)
				Aliases.UnionWith(given)
			End Sub

			Friend Sub Add(key As String, format As String, ParamArray args() As Object)
				If Aliases.Add(key) Then Items.Add(String.Format(format, args))
			End Sub

			Friend Sub AppendTo(sql As StringBuilder)
				For Each item In Items
					sql.AppendLine(item)
				Next
			End Sub

		End Class

	End Class

End Namespace
