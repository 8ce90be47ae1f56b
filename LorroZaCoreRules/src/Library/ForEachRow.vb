' Actions that run against a list-type extension. RowAction.Execute resolves the extension from
' "ext" or the node id, rejects non-list extensions, and makes it the context's current list
' extension for the subclass's Exec, restoring the previous one afterwards. ForEachRow builds a
' ListDataQuery capped by "max", optionally filtered and sorted through a "select" term holding
' "where" and "order-by", and runs its block once per returned row id. NewRow runs its block
' against row 0 and then flushes the extension. DeleteRow reads the current list extension, so it
' only works while a RowAction is executing.
Imports Sydatra.Rules.Internals

Namespace Library

	Friend NotInheritable Class ForEachRow : Inherits RowAction

		''' <summary>
		''' Clamped at construction so a negative "max" becomes 0; for example, max=-5 stores 0. It
		''' is passed unchanged to each ListDataQuery.
		''' </summary>
		Private ReadOnly MaxRows As Integer

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)

			MaxRows = Math.Max(0, node.GetInteger("max", 0))

			Dim query As QueryModifier
			' The where clause is validated when the rule tree is built, so a bad clause fails at
			' load time rather than on the first execution.
			query = TryCast(node.GetTerm("select", False), QueryModifier)
			If query IsNot Nothing Then
				query.Validate(New Queries.ListDataValidator())
			End If
		End Sub

		Protected Overrides Function Exec(ByVal etx As EntityContext, ByVal lex As Extensions.Extension) As Control
			Dim qry As New Queries.ListDataQuery(etx, lex, MaxRows)
			Dim query As QueryModifier
			query = TryCast(Node.GetTerm("select", False), QueryModifier)
			If query IsNot Nothing Then
				' The filter and ordering must be applied before GetRowIDs is called, because that
				' is when the row ids are read.
				query.Apply(etx, qry)
			End If

			Dim rowId As Integer
			' Each row runs the node's block with the current entity id and that row id as the
			' target. An empty result never runs the block and falls through to Continue.
			For Each rowId In qry.GetRowIDs()
				Dim ctrl As Control
				ctrl = etx.ExecuteUsing(Node, etx.DAL.EntId, rowId)
				' Any control other than Continue ends the loop early, and the value is handed to
				' ConsumeBreak to produce this action's result.
				If ctrl <> Control.Continue Then
					Return ConsumeBreak(ctrl)
				End If
			Next
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory : Inherits ActionFactory

			Friend Sub New()
				MyBase.New("for-each-row", 0, 1, 1, Integer.MaxValue)
				RegisterLocalTerm("select", QueryModifier.Factory.Instance)
				OnlyLocalTerms = True
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Action
				Return New ForEachRow(node)
			End Function

		End Class

		''' <summary>
		''' Acts only as a container for "where" and "order-by". It has no value of its own, so
		''' GetStringValue throws.
		''' </summary>
		Private NotInheritable Class QueryModifier : Inherits StringTerm

			Private Sub New(ByVal node As TreeNode)
				MyBase.New(node)
			End Sub

			''' <summary>
			''' The where clause is applied before order-by, and each is skipped when it is absent.
			''' </summary>
			Friend Sub Apply(ByVal etx As EntityContext, ByVal q As Queries.ListDataQuery)
				Dim where As Where = TryCast(Node.GetTerm("where", False), Where)
				If where IsNot Nothing Then
					where.Apply(etx, q)
				End If
				Dim orderBy As OrderBy
				orderBy = TryCast(Node.GetTerm("order-by", False), OrderBy)
				If orderBy IsNot Nothing Then
					orderBy.Apply(etx, q)
				End If
			End Sub

			''' <summary>
			''' Only the where clause is validated here, because OrderBy checks its own columns in
			''' its constructor.
			''' </summary>
			Friend Sub Validate(ByVal ev As Queries.ListDataValidator)
				Dim where As Where = TryCast(Node.GetTerm("where", False), Where)
				If where IsNot Nothing Then
					where.Validate(ev)
				End If
			End Sub

			Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
				Throw New NotSupportedException()
			End Function

			Friend NotInheritable Class Factory : Inherits LocalTermFactory

				Friend Shared ReadOnly Property Instance As New Factory

				Private Sub New()
					MyBase.New(1, 2)
					RegisterLocalTerm("where", Where.Factory.Instance)
					RegisterLocalTerm("order-by", OrderBy.Factory.Instance)
					OnlyLocalTerms = True
				End Sub

				Public Overrides Function Create(ByVal node As TreeNode) As Term
					Return New QueryModifier(node)
				End Function

			End Class

		End Class

		Private NotInheritable Class Where : Inherits StringTerm

			Private Sub New(ByVal node As TreeNode)
				MyBase.New(node)
			End Sub

			Friend Sub Apply(ByVal etx As EntityContext, ByVal q As Queries.ListDataQuery)
				' Passes only the first sub-term to the query as the filter expression.
				q.Where(Node.SubTerms(0))
			End Sub

			Friend Sub Validate(ByVal ev As Queries.ListDataValidator)
				ev.Validate(Me)
			End Sub

			Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
				Throw New NotSupportedException()
			End Function

			Friend NotInheritable Class Factory : Inherits LocalTermFactory

				Friend Shared ReadOnly Property Instance As New Factory

				Friend Sub New()
					MyBase.New(1, 1)
				End Sub

				Public Overrides Function Create(ByVal node As TreeNode) As Term
					Return New Where(node)
				End Function

			End Class

		End Class

		Private NotInheritable Class OrderBy : Inherits StringTerm

			Private Sub New(ByVal node As TreeNode)
				MyBase.New(node)
				' Rejects any sub-term that is not a column while the rules are built, naming both
				' keywords in the error.
				For Each item As Term In node.SubTerms
					If TypeOf item IsNot Queries.ColumnTerm Then
						Throw New RuleException(item.Node, "({0}) does not support ({1}).", Keyword, item.Keyword)
					End If
				Next
			End Sub

			Friend Sub Apply(ByVal etx As EntityContext, ByVal q As Queries.ListDataQuery)
				For Each item As Term In Node.SubTerms
					' A RuleException is rethrown unchanged so it keeps its own node. Any other
					' error is wrapped with the failing column's node and keyword, so the message
					' points at that column.
					Try
						Apply(q, item)
					Catch ex As RuleException
						Throw
					Catch ex As Exception
						Throw New RuleException(item.Node, ex, "({0}): {1}", item.Keyword, ex.Message)
					End Try
				Next
			End Sub

			Private Sub Apply(ByVal q As Queries.ListDataQuery, ByVal item As Term)
				Dim col As Queries.ColumnTerm
				col = TryCast(item, Queries.ColumnTerm)
				' Repeats the constructor's column check, because this overload can be called with
				' any Term.
				If col Is Nothing Then
					Throw New RuleException(item.Node, "({0}) does not support ({1}).", Keyword, item.Keyword)
				End If
				' Columns reach q.OrderBy in the order they are written in the rule.
				q.OrderBy(col)
			End Sub

			Protected Overrides Function GetStringValue(ByVal ctx As Context) As String
				Throw New NotSupportedException()
			End Function

			Friend NotInheritable Class Factory : Inherits LocalTermFactory

				Friend Shared ReadOnly Property Instance As New Factory

				Friend Sub New()
					MyBase.New(1, Int32.MaxValue)
					RegisterLocalTerm("column", Queries.ColumnTerm.Factory.Instance)
					OnlyLocalTerms = True
				End Sub

				Public Overrides Function Create(ByVal node As TreeNode) As Term
					Return New OrderBy(node)
				End Function

			End Class

		End Class

	End Class

	''' <summary>
	''' Can delete the current row in a for-each-row block.
	''' </summary>
	Friend NotInheritable Class DeleteRow : Inherits ActionBase

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function Execute(ByVal ctx As Context) As Control
			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			' Only RowAction.Execute sets the list extension here, so calling delete-row outside a
			' for-each-row or new-row block raises this error.
			Dim lex As Extensions.Extension = etx.GetListExtension()
			If lex Is Nothing Then
				Throw New RuleException(Node, "List Data Extension not active.")
			End If
			' Deletes the row identified by the DAL's current entity id and row id, which
			' ExecuteUsing in ForEachRow sets for each row.
			Extensions.ExtensionDAO.Delete(lex, etx.DAL.EntId, etx.DAL.RowId)
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory : Inherits ActionFactory
			Friend Sub New()
				MyBase.New("delete-row", 0, 0, 0, 0)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Action
				Return New DeleteRow(node)
			End Function
		End Class

	End Class

	''' <summary>
	''' Executes actions once for a new, empty row in a List Data Extension.
	''' </summary>
	Friend NotInheritable Class NewRow : Inherits RowAction

		Private ReadOnly Log As Sydatra.Logging.ILog = Sydatra.Logging.LogManager.GetLogger(Of NewRow)()

		Private Sub New(ByVal node As TreeNode)
			MyBase.New(node)
		End Sub

		Protected Overrides Function Exec(ByVal etx As EntityContext, ByVal lex As Extensions.Extension) As Control
			' Row 0 makes the block target a new, unsaved row of the current entity. The matching
			' PopTarget runs in the innermost Finally.
			etx.PushTarget(etx.DAL.EntId, 0)
			Try
				Return ExecuteBlock(etx, Node)
			Finally
				' The flush runs whether or not the block succeeded, and an exception from it
				' replaces any exception from the block. A unique constraint violation is reported
				' as a uniqueness error that names the unique columns.
				Try
					etx.DAL.Flush(lex, True)
				Catch ex As Sydatra.Data.DatabaseException When ex.Code = Sydatra.Data.DatabaseError.UniqueConstraintViolation
					Throw CreateException(lex)
				Catch ex As Exception
					Log.Error("Flush failed.", ex)
					Throw
				Finally
					' Runs even when the flush throws, so every PushTarget stays paired with a
					' PopTarget.
					etx.PopTarget()
				End Try
			End Try
		End Function

		Private Function CreateException(ByVal lex As Extensions.Extension) As RuleException
			Dim list As New List(Of String)
			For Each col As Extensions.ExtensionColumn In lex.UniqueColumns
				' Uses the column's CustomId when it is not Nothing, and otherwise its Name.
				list.Add(If(col.CustomId, col.Name))
			Next
			' Joins the column names as a phrase. For A, B, C the result is "A, B, and C"; for A,
			' B it is "A and B"; for A alone it is "A". With no columns, Take(-1) yields nothing
			' and LastOrDefault is Nothing, so the result is an empty string.
			Dim keys As String = String.Join(", ", list.Take(list.Count - 1)) & If(list.Count > 2, ", and ", If(list.Count > 1, " and ", String.Empty)) & list.LastOrDefault()

			' Uses "value" for a single unique column and "combined values" for a composite key.
			Dim msg As String = String.Format("{0}: The {1} of {2} must be unique.", Keyword, If(list.Count = 1, "value", "combined values"), keys)
			Return New RuleException(Node, msg)
		End Function

		Friend NotInheritable Class Factory : Inherits ActionFactory

			Friend Sub New()
				MyBase.New("new-row", 0, 0, 1, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(ByVal node As TreeNode) As Action
				Return New NewRow(node)
			End Function

		End Class

	End Class

	''' <summary>
	''' Implements common functionality for Actions that act on a List Data Extension.
	''' </summary>
	Friend MustInherit Class RowAction : Inherits ActionBase

		''' <summary>
		''' Resolved and checked once, at construction.
		''' </summary>
		Private ReadOnly ExtID As String

		Protected MustOverride Function Exec(ByVal etx As EntityContext, ByVal lex As Extensions.Extension) As Control

		Protected Sub New(ByVal node As TreeNode)
			MyBase.New(node)
			ExtID = GetID(node)
		End Sub

		Protected NotOverridable Overrides Function Execute(ByVal ctx As Context) As Control
			Dim etx As EntityContext = DirectCast(ctx, EntityContext)
			Dim lex As Extensions.Extension = etx.LoadExtension(Node, ExtID, False)
			If Not lex.IsList Then
				Throw New RuleException(Node, "'{0}' is not a List Data Extension.", ExtID)
			End If
			' SetListExtension returns the previous extension, and the Finally puts it back, so a
			' nested row action hands control back to the outer extension.
			Dim prev As Extensions.Extension = etx.SetListExtension(lex)
			Try
				Return Exec(etx, lex)
			Finally
				etx.SetListExtension(prev)
			End Try
		End Function

		Private Shared Function GetID(ByVal node As TreeNode) As String
			Dim id As String = Nothing
			' An explicit "ext" attribute takes precedence over the node's own id. A missing
			' extension fails at build time.
			If node.Contains("ext") Then
				id = node.GetString("ext")
			Else
				id = node.GetID()
			End If
			If Not Extensions.Extension.Exists(id) Then
				Throw New RuleException(node, "Extension '{0}' not found.", id)
			End If
			Return id
		End Function

	End Class

End Namespace
