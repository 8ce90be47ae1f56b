' Implements actions that change or walk a named list held in ctx.Lists: reverse, sort, set from
' delimited text, clear, add, remove, iterate and undefine. Most of them accept the list name
' either as a fixed ID read from the node or as an "id" term evaluated at run time. Exactly one of
' ID and IDTerm is set, and both are handed to ctx.Lists.GetList on each run. Actions that read
' further sub-terms treat the id term as the first sub-term and skip it. Every action returns
' Continue except the iteration, which passes the loop body's other results up.
Imports Sydatra.Rules.Internals
Imports Sydatra.Rules.Internals.ActionFactory

Namespace Actions

	Friend NotInheritable Class ListReverse
		Inherits ActionBase

		Private ReadOnly ID As String

		Private ReadOnly IDTerm As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			IDTerm = node.GetTerm("id")
			' With no id term, the name comes from the node's ID and IDTerm stays Nothing.
			If IDTerm Is Nothing Then ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			ctx.Lists.GetList(Node, ID, IDTerm).Reverse()
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("list-reverse", 0, 1)

				RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New ListReverse(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class ListSort
		Inherits ActionBase

		Private ReadOnly ID As String

		Private ReadOnly IDTerm As Term

		Private ReadOnly Order As IterateOrder

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			IDTerm = node.GetTerm("id")
			If IDTerm Is Nothing Then ID = node.GetID()

			' Order defaults to Ascending when the node gives no order setting.
			Order = node.GetEnum(Of IterateOrder)("order", IterateOrder.Ascending)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			ctx.Lists.GetList(Node, ID, IDTerm).Sort(Order)
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("list-sort", 0, 1)

				RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New ListSort(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class ListSet
		Inherits ActionBase

		Private ReadOnly ID As String

		Private ReadOnly IDTerm As Term

		Private ReadOnly DSVTerm As Term

		Private ReadOnly Separator As String

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			' reqTerms counts the sub-terms that come before the delimited value, which is one
			' when an id term sits at index 0. With an id term and only one sub-term, reqTerms
			' becomes 2 and the error reads "must contain 2 sub-terms". With no id term and no
			' sub-terms, it reads "1 sub-term".
			Dim reqTerms = 0
			IDTerm = node.GetTerm("id")
			If IDTerm Is Nothing Then
				ID = node.GetID()
			Else
				reqTerms += 1
			End If

			If node.SubTerms.Count > reqTerms Then
				DSVTerm = node.SubTerms(reqTerms)
			Else
				reqTerms += 1
				Throw New RuleException(node, "({0}) must contain {1} sub-term{2}.", node.Keyword, reqTerms, If(reqTerms <> 1, "s", String.Empty))
			End If

			Separator = node.GetSeparator()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim list = ctx.Lists.GetList(Node, ID, IDTerm)
			' The value is read before Clear, so if evaluation throws, the list is untouched, and
			' a value that reads this same list sees its old contents. Empty or whitespace-only
			' text leaves the list empty, because Append is skipped.
			Dim dsv = DSVTerm.GetString(ctx)
			list.Clear()
			If Not String.IsNullOrWhiteSpace(dsv) Then
				list.Append(dsv, Separator)
			End If
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("list-set", 1, 2)

				RegisterStringTerm("id", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New ListSet(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class UndefineList
		Inherits ActionBase

		Private ReadOnly ID As String

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			' Only a fixed ID is accepted here, with no id term.
			ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			ctx.Lists.Undefine(Node, ID)
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("undefine-list", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New UndefineList(node)
			End Function
		End Class

	End Class

	Friend NotInheritable Class ForEachItem
		Inherits ActionBase

		Private ReadOnly ID As String

		Private ReadOnly IDTerm As Term

		Private ReadOnly Order As IterateOrder?

		Private ReadOnly Reverse As Boolean

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			IDTerm = node.GetTerm("id")
			If IDTerm Is Nothing Then ID = node.GetID()

			' Iterate receives no order unless sort is true, so order alone has no effect. Reverse
			' is read independently of sort.
			If node.GetBoolean("sort", False) Then Order = node.GetEnum(Of IterateOrder)("order", IterateOrder.Ascending)
			Reverse = node.GetBoolean("reverse", False)
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim list = ctx.Lists.GetList(Node, ID, IDTerm)
			For Each item In list.Iterate(ctx, Order, Reverse)
				' The node's sub-actions run once per item. Any result other than Continue stops
				' the loop and is returned through ConsumeBreak.
				Dim result = ctx.ExecuteBlock(Node)
				If result <> Control.Continue Then Return ConsumeBreak(result)
			Next
			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("for-each-item", 0, 1, 1, Integer.MaxValue)

				RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New ForEachItem(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class ListClear
		Inherits ActionBase

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			IDTerm = node.GetTerm("id")
			If IDTerm Is Nothing Then ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim list = ctx.Lists.GetList(Node, ID, IDTerm)
			list.Clear()

			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("list-clear", 0, 1)

				RegisterStringTerm("id")
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New ListClear(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class ListRemove
		Inherits ActionBase

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			IDTerm = node.GetTerm("id")
			If IDTerm Is Nothing Then ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim list = ctx.Lists.GetList(Node, ID, IDTerm)

			' An id term at index 0 shifts the items to start at index 1. Example: sub-terms id,
			' a, b remove a and b, and each item term is passed with ctx to list.Remove.
			Dim start = If(IDTerm Is Nothing, 0, 1)
			For Each item In Node.SubTerms.Skip(start)
				list.Remove(ctx, item)
			Next

			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("list-remove", 1, Integer.MaxValue)

				RegisterStringTerm("id", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New ListRemove(node)
			End Function
		End Class
	End Class

	Friend NotInheritable Class ListAdd
		Inherits ActionBase

		Private ReadOnly ID As String
		Private ReadOnly IDTerm As Term

		Private Sub New(node As TreeNode)
			MyBase.New(node)

			IDTerm = node.GetTerm("id")
			If IDTerm Is Nothing Then ID = node.GetID()
		End Sub

		Protected Overrides Function Execute(ctx As Context) As Control
			Dim list = ctx.Lists.GetList(Node, ID, IDTerm)

			' Item terms start after the id term when it is present, and each is passed with ctx
			' to list.Add in order.
			Dim start = If(IDTerm Is Nothing, 0, 1)
			For Each item In Node.SubTerms.Skip(start)
				list.Add(ctx, item)
			Next

			Return Control.Continue
		End Function

		Friend NotInheritable Class Factory
			Inherits ActionFactory

			Friend Sub New()
				MyBase.New("list-add", 1, Integer.MaxValue)

				RegisterStringTerm("id", 0, 0)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Action
				Return New ListAdd(node)
			End Function
		End Class
	End Class
End Namespace
