' Comparison and null-test predicates for rule trees, each a BooleanTerm built by its nested
' Factory from a TreeNode. The equality and ordering terms call the first sub-term's CompareTo,
' passing the node's IgnoreCase flag, and turn the Integer? result into a Boolean?. IsNull and
' NotNull check HasValue across all sub-terms. The ordering terms read exactly the first two
' sub-terms, while EQ and NEQ test the first sub-term against each of the rest.
Imports Sydatra.Rules.Internals

Namespace Library

	Friend NotInheritable Class EQ
		Inherits BooleanTerm


		''' <summary>
		''' Copied from the node and passed to every CompareTo call; whether it changes anything
		''' depends on the left term's CompareTo.
		''' </summary>
		Private ReadOnly IgnoreCase As Boolean = False

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)

			IgnoreCase = node.IgnoreCase
		End Sub

		''' <summary>
		''' Membership test that returns True at the first later sub-term comparing equal to the
		''' first. Example: eq(x, 1, 2, 3) with x = 2 returns True on the second comparison and
		''' never compares against 3. A later term whose comparison gives Nothing simply does not
		''' match.
		''' </summary>
		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			Dim term_0 = Me.Node.SubTerms(0)

			' An unknown left side makes the result unknown, not False.
			If term_0.HasValue(ctx) = False Then
				Return Nothing
			End If

			For Each other In Me.Node.SubTerms.Skip(1)
				Dim cmp = term_0.CompareTo(ctx, other, IgnoreCase)

				If cmp IsNot Nothing AndAlso cmp.Value = 0 Then
					Return True
				End If
			Next

			Return False
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("eq", {"equal"}, 2, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New EQ(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class GE
		Inherits BooleanTerm


		Private ReadOnly IgnoreCase As Boolean = False

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)

			IgnoreCase = node.IgnoreCase
		End Sub

		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			' A missing value on either side makes CompareTo give Nothing, which is returned
			' unchanged.
			Dim cmp = Me.Node.SubTerms(0).CompareTo(ctx, Me.Node.SubTerms(1), IgnoreCase)

			If cmp Is Nothing Then
				Return Nothing
			Else
				Return cmp >= 0

			End If
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("ge", 2, 2)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New GE(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class GT
		Inherits BooleanTerm

		Private ReadOnly IgnoreCase As Boolean

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)

			IgnoreCase = node.IgnoreCase
		End Sub

		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			' Strict, so equal values give False.
			Dim cmp = Me.Node.SubTerms(0).CompareTo(ctx, Me.Node.SubTerms(1), IgnoreCase)

			If cmp Is Nothing Then
				Return Nothing
			Else
				Return cmp > 0

			End If

		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("gt", 2, 2)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New GT(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class IsNull
		Inherits BooleanTerm

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)
		End Sub

		''' <summary>
		''' True as soon as any sub-term has no value, otherwise False. It is always the negation of
		''' NotNull over the same sub-terms.
		''' </summary>
		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			For Each subTerm In Me.Node.SubTerms
				If subTerm.HasValue(ctx) = False Then
					Return True
				End If
			Next

			Return False
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("is-null", 1, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New IsNull(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class LE
		Inherits BooleanTerm


		Private ReadOnly IgnoreCase As Boolean = False

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)

			IgnoreCase = node.IgnoreCase
		End Sub

		''' <summary>
		''' Equal values give True, unlike LT.
		''' </summary>
		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			Dim cmp = Me.Node.SubTerms(0).CompareTo(ctx, Me.Node.SubTerms(1), IgnoreCase)

			If cmp Is Nothing Then
				Return Nothing
			Else
				Return cmp <= 0

			End If
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("le", 2, 2)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New LE(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class LT
		Inherits BooleanTerm


		Private ReadOnly IgnoreCase As Boolean

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)

			IgnoreCase = node.IgnoreCase
		End Sub

		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			' Example: 1 against 2 gives a negative comparison, hence True; 2 against 2 gives
			' False.
			Dim cmp = Me.Node.SubTerms(0).CompareTo(ctx, Me.Node.SubTerms(1), IgnoreCase)

			If cmp Is Nothing Then
				Return Nothing
			Else
				Return cmp < 0

			End If
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("lt", 2, 2)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New LT(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class NEQ
		Inherits BooleanTerm

		Private ReadOnly IgnoreCase As Boolean = False

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)

			IgnoreCase = node.IgnoreCase
		End Sub

		''' <summary>
		''' Not-in-list test that returns False once the first sub-term equals any later one, and
		''' True otherwise. Example: neq(x, 1, 2) gives True for x = 3 and False for x = 1. As in
		''' EQ, an unknown first sub-term gives Nothing.
		''' </summary>
		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?

			Dim term_0 = Me.Node.SubTerms(0)

			If term_0.HasValue(ctx) = False Then
				Return Nothing
			End If

			For Each other In Me.Node.SubTerms.Skip(1)
				Dim cmp = term_0.CompareTo(ctx, other, IgnoreCase)

				If cmp IsNot Nothing AndAlso cmp.Value = 0 Then
					Return False
				End If
			Next

			Return True
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("neq", {"not-equal"}, 2, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New NEQ(node)
			End Function

		End Class

	End Class

	Friend NotInheritable Class NotNull
		Inherits BooleanTerm

		Private Sub New(ByVal node As Sydatra.Rules.Internals.TreeNode)
			MyBase.New(node)
		End Sub

		''' <summary>
		''' True only when every sub-term has a value; the loop stops at the first missing one.
		''' </summary>
		Protected Overrides Function GetBooleanValue(ByVal ctx As Context) As Boolean?
			For Each subTerm In Me.Node.SubTerms
				If subTerm.HasValue(ctx) = False Then
					Return False
				End If
			Next

			Return True
		End Function

		Friend NotInheritable Class Factory
			Inherits TermFactory

			Friend Sub New()
				MyBase.New("not-null", {"has-value"}, 1, Integer.MaxValue)
			End Sub

			Public Overrides Function Create(node As TreeNode) As Term
				Return New NotNull(node)
			End Function

		End Class

	End Class

End Namespace
