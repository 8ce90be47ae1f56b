Imports System.Text
Imports Sydatra.Rules
Imports Sydatra.Rules.Internals
Imports LorroZa.Core.Extensions

Namespace Queries

	''' <summary>
	''' Base of the SQL statements that select what a for-each action iterates: the filter of its
	''' [Where], its joins and its [OrderBy] terms.
	''' </summary>
	Friend MustInherit Class ForEachQuery
		Inherits ForEachBase

		Private ReadOnly OrderBys As New List(Of OrderByExpression)

		''' <summary>
		''' The SQL of the [Where] filter, written after the query's own conditions.
		''' </summary>
		Protected Property FilterSQL As String

		Protected Sub New(context As EntityContext)
			MyBase.New(context)
		End Sub

		''' <summary>
		''' The statuses of the rows taken: active ones, or also inactive ones (never those in the
		''' recycle bin).
		''' </summary>
		Protected Shared Function GetStatuses(isActive As Boolean) As Integer()
			If isActive Then Return {EntityStatus.Active}
			Return {EntityStatus.Active, EntityStatus.Inactive, EntityStatus.AncestorInactive}
		End Function

		Protected Sub CheckGetID(node As TreeNode, getID As String)
			If String.IsNullOrWhiteSpace(getID) Then
				Throw New RuleException(node, My.Resources.Resources.QUERY_GET_REQUIRED)
			End If
		End Sub

		''' <summary>
		''' Adds an ordering whose Column is set.
		''' </summary>
		Protected Overloads Sub OrderBy(target As Term, expression As OrderByExpression)
			If String.IsNullOrWhiteSpace(expression.Column) Then
				Throw New RuleException(target.Node, "({0}) cannot be ordered.", target.Keyword)
			End If
			OrderBys.Add(expression)
		End Sub

		''' <summary>
		''' A multi-select column orders by one item's bit, so an item ID is required.
		''' </summary>
		Protected Overloads Sub OrderBy(target As ColumnTerm, expression As OrderByExpression, msl As MultiSelectListColumn)
			If String.IsNullOrWhiteSpace(target.ItemID) Then
				Throw New RuleException(target.Node, My.Resources.Resources.QUERY_ITEM_REQUIRED)
			End If
			Dim li = LoadListItem(target, msl)
			expression.Column = String.Format("(SUBSTRING({0}, {1}, 1) & {2})", JoinColumn, li.BinIndex, li.ByteMask)
		End Sub

		''' <summary>
		''' A single-select column orders by the item's label, or by the field that GetID names.
		''' </summary>
		Protected Overloads Sub OrderBy(target As ColumnTerm, expression As OrderByExpression, ssl As SingleSelectListColumn)
			JoinID = String.Format("{0}ssl{1}", JoinID, ssl.Id)
			Joins.Add(JoinID, "LEFT JOIN [dbo].[Selection_List_Item] AS {0} ON {0}.[ListItemID] = {1}", JoinID, JoinColumn)
			Select Case If(target.GetID, "label").ToLower
				Case "id" : expression.Column = String.Format("{0}.[CustomID]", JoinID)
				Case "label" : expression.Column = String.Format("{0}.[Label]", JoinID)
				Case "value"
					Dim value = String.Format("{0}.[Value]", JoinID)
					Select Case ssl.SelectionList.DataType
						Case SelectionListDataType.Date : value = String.Format("CAST({0} AS DATETIME)", value)
						Case SelectionListDataType.Decimal : value = String.Format("CAST({0} AS DECIMAL({1},{2}))", value, ssl.SelectionList.DataSize, ssl.SelectionList.DataScale)
						Case SelectionListDataType.Int32 : value = String.Format("CAST({0} AS INT)", value)
						Case SelectionListDataType.Int64 : value = String.Format("CAST({0} AS BIGINT)", value)
					End Select
					expression.Column = value
				Case Else
					Throw New RuleException(target.Node, My.Resources.Resources.QUERY_GET_INVALID, target.GetID)
			End Select
		End Sub

		''' <summary>
		''' An entity reference orders by the record's name, or by the field that GetID names.
		''' </summary>
		Protected Overloads Sub OrderBy(target As ColumnTerm, expression As OrderByExpression, ref As EntityColumn)
			JoinID = String.Format("{0}ent{1}", JoinID, ref.Id)
			Joins.Add(JoinID, "LEFT JOIN [dbo].[Entity] AS {0} ON {0}.[EntityID] = {1}", JoinID, JoinColumn)
			Select Case If(target.GetID, "name").ToLower
				Case "name" : expression.Column = String.Format("{0}.[Name]", JoinID)
				Case "description" : expression.Column = String.Format("{0}.[Description]", JoinID)
				Case "created-date" : expression.Column = String.Format("{0}.[RowCreatedDate]", JoinID)
				Case "type" : expression.Column = String.Format("{0}.[CustomID]", JoinEntityType())
				Case "type-name" : expression.Column = String.Format("{0}.[Name]", JoinEntityType())
				Case Else
					Throw New RuleException(target.Node, My.Resources.Resources.QUERY_GET_INVALID, target.GetID)
			End Select
		End Sub

		''' <summary>
		''' A user reference orders by the user's full name (else login name), or by the field that
		''' GetID names.
		''' </summary>
		Protected Overloads Sub OrderBy(target As ColumnTerm, expression As OrderByExpression, ref As UserColumn)
			JoinID = String.Format("{0}usr{1}", JoinID, ref.Id)
			Joins.Add(JoinID, "LEFT JOIN [dbo].[Identity] AS {0} ON {0}.[IdentityID] = {1}", JoinID, JoinColumn)
			Select Case If(target.GetID, "name").ToLower
				Case "name" : expression.Column = String.Format("ISNULL({0}.[FullName], {0}.[Name])", JoinID)
				Case "email" : expression.Column = String.Format("{0}.[Email]", JoinID)
				Case "department" : expression.Column = String.Format("{0}.[Department]", JoinID)
				Case "title" : expression.Column = String.Format("{0}.[Title]", JoinID)
				Case Else
					Throw New RuleException(target.Node, My.Resources.Resources.QUERY_GET_INVALID, target.GetID)
			End Select
		End Sub

		Protected Sub AppendJoins(sql As StringBuilder)
			Joins.AppendTo(sql)
		End Sub

		''' <summary>
		''' The orderings in the order given, then the key, so that equal rows keep one order.
		''' </summary>
		Protected Sub AppendOrderBy(sql As StringBuilder, keyColumn As String)
			sql.Append("ORDER BY ")
			For Each o In OrderBys
				sql.Append(o.Column).Append(If(o.Ascending, " ASC", " DESC")).Append(", ")
			Next
			sql.AppendLine(keyColumn)
		End Sub

	End Class

End Namespace
