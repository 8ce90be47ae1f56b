' Keeps a list of 64-bit integers as a rules term. The constructor fills it from an "items" child,
' from delimited text, or from a value already stored in the context under ID. A context term
' registers its list in the context. Iterate walks a sorted or reversed copy and yields the term
' itself with ItemValue set to each element, so GetLongValue reports the current item. Operands
' that evaluate to no value are skipped when adding or removing, and count as not found in
' lookups.
Imports Sydatra.Rules.Internals

Namespace Library
Friend NotInheritable Class LongList
	Inherits LongTerm
	Implements IListTerm

	Private ReadOnly ID As String
	Private ReadOnly List As List(Of Long)
	''' <summary>
	''' Current element while Iterate is running; it is what GetLongValue returns.
	''' </summary>
	Private ItemValue As Long?
	''' <summary>
	''' Saves the ItemValue of each enclosing Iterate, so a nested iteration over the same term
	''' restores the outer element when it ends.
	''' </summary>
	Private ReadOnly ValueStack As New Stack(Of Long?)

	Friend ReadOnly Property Count As Integer Implements IListTerm.Count
		Get
			Return List.Count
		End Get
	End Property

	Friend ReadOnly Property DataType As DataType Implements IListTerm.DataType

	Friend ReadOnly Property IsContext As Boolean Implements IListTerm.IsContext

	Friend Sub New(ctx As Context, node As TreeNode, id As String, dataType As DataType, isContext As Boolean)
		MyBase.New(node)

		Me.ID = id
		Me.DataType = dataType
		Me.IsContext = isContext

		List = InitList(ctx)
	End Sub

	Protected Overrides Function GetLongValue(ctx As Context) As Long?
		Return ItemValue
	End Function

	Friend Sub Add(ctx As Context, that As Term) Implements IListTerm.Add
		Dim val = that.GetLong(ctx)
		If val.HasValue Then
			List.Add(val.Value)
		End If
	End Sub

	Friend Sub Append(dsv As String, sep As String) Implements IListTerm.Append
		' Split yields lazily, so for "1,x" the 1 is added before the RuleException for "x" is
		' thrown.
		For Each itm In Split(dsv, sep)
			List.Add(itm)
		Next
	End Sub

	Friend Sub Clear() Implements IListTerm.Clear
		List.Clear()
	End Sub

	Friend Function Contains(ctx As Context, that As Term) As Boolean Implements IListTerm.Contains
		Dim val = that.GetLong(ctx)
		If Not val.HasValue Then
			Return False
		End If

		Return List.Contains(val.Value)
	End Function

	''' <summary>
	''' A valueless operand gives -1, the same result as a value that is not in the list.
	''' </summary>
	Friend Function IndexOf(ctx As Context, that As Term, last As Boolean) As Integer Implements IListTerm.IndexOf
		Dim val = that.GetLong(ctx)
		If Not val.HasValue Then
			Return -1
		ElseIf last Then
			Return List.LastIndexOf(val.Value)
		Else
			Return List.IndexOf(val.Value)
		End If
	End Function

	Friend Sub Remove(ctx As Context, that As Term) Implements IListTerm.Remove
		Dim val = that.GetLong(ctx)
		If val.HasValue Then
			List.Remove(val.Value)
		End If
	End Sub

	Friend Sub RemoveAt(ctx As Context, index As Integer) Implements IListTerm.RemoveAt
		CheckIndex(index)

		List.RemoveAt(index)
	End Sub

	Public Sub Reverse() Implements IListTerm.Reverse
		List.Reverse()
	End Sub

	Friend Sub Sort(order As IterateOrder) Implements IListTerm.Sort
		If order = IterateOrder.Ascending Then
			List.Sort()
		Else
			' Swapping the comparison sorts in descending order, so 3,1,2 becomes 3,2,1.
			List.Sort(Function(x, y) y.CompareTo(x))
		End If
	End Sub

	Friend Sub Undefine(ctx As Context) Implements IUndefinable.Undefine
		' A list that is not in the context keeps its items; only the context entry is dropped.
		If IsContext Then
			ctx.Values.Remove(ID)
		End If
	End Sub

	Friend Sub AssignItemTo(ctx As Context, index As Integer, that As Term) Implements IListTerm.AssignItemTo
		' The index is checked before the operand is evaluated, so a bad index throws even when
		' the operand has no value.
		CheckIndex(index)

		Dim val = that.GetLong(ctx)
		If val.HasValue Then
			List(index) = val.Value
		End If
	End Sub

	''' <summary>
	''' ignoreCase has no effect for integers. The result is Nothing when the operand has no value,
	''' and otherwise the sign of the comparison.
	''' </summary>
	Friend Function CompareItemTo(ctx As Context, index As Integer, that As Term, ignoreCase As Boolean) As Integer? Implements IListTerm.CompareItemTo
		Dim list_value = GetLongItem(ctx, index)
		Dim that_value = that.GetLong(ctx)

		If Not that_value.HasValue Then
			Return Nothing
		End If

		Return list_value.CompareTo(that_value.Value)
	End Function

	Friend Function GetBooleanItem(ctx As Context, index As Integer) As Boolean Implements IListTerm.GetBooleanItem
		Return GetLongItem(ctx, index) <> 0
	End Function

	Friend Function GetDateItem(ctx As Context, index As Integer) As Date Implements IListTerm.GetDateItem
		' The stored number is read as a tick count.
		Return New Date(GetLongItem(ctx, index))
	End Function

	Friend Function GetDecimalItem(ctx As Context, index As Integer) As Decimal Implements IListTerm.GetDecimalItem
		Return New Decimal(GetLongItem(ctx, index))
	End Function

	Friend Function GetIntegerItem(ctx As Context, index As Integer) As Integer Implements IListTerm.GetIntegerItem
		' The Long is narrowed to Integer here, so large values do not fit.
		Return GetLongItem(ctx, index)
	End Function

	Friend Function GetLongItem(ctx As Context, index As Integer) As Long Implements IListTerm.GetLongItem
		CheckIndex(index)
		Return List(index)
	End Function

	Friend Function GetStringItem(ctx As Context, index As Integer) As String Implements IListTerm.GetStringItem
		Return GetLongItem(ctx, index)
	End Function

	Friend Function GetItemValue(ctx As Context, index As Integer) As Object Implements IListTerm.GetItemValue
		Return GetLongItem(ctx, index)
	End Function

	Friend Function ItemHasValue(ctx As Context, index As Integer) As Boolean Implements IListTerm.ItemHasValue
		' Checks the same bounds as CheckIndex without throwing; any item in range has a value,
		' because elements are never Nothing.
		Return index >= 0 AndAlso index < List.Count
	End Function

	Private Sub CheckIndex(index As Integer)
		If index < 0 OrElse index >= List.Count Then
			Throw New RuleException(Me.Node, My.Resources.ERR_LIST_INVALID_INDEX)
		End If
	End Sub

	Private Function CopyList(order As IterateOrder?, reverse As Boolean) As List(Of Long)
		' Make a copy of the list so that modifications to the original are not
		' reflected when iterating.
		Dim res = List.ToList()

		' A requested order takes precedence, and reverse is applied only when order is Nothing.
		If order.HasValue Then
			If order.Value = IterateOrder.Ascending Then
				res.Sort()
			Else
				res.Sort(Function(x, y) y.CompareTo(x))
			End If
		ElseIf reverse Then
			res.Reverse()
		End If

		Return res
	End Function

	Private Function InitList(ctx As Context) As List(Of Long)
		' Does not return across multiple lines so as not to confuse source
		' code navigators.
		Dim res As New List(Of Long)

		' An "items" child takes precedence. Each subterm is evaluated separately, and those
		' without a value are left out.
		Dim subterm = Node.GetTerm("items", False)
		If subterm IsNot Nothing Then
			' The items attribute is used, resolve the individual items.
			For Each itm In subterm.Node.SubTerms
				Dim val = itm.GetLong(ctx)
				If val.HasValue Then
					res.Add(val.Value)
				End If
			Next

		Else
			' Use the main text attribute or either a define or default value.
			Dim dsv As String = Nothing
			' The first subterm's text wins over the node's own value. The separator defaults to a
			' comma.
			If Node.SubTerms.Count > 0 Then
				dsv = Node.SubTerms(0).GetString(ctx)
			ElseIf Node.HasValue() Then
				dsv = Node.GetStringValue()
			End If

			Dim default_value As IEnumerable(Of Long) = Nothing
			If dsv IsNot Nothing Then
				default_value = Split(dsv, Node.GetSeparator(","))
			ElseIf IsContext Then
				' Used only when no text was given. If ID is absent, default_value stays Nothing
				' and the list starts empty.
				ctx.Values.TryGetValue(ID, default_value)
			End If

			If default_value IsNot Nothing Then
				res.AddRange(default_value)
			End If
		End If

		If IsContext Then
			ctx.SetObject(ID, res)
		End If

		Return res
	End Function

	Friend Iterator Function Iterate(ctx As Context, order As IterateOrder?, reverse As Boolean) As IEnumerable(Of Term) Implements IListTerm.Iterate
		' Iterating a copy lets the loop body add or remove items without breaking the
		' enumeration.
		Dim items = CopyList(order, reverse)
		Try
			ValueStack.Push(ItemValue)
			For Each val As Long In items
				ItemValue = val
				Yield Me
			Next
		Finally
			' The Finally block also runs when the caller stops early and disposes the enumerator,
			' so the outer item value is always restored.
			ItemValue = ValueStack.Pop()
		End Try
	End Function

	Private Iterator Function Split(dsv As String, sep As String) As IEnumerable(Of Long)
		For Each str As String In StringExtensions.SplitEx(dsv, sep)
			Dim val As Long
			' Every piece must parse as a Long; the first one that fails throws with that piece as
			' the message argument.
			If Not str.TryParse(val) Then
				Throw New RuleException(Node, My.Resources.ERR_LIST_INVALID_VALUE, str)
			Else
				Yield val
			End If
		Next
	End Function
End Class
End Namespace
